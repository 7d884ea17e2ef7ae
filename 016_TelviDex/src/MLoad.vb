' Loads model and drawing files into the modelling session driven through sde, then brings the
' session's state in line with the vault. The flow is: connect for the file's location, open it,
' traverse the opened structure into a document collection, clear modify flags, optionally check
' out, and run postProcess to fetch file details, local versions, properties and lock icons. For
' an MI drawing, loadDrawing opens the drawing itself. Each model it references, read from the
' first child of its one-level tree, is then opened through load3DModel. reload and its helpers
' reopen existing parcels as versions; after an undo checkout they reload only documents listed as
' undo-locked. The shared traverseWithProperties flag chooses between the two traversal routines
' used throughout.
Imports SolmeTro
Imports CalroTec
Imports XPlmSolidDesignerConnector

Module MLoad

    ''' <summary>
    ''' Returns True once a branch has run and False when the file is missing, no base directory is
    ''' found or an exception occurs. Every Exit Function inside the Try still passes through
    ''' Finally, so the browser rebuild and cursor reset are sent even on those early exits.
    ''' </summary>
    Public Function loadFromPDMP(iFieldCollection As IFieldCollection, postAction As MGlobal.LoadPostAction) As Boolean

        Dim result As Boolean

        Try

            Call MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)

            Dim modelFullName As String = iFieldCollection.getItemByName2("ModelFullName")

            If Not (utilities.FileExist2(modelFullName)) Then

                Call MUtilities.messageboxhandler(app.GetMessage("SDE0713"), app.GetMessage("R0020"), MsgBoxStyle.Critical)

                result = False
                Exit Function

            End If

            ' When a local vault directory is configured and the model lies outside it, the
            ' current connection is dropped before connect is called. With no local vault
            ' configured, connect is called without disconnecting first.
            If Not (String.IsNullOrEmpty(LocalVaultDir)) AndAlso Not (isInLocalVault(modelFullName)) Then

                Call MUtilities.disconnect()

            End If

            Call MUtilities.connect(modelFullName)

            Dim baseDirectory As String

            baseDirectory = MUtilities.getBaseDirectory(modelFullName)

            ' A Nothing base directory aborts with the same message as a missing file; this check
            ' comes before set-cursor-busy is sent.
            If baseDirectory Is Nothing Then

                Call MUtilities.messageboxhandler(app.GetMessage("SDE0713"), app.GetMessage("R0020"), MsgBoxStyle.Critical)

                result = False
                Exit Function

            End If

            sde.SendCommand("(frame2::set-cursor-busy)")

            'get the document type for the model to be loaded
            Dim docType As String = utilities.GetExtension(modelFullName)

            ' The extension is upper-cased before comparison, so mi, Mi and MI all take the
            ' drawing branch.
            If Not String.IsNullOrEmpty(docType) AndAlso "MI".Equals(docType.ToUpper) Then
                'if file type is MI
                'then call Open3 to load 
                'and then open the models inside by calling Open2

                Call loadDrawing(modelFullName, postAction)


                ' getTree with depth 1 gives the drawing's document, and the referenced models are
                ' taken from the children of its first child. Each is opened with
                ' LoadPostAction.None, so only the drawing itself receives the checkout requested
                ' by postAction.
                Dim xplmDoc As IXPlmDocument = MBom.getTree(modelFullName, 1)
                If xplmDoc IsNot Nothing AndAlso xplmDoc.Children IsNot Nothing AndAlso xplmDoc.Children.Item(1) IsNot Nothing AndAlso xplmDoc.Children.Item(1).Children IsNot Nothing Then

                    For Each refDoc As IXPlmDocument In xplmDoc.Children.Item(1).Children

                        Call load3DModel(refDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName"), baseDirectory, MGlobal.LoadPostAction.None)

                    Next

                End If
                xplmDoc = Nothing

            ElseIf Not String.IsNullOrEmpty(docType) AndAlso ("SDSC".Equals(docType.ToUpper) Or "SDRC".Equals(docType.ToUpper)) Then
                'for schematic and report file types, do not call read.

                Call MUtilities.messageboxhandler(app.GetMessage("SDE0278"), app.GetMessage("SDE0002"), MsgBoxStyle.Exclamation)

            Else
                'for models other than drawings and schematics
                Call load3DModel(modelFullName, baseDirectory, postAction)

            End If

            ' Set after every branch, so True does not mean a model was opened. The
            ' schematic/report branch only warns, and load3DModel is a Sub with no result to
            ' check.
            result = True

        Catch ex As Exception

            ' After the handler, Exit Function returns the function's default False rather than
            ' the local result.
            Call MUtilities.errorhandler(ex)

            Exit Function

        Finally

            sde.SendCommand("(g-browser::rebuild-browser-tree ""parcel-gbrowser"" )")

            sde.SendCommand("(frame2::set-cursor-interactive)")

            Call MUtilities.logEnd(System.Reflection.MethodBase.GetCurrentMethod, 2)

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Connects for the directory in OptionLoadDir, then either traverses the object selected in
    ''' the session or, with no selection field, treats the loaded file as a drawing and opens its
    ''' referenced models. Returns False if connecting fails, if the selection field holds Nothing,
    ''' or on an exception.
    ''' </summary>
    Public Function postProcessAfterLoad(pInput As CParameterList) As Boolean

        Dim result As Boolean

        Try

            Call MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)

            ' Forward slashes become backslashes so the vault-prefix test below and the paths
            ' handed on use one separator.
            Dim loadDirectory As String = pInput.FieldCollection.getItemByName2("OptionLoadDir").Replace("/", "\")

            ' With no local vault configured, a failed connect ends the call with False; the
            ' Finally block still runs.
            If String.IsNullOrEmpty(LocalVaultDir) Then

                If Not (MUtilities.connect(loadDirectory)) Then

                    result = False
                    Exit Function

                End If

            ElseIf Not ((loadDirectory & "\").ToUpper.Contains(LocalVaultDir.Replace("/", "\").TrimEnd("\"c).ToUpper & "\")) Then

                ' Reached when the load directory is not under LocalVaultDir. The test is
                ' case-insensitive containment, with a trailing backslash on both sides so a
                ' sibling folder does not match. With LocalVaultDir C:/Vault/ the needle is
                ' C:\VAULT\, which C:\vault\proj\ contains (connection kept), while C:\vault2\
                ' leads here.
                Call MUtilities.disconnect()

                Call MUtilities.connect(loadDirectory)

            End If

            sde.SendCommand("(frame2::set-cursor-busy)")

            Dim field As IField = pInput.FieldCollection.getItemByName("ModelSelItemDispatch")

            If field IsNot Nothing Then
                'an object is selected in the Solid Designer
                Dim modelSelItemDispatch As Object = field.Value

                If modelSelItemDispatch IsNot Nothing Then

                    Dim docColl As IXPlmDocumentCollection = Nothing
                    Dim doc As IXPlmDocument = Nothing

                    ' With traverseWithProperties, the selection is traversed and the first
                    ' document of the result is the root. Otherwise the selection's parcel path
                    ' feeds getObjectList2, and getTopmostObject picks the root. load3DModel makes
                    ' the same choice between the two routines.
                    If traverseWithProperties Then

                        docColl = MTraverseUtilities.getSelectedDocuments2(modelSelItemDispatch, True, loadDirectory, True)
                        doc = docColl.Item(1)

                    Else

                        Dim parcelPath As String = sde.GetName(modelSelItemDispatch, Nothing)

                        docColl = getObjectList2(parcelPath, loadDirectory)

                        doc = MUtilities.getTopmostObject(docColl)

                    End If

                    ' The flag reset runs before postProcess, so any change postProcess makes
                    ' comes after it.
                    ResetSolidDesignerObjectsModifyFlags(doc)

                    result = postProcess(docColl, LoadMode.SimpleLoad)

                    docColl = Nothing

                End If

            Else
                'no object is selected in the 3D graphic window, loading the dwg/mi itself
                Dim modelFullName As String = TraverseDrawingOnly(traverseWithProperties, loadDirectory).ParameterList.FieldCollection.getItemByName2("ModelFullName")

                Call MUtilities.log(System.Reflection.MethodBase.GetCurrentMethod, 3, "SD: calling set-anno-attribute for " & modelFullName)

                ' Backslashes are doubled because the path sits inside a quoted string of the
                ' command: C:\w\a.mi is sent as C:\\w\\a.mi. loadDrawing sends the same attribute
                ' after Open3.
                sde.SendCommand("(xplm::set-anno-attribute ""MODELFULLNAME"" """ & modelFullName.Replace("\", "\\") & """)")

                ' Same referenced-model loop as in loadFromPDMP, but paths are resolved against
                ' the load directory instead of a directory from getBaseDirectory.
                Dim xplmDoc As IXPlmDocument = MBom.getTree(modelFullName, 1)
                If xplmDoc IsNot Nothing AndAlso xplmDoc.Children IsNot Nothing AndAlso xplmDoc.Children.Item(1) IsNot Nothing AndAlso xplmDoc.Children.Item(1).Children IsNot Nothing Then

                    For Each refDoc As IXPlmDocument In xplmDoc.Children.Item(1).Children

                        Call load3DModel(refDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName"), loadDirectory, MGlobal.LoadPostAction.None)

                    Next

                End If
                xplmDoc = Nothing

                ' Set whether or not any referenced model opened.
                result = True

            End If

        Catch ex As Exception

            Call MUtilities.errorhandler(ex)

        Finally

            sde.SendCommand("(g-browser::rebuild-browser-tree ""parcel-gbrowser"" )")

            sde.SendCommand("(frame2::set-cursor-interactive)")

            Call MUtilities.logEnd(System.Reflection.MethodBase.GetCurrentMethod, 2)

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Opens an MI drawing with Open3, stamps it with MODELFULLNAME, checks it out when asked and
    ''' updates the title block when AutomaticPropertyUpdateOnLoad is set. A Nothing path skips all
    ''' of this.
    ''' </summary>
    Public Sub loadDrawing(aModelFullName As String, postAction As LoadPostAction)

        Call MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 4)

        If (aModelFullName IsNot Nothing) Then

            Dim stopWatchOpen3 As Stopwatch = Nothing

            ' When measurement is on, the timed span covers Open3 and the set-anno-attribute
            ' command together.
            If doPerformanceMeasurement Then
                stopWatchOpen3 = Stopwatch.StartNew()
            End If

            Call MUtilities.log(System.Reflection.MethodBase.GetCurrentMethod, 5, "SD: calling Open3 for " & aModelFullName)

            sde.Open3(aModelFullName)

            Call MUtilities.log(System.Reflection.MethodBase.GetCurrentMethod, 5, "SD: calling set-anno-attribute for " & aModelFullName)

            sde.SendCommand("(xplm::set-anno-attribute ""MODELFULLNAME"" """ & aModelFullName.Replace("\", "\\") & """)")

            If doPerformanceMeasurement Then

                Call MUtilities.doPerformanceOutput(stopWatchOpen3, "Open3", "Execute SD call")

            End If

            If LoadPostAction.Checkout.Equals(postAction) Then

                ' doCheckout takes a document, so a bare one is built that carries only
                ' ModelFullName.
                Dim doc As New CXPlmDocument

                Dim param As IParameterList = New CParameterList

                doc.ParameterList = param

                param.FieldCollection.AddField("ModelFullName", aModelFullName)

                Call MUtilities.log(System.Reflection.MethodBase.GetCurrentMethod, 5, "SD: calling sd-raise-application")

                sde.SendCommand("(oli::sd-raise-application)")

                Call doCheckout(doc)

            End If

            If getPropertyUpdateTransactionValue("AutomaticPropertyUpdateOnLoad", False) Then

                Call MProperties.updateTitleBlock()

            End If

            ' The read-only flag is the inverse of the reservation state: a drawing reserved in
            ' the current vault gets nil, anything else gets t.
            If isDrawingReservedInCurrentVault() Then
                sde.SendCommand("(xplm::set-anno-readonly-flag nil)")
            Else
                sde.SendCommand("(xplm::set-anno-readonly-flag t)")
            End If

            Call MUtilities.logEnd(System.Reflection.MethodBase.GetCurrentMethod, 4)

        End If

    End Sub

    ''' <summary>
    ''' Opens one model in simple-load mode and, if an object comes back, traverses it, clears
    ''' modify flags on the root, checks it out when postAction asks, and runs postProcess, whose
    ''' result is ignored. A failed open has already shown its own message, and nothing else is
    ''' done.
    ''' </summary>
    Private Sub load3DModel(aModelFullName As String, baseDirectory As String, postAction As LoadPostAction)

        Call MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)

        Dim sdObject As Object = MLoad.loadIntoSolidDesigner(aModelFullName, LoadMode.SimpleLoad, Nothing)

        If sdObject IsNot Nothing Then

            Dim modelDocColl As IXPlmDocumentCollection = Nothing
            Dim modelDoc As IXPlmDocument = Nothing

            If MGlobal.traverseWithProperties Then

                modelDocColl = MTraverseUtilities.getSelectedDocuments2(sdObject, True, baseDirectory, True)
                modelDoc = modelDocColl.Item(1)

            Else

                Dim parcelPath As String = sde.GetName(sdObject, Nothing)

                modelDocColl = getObjectList2(parcelPath, baseDirectory)

                modelDoc = MUtilities.getTopmostObject(modelDocColl)

            End If

            Call ResetSolidDesignerObjectsModifyFlags(modelDoc)

            If LoadPostAction.Checkout.Equals(postAction) Then

                Call MUtilities.log(System.Reflection.MethodBase.GetCurrentMethod, 4, "SD: calling sd-raise-application")

                sde.SendCommand("(oli::sd-raise-application)")

                Call doCheckout(modelDoc)

            End If

            Call postProcess(modelDocColl, LoadMode.SimpleLoad)

            modelDocColl = Nothing

        End If

        Call MUtilities.logEnd(System.Reflection.MethodBase.GetCurrentMethod, 3)

    End Sub

    ''' <summary>
    ''' Dispatches on the root's ModelType: only an exact, case-sensitive DRAWING goes to
    ''' reloadDrawing. Anything else is reloaded through doReload between display-hide/busy-cursor
    ''' and browser-rebuild/interactive-cursor commands. This branch returns True whatever doReload
    ''' reports.
    ''' </summary>
    Public Function reload(docColl As IXPlmDocumentCollection, baseDirectory As String, Optional undoCheckoutResult As IXPlmDocument = Nothing) As Boolean

        Dim result As Boolean = False

        Call MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)

        Dim rootdoc As IXPlmDocument = docColl.Item(1)

        Dim modelType As String = rootdoc.ParameterList.FieldCollection.getItemByName2("ModelType")

        If "DRAWING".Equals(modelType) Then

            result = reloadDrawing(docColl, baseDirectory, undoCheckoutResult)

        Else

            sde.SendCommand("(display :hide) (frame2::set-cursor-busy)")

            Call doReload(undoCheckoutResult, rootdoc, baseDirectory)

            sde.SendCommand("(g-browser::rebuild-browser-tree ""parcel-gbrowser"" )")

            sde.SendCommand("(frame2::set-cursor-interactive)")

            result = True

        End If

        Call MUtilities.logEnd(System.Reflection.MethodBase.GetCurrentMethod, 3)

        Return result

    End Function

    ''' <summary>
    ''' Closes the drawing window, reopens the drawing through loadDrawing without checkout, then
    ''' reloads each direct child with doReload. Returns True in every case; the cursor and browser
    ''' commands are sent only when the root has children.
    ''' </summary>
    Private Function reloadDrawing(docColl As IXPlmDocumentCollection, baseDirectory As String, undoCheckoutResult As IXPlmDocument) As Boolean

        Dim result As Boolean = True

        Call MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 4)

        Dim rootdoc As IXPlmDocument = docColl.Item(1)

        Call MUtilities.log(System.Reflection.MethodBase.GetCurrentMethod, 5, "SD: calling am_drawing_delete")

        sde.SendCommand("(am_drawing_delete :dwg)") 'close the drawing window

        Call loadDrawing(rootdoc.ParameterList.FieldCollection.getItemByName2("ModelFullName"), LoadPostAction.None)

        'iterate over the children of the drawing
        If rootdoc.Children IsNot Nothing Then

            sde.SendCommand("(frame2::set-cursor-busy)")

            For Each doc As IXPlmDocument In rootdoc.Children

                'reload the objects from the drawing
                Call doReload(undoCheckoutResult, doc, baseDirectory)

            Next

            sde.SendCommand("(g-browser::rebuild-browser-tree ""parcel-gbrowser"" )")

            sde.SendCommand("(frame2::set-cursor-interactive)")

        End If

        Call MUtilities.logEnd(System.Reflection.MethodBase.GetCurrentMethod, 4)

        Return result

    End Function

    ''' <summary>
    ''' With no undoCheckoutResult, the document is reloaded and its children are not visited here.
    ''' With undoCheckoutResult, it is reloaded only if listed as undo-locked; otherwise the
    ''' recursion descends into its children. Example: root A with children B and C, only C listed:
    ''' A is skipped, B is skipped and its children are checked, and C is reloaded. The return value
    ''' reflects only this document's own postProcess.
    ''' </summary>
    Private Function doReload(undoCheckoutResult As IXPlmDocument, doc As IXPlmDocument, baseDirectory As String) As Boolean

        Dim result As Boolean = False

        Call MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 4)

        ' Computed once and used twice: to decide whether this document is reloaded and whether
        ' its children are visited.
        Dim undoCheckoutDone As Boolean = undoCheckOutPerformed(doc, undoCheckoutResult)

        If undoCheckoutResult Is Nothing OrElse undoCheckoutDone Then

            'if no undoCheckoutOperationPerformed OR if undoCheckoutOperationPerformed AND doc was checkedIN, then reload the 3D model

            If reload3DModel(doc) Then

                'rename the model to the original name
                Call redoFileNameChange(doc)

                Call ResetSolidDesignerObjectsModifyFlags(doc)

                ' After reload, the collection is rebuilt from the parcel path and postProcess
                ' runs in Reload mode, so the OnReload property settings can apply.
                Dim parcelPath As String = doc.ParameterList.FieldCollection.getItemByName2("ParcelPath")

                Dim docColl As IXPlmDocumentCollection = Nothing

                If traverseWithProperties Then

                    docColl = MTraverseUtilities.TraverseFullModel2(parcelPath, True, baseDirectory)

                Else

                    docColl = getObjectList2(parcelPath, baseDirectory)

                End If

                If docColl IsNot Nothing Then

                    result = postProcess(docColl, LoadMode.Reload)

                End If

                docColl = Nothing

            End If

        End If

        'if undoCheckoutOperationPerformed false => children were handled so no need to handle them again => only handle children in this case
        If undoCheckoutResult IsNot Nothing AndAlso Not undoCheckoutDone Then
            If doc.Children IsNot Nothing Then

                For Each xplmDoc As IXPlmDocument In doc.Children

                    'handle children
                    Call doReload(undoCheckoutResult, xplmDoc, baseDirectory)

                Next

            End If
        End If

        Call MUtilities.logEnd(System.Reflection.MethodBase.GetCurrentMethod, 4)

        Return result

    End Function

    ''' <returns>True: reload done 
    '''          False: reload cancelled</returns>
    Public Function reload3DModel(doc As IXPlmDocument) As Boolean

        ' The document's ParcelPath is passed as the top parcel for the versioned reopen; the
        ' result is True exactly when an object came back.
        Call MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 5)

        Dim result As Boolean = False

        Dim parcelPath As String = doc.ParameterList.FieldCollection.getItemByName2("ParcelPath")

        Dim sdObject As Object = MLoad.loadIntoSolidDesigner(doc.ParameterList.FieldCollection.getItemByName2("ModelFullName"), LoadMode.Reload, parcelPath)

        If Not sdObject Is Nothing Then

            result = True

        End If

        Call MUtilities.logEnd(System.Reflection.MethodBase.GetCurrentMethod, 5)

        Return result

    End Function

    ''' <summary>
    ''' True when doc's ModelFullName matches, ignoring case, any row of the Euflf_GetUndoLocked
    ''' table on the first child of undoCheckoutResult. A missing result, child, parameter list or
    ''' table, or an empty name on either side, gives False. The loop continues past a match, which
    ''' leaves the result unchanged.
    ''' </summary>
    Public Function undoCheckOutPerformed(doc As IXPlmDocument, undoCheckoutResult As IXPlmDocument) As Boolean

        Call MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)

        Dim result As Boolean = False

        If undoCheckoutResult IsNot Nothing AndAlso undoCheckoutResult.Children IsNot Nothing AndAlso undoCheckoutResult.Children.Item(1) IsNot Nothing AndAlso undoCheckoutResult.Children.Item(1).ParameterList IsNot Nothing Then

            Dim undoLockedTable As ITable = undoCheckoutResult.Children.Item(1).ParameterList.getTable("Euflf_GetUndoLocked")

            If undoLockedTable IsNot Nothing AndAlso undoLockedTable.FieldCollectionTable IsNot Nothing Then

                Dim docModelFullName As String = doc.ParameterList.FieldCollection.getItemByName2("ModelFullName")

                For Each undoLockedRow As IFieldCollection In undoLockedTable.FieldCollectionTable

                    Dim modelFullName As String = undoLockedRow.getItemByName2("ModelFullName")

                    If Not String.IsNullOrEmpty(modelFullName) AndAlso Not String.IsNullOrEmpty(docModelFullName) AndAlso MUtilities.stringEqualsIgnoreCase(docModelFullName, modelFullName) Then

                        result = True

                    End If

                Next

            End If

        End If

        Call MUtilities.log(System.Reflection.MethodBase.GetCurrentMethod, 10, "undoCheckOutPerformed returns " & result.ToString)

        Call MUtilities.logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)

        Return result

    End Function

    ''' <summary>
    ''' Returns the opened object, or Nothing when the path is Nothing, when Open2 returns Nothing
    ''' (after a message), or after a handled exception. In Reload mode, MakeVersionRecursive runs
    ''' on topParcelPath first, Open2 is called with True, and ReplaceByVersion receives
    ''' topParcelPath and the new object's name. SimpleLoad calls only Open2, with False.
    ''' </summary>
    Public Function loadIntoSolidDesigner(aModelFullName As String, loadMode As MGlobal.LoadMode, Optional topParcelPath As String = Nothing) As Object

        loadIntoSolidDesigner = Nothing

        Try

            Call MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 7)

            ' Exit Function here still runs Finally, so logEnd pairs with logStart.
            If aModelFullName Is Nothing Then Exit Function

            Dim loadMakeVersion As Boolean

            If loadMode = MGlobal.LoadMode.Reload Then
                loadMakeVersion = True
                Call MUtilities.log(System.Reflection.MethodBase.GetCurrentMethod, 8, "SD: Calling MakeVersionRecursive with parameter " & topParcelPath)
                sde.MakeVersionRecursive(topParcelPath)
            Else
                loadMakeVersion = False
            End If

            Dim stopWatchOpen2 As Stopwatch = Nothing

            If doPerformanceMeasurement Then
                stopWatchOpen2 = Stopwatch.StartNew()
            End If

            Call MUtilities.log(System.Reflection.MethodBase.GetCurrentMethod, 8, "SD: calling Open2 for " & aModelFullName & ", load mode = " & loadMakeVersion.ToString)

            Dim sdObject As Object = sde.Open2(aModelFullName, loadMakeVersion)

            If doPerformanceMeasurement Then

                Call MUtilities.doPerformanceOutput(stopWatchOpen2, "Open2", "Execute SD call")

            End If

            If sdObject Is Nothing Then

                Call MUtilities.messageboxhandler(app.GetMessage("SDE0002"), app.GetMessage("R0020"), MsgBoxStyle.Information)

                Exit Function

            End If


            'in Reload mode we have to call the ReplaceByVersion method immediately after having called the Open2 method on the model
            If loadMode = MGlobal.LoadMode.Reload Then

                Dim stopWatchReplaceByVersion As Stopwatch = Nothing

                If doPerformanceMeasurement Then
                    stopWatchReplaceByVersion = Stopwatch.StartNew()
                End If

                Call MUtilities.log(System.Reflection.MethodBase.GetCurrentMethod, 8, "SD: calling GetName")

                ' The name is read from the object Open2 just returned, so ReplaceByVersion
                ' receives whatever name the session gave it.
                Dim modelName As String = sde.GetName(sdObject, String.Empty)

                Call MUtilities.log(System.Reflection.MethodBase.GetCurrentMethod, 8, "SD: Calling ReplaceByVersion with parameter " & topParcelPath & " and " & modelName)

                sde.ReplaceByVersion(topParcelPath, modelName)

                If doPerformanceMeasurement Then
                    Call MUtilities.doPerformanceOutput(stopWatchReplaceByVersion, "ReplaceByVersion", "Execute SD call")
                End If

            End If

            Return sdObject

        Catch ex As Exception

            ' On failure, the application window is raised before errorhandler runs, and Exit
            ' Function returns the Nothing set at the start.
            Call MUtilities.log(System.Reflection.MethodBase.GetCurrentMethod, 2, "SD: calling sd-raise-application")

            sde.SendCommand("(oli::sd-raise-application)")

            Call MUtilities.errorhandler(ex)

            Exit Function

        Finally

            Call MUtilities.logEnd(System.Reflection.MethodBase.GetCurrentMethod, 7)

        End Try

    End Function

    'Rename the model to the original name
    ' (Reload the original name to keep the link between the drawing and its models unaffected)
    Private Sub redoFileNameChange(xplmDoc As IXPlmDocument)

        Call MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 8)

        Dim docColl As CXPlmDocumentCollection = New CXPlmDocumentCollection
        Dim mmColl As CXPlmMultiMapDocumentCollection = New CXPlmMultiMapDocumentCollection

        ' checkItems fills docColl and mmColl from the tree under xplmDoc; a False return ends the
        ' sub with no renames.
        If Not (MTraverseUtilities.checkItems(xplmDoc, docColl, mmColl)) Then
            Call MUtilities.logEnd(System.Reflection.MethodBase.GetCurrentMethod, 8)
            Exit Sub
        End If

        For Each doc As IXPlmDocument In docColl

            Dim parcelPath As String = doc.ParameterList.FieldCollection.getItemByName2("ParcelPath")
            Dim modelFullName As String = doc.ParameterList.FieldCollection.getItemByName2("ModelFullName")

            If Not (String.IsNullOrEmpty(parcelPath)) AndAlso Not (String.IsNullOrEmpty(modelFullName)) Then

                ' Only the file name goes to SetFilename: C:\w\part.pkg gives part.pkg. Documents
                ' lacking a parcel path or model path are skipped.
                Dim fileName As String = System.IO.Path.GetFileName(modelFullName)

                ' An error for one document is swallowed and the loop moves on. If
                ' makeFileWritable throws, for instance on a missing file, SetFilename is not
                ' called for that document.
                Try

                    makeFileWritable(modelFullName)

                    Call MUtilities.log(System.Reflection.MethodBase.GetCurrentMethod, 8, "SD: calling SetFilename for parcel path " & parcelPath & " and filename " & fileName)

                    sde.SetFilename(parcelPath, fileName)

                Catch ex As Exception
                    'ok to fail
                End Try

            End If

        Next

        docColl = Nothing
        mmColl = Nothing

        Call MUtilities.logEnd(System.Reflection.MethodBase.GetCurrentMethod, 8)

    End Sub

    Private Sub makeFileWritable(modelFullName As String)

        Call MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)

        Dim attributes As System.IO.FileAttributes = System.IO.File.GetAttributes(modelFullName)

        ' Replacing the attributes with Normal clears every other flag too:
        ' ReadOnly|Archive|Hidden becomes Normal. A file without the read-only bit is left
        ' untouched.
        If (attributes And System.IO.FileAttributes.ReadOnly) = System.IO.FileAttributes.ReadOnly Then

            System.IO.File.SetAttributes(modelFullName, System.IO.FileAttributes.Normal)

        End If

        Call MUtilities.logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)

    End Sub

    Private Sub ResetSolidDesignerObjectsModifyFlags(xplmDoc As IXPlmDocument)

        If xplmDoc Is Nothing Then Exit Sub

        Call MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)

        Dim parcelPath As String = xplmDoc.ParameterList.FieldCollection.getItemByName2("ParcelPath")

        Dim resetModifyFlags As String = app.GetProperty("SolidDesignerPDMPRemoveDbModifyFlags")

        ' The setting defaults to on: unset or empty sends the flag-removal command for the parcel
        ' path; any other value is decided by GetBoolFromStringVal.
        If String.IsNullOrEmpty(resetModifyFlags) OrElse MUtilities.GetBoolFromStringVal(resetModifyFlags) Then

            Call MUtilities.log(System.Reflection.MethodBase.GetCurrentMethod, 10, "Start: Remove DB modify flags")

            sde.SendCommand("(xplm::remove-all-db-modify-flags-below """ & parcelPath & """)")

            Call MUtilities.log(System.Reflection.MethodBase.GetCurrentMethod, 10, "End: Remove DB modify flags")

        End If

        ' The save into a fresh temporary subdirectory runs regardless of the setting above, but
        ' only when createTempSubDir returns a non-empty path. The directory is deleted with its
        ' contents right afterwards.
        Dim tempDirectory As String = createTempSubDir()

        If Not String.IsNullOrEmpty(tempDirectory) Then

            Dim stopWatchSave2 As Stopwatch = Nothing

            If doPerformanceMeasurement Then
                stopWatchSave2 = Stopwatch.StartNew()
            End If

            Call MUtilities.log(System.Reflection.MethodBase.GetCurrentMethod, 10, "SD: calling Save2 for parcel path " & parcelPath)

            sde.Save2(parcelPath, tempDirectory)

            If doPerformanceMeasurement Then
                Call MUtilities.doPerformanceOutput(stopWatchSave2, "Save2", "Execure SD call")
            End If

            System.IO.Directory.Delete(tempDirectory, True)

        End If

        Call MUtilities.logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)

    End Sub

    ''' <summary>
    ''' Fetches file details for the whole collection before local versions, then applies property
    ''' updates, then refreshes each document's lock icon. Reload mode with
    ''' AutomaticPropertyUpdateOnReload on uses the OnReload modify setting; any other case,
    ''' including Reload with that option off, falls back to the OnLoad check. Example: a reload
    ''' with OnReload False and OnLoad True updates with
    ''' SetObjectModifiedWhenChangedPropertiesOnLoad. Any exception returns False after
    ''' errorhandler.
    ''' </summary>
    Private Function postProcess(docColl As IXPlmDocumentCollection, loadMode As MGlobal.LoadMode) As Boolean

        Dim result As Boolean = False

        Try

            Call MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 5)

            'Get all file details for the root and its children
            Call MProperties.getFileDetailsBulk(docColl)

            Call MProperties.getLocalVersions(docColl)

            If MGlobal.LoadMode.Reload = loadMode AndAlso getPropertyUpdateTransactionValue("AutomaticPropertyUpdateOnReload", False) Then

                'Upload Procure properties to SD Properties if the Property Update Transaction is selected top-down
                Call MProperties.updatePropertiesDoer(docColl, getPropertyUpdateTransactionValue("SetObjectModifiedWhenChangedPropertiesOnReload", False))

            ElseIf getPropertyUpdateTransactionValue("AutomaticPropertyUpdateOnLoad", False) Then

                'Upload Procure properties to SD Properties if the Property Update Transaction is selected top-down
                Call MProperties.updatePropertiesDoer(docColl, getPropertyUpdateTransactionValue("SetObjectModifiedWhenChangedPropertiesOnLoad", False))

            End If

            For Each doc As IXPlmDocument In docColl

                Call MUtilities.updateLockIcon(doc.ParameterList.FieldCollection)

            Next

            result = True

        Catch ex As Exception

            Call MUtilities.errorhandler(ex)

            Exit Function

        Finally

            Call MUtilities.logEnd(System.Reflection.MethodBase.GetCurrentMethod, 5)

        End Try

        Return result

    End Function

End Module
