' Checks CAD objects into the document management system. It starts from either the selected item
' (CheckIn3D) or the whole input field collection (drawing and 3D mode), and first saves them to
' disk in a chosen base directory. The save step switches to SaveAll when duplicate filenames are
' found and the repair setting is on. It then traverses the objects into a document collection and
' saves again for any files missing on disk. With the cursor set to busy, it bulk-reads file
' details, adds new files, updates references and checks in, running the optional property update
' before and after the check-in.
Imports CalroTec
Imports XPlmSolidDesignerConnector
Imports SolmeTro
Imports System.Reflection
Imports System.IO

Module MSave
    Private m_Documents As CXPlmDocumentCollection
    Private m_DocumentMultiMap As CXPlmMultiMapDocumentCollection
    ''' <summary>
    ''' Each step depends on the one before: the disk saves must come before the completeness check,
    ''' and file IDs from addFiles must be in place before references are updated. Any step that
    ''' returns False ends the method with False, and any exception goes to errorhandler and also
    ''' gives False. The Finally block restores the interactive cursor only when the busy cursor was
    ''' set, so early returns after the busy call still leave the cursor usable.
    ''' </summary>
    Public Function save(pInput As CParameterList, saveMode As MGlobal.SaveMode) As Boolean
        Dim cursorBusy As Boolean = False
        Try
            MUtilities.logStart(MethodBase.GetCurrentMethod(), 2)
            ' In CheckIn3D this is the value of the ModelSelItemDispatch field, and otherwise the
            ' field collection itself; a Nothing result stops the save before anything is written.
            Dim dispObject As Object = getDispatchObject(pInput, saveMode)
            If dispObject Is Nothing Then
                Return False
            End If
            ' A Nothing result is reported as a user cancel. It is also Nothing when
            ' getBaseDirectoryForSave shows its error message instead of the browse dialog.
            Dim baseDirectory As String = getBaseDirectoryForSave(dispObject, saveMode)
            If baseDirectory Is Nothing Then
                MUtilities.log(MethodBase.GetCurrentMethod(), 2, "User clicked CANCEL in the PDMP Directory Explorer")
                Return False
            End If

            ' In drawing and 3D mode, an empty MODELFULLNAME attribute means the drawing has no
            ' stored location yet. In that case it is renamed to a name not yet used in
            ' baseDirectory, so the save that follows does not overwrite an existing .mi file.
            If MGlobal.SaveMode.CheckInDrawingAnd3D.Equals(saveMode) Then
                MUtilities.log(MethodBase.GetCurrentMethod(), 3, "SD: calling GetAttribute")
                Dim modelFullName As String = sde.GetAttribute("1", "XPLM", ":MODELFULLNAME")
                'Bei DrawingAndModelMode ist der eckige BoxChange-Aufruf meistens noch da, obwohl FullName schon verloren geht.
                If String.IsNullOrEmpty(modelFullName) Then
                    SetUniqueDrawingName(baseDirectory)
                End If
            End If

            ' The Lisp setq resets the top-assembly-modified flag before any save is issued.
            sde.SendCommand("(setq xplm::*set-the-top-assembly-as-modified* nil)")

            'debug
            Dim stopWatchSaveIt As Stopwatch = Nothing
            ' The stopwatch is only created when measurement is on, and every doPerformanceOutput
            ' call is guarded by the same flag, so a Nothing stopwatch is never passed on.
            If MGlobal.doPerformanceMeasurement Then
                stopWatchSaveIt = Stopwatch.StartNew()
            End If
            ' saveType only labels the performance output; the choice between Save and SaveAll is
            ' made by the objHasDuplicateNames flag that is passed to saveIt.
            Dim saveType As String = ""

            Dim objHasDuplicateNames As Boolean = False
            ' The duplicate check runs only when the application property enables it; otherwise
            ' the flag stays False and plain Save is used.
            If checkForDuplicateFilenameActive() Then
                objHasDuplicateNames = checkForDuplicateFilename(dispObject, saveMode)
            End If
            If objHasDuplicateNames Then
                saveType = "SaveAll"
            Else
                saveType = "Save"
            End If
            ' This saves the dispatch object itself: the selected item in CheckIn3D, or the field
            ' collection object in the other mode.
            saveIt(dispObject, baseDirectory, objHasDuplicateNames)
            'debug
            If MGlobal.doPerformanceMeasurement Then
                MUtilities.doPerformanceOutput(stopWatchSaveIt, saveType, "Execute SD call")
            End If
            ' In drawing and 3D mode, each field value of the collection is saved as well, using
            ' the same Save or SaveAll choice as the first save.
            If (MGlobal.SaveMode.CheckInDrawingAnd3D.Equals(saveMode)) Then
                If (TypeOf (dispObject) Is IFieldCollection) Then
                    Dim pFieldColl As IFieldCollection = dispObject
                    If Not pFieldColl Is Nothing Then
                        'debug
                        If MGlobal.doPerformanceMeasurement Then
                            stopWatchSaveIt = Stopwatch.StartNew()
                        End If

                        For Each pField As IField In pFieldColl
                            saveIt(pField.Value, baseDirectory, objHasDuplicateNames)
                        Next
                        'debug
                        If MGlobal.doPerformanceMeasurement Then
                            MUtilities.doPerformanceOutput(stopWatchSaveIt, saveType, "Execute SD call")
                        End If
                    End If
                End If
            End If
            ' Traversal gives the list of documents that the remaining steps work on; in CheckIn3D
            ' it also adds an OptionRecursive field to pInput, and that field stays there after
            ' save returns.
            Dim xplmDocumentColl As IXPlmDocumentCollection = doTraverse(pInput, dispObject, baseDirectory, saveMode)
            If xplmDocumentColl Is Nothing Then
                Return False
            End If
            ' When any document's ModelFullName is not a file on disk, the check has already
            ' marked those objects as modified and reset their filenames. The objects are
            ' therefore saved again with plain Save so the missing files get written. In drawing
            ' and 3D mode only the field values are saved again here, not the collection object.
            If Not checkForFileCompletenessAndSetObjectsOfMissingFilesToModified(xplmDocumentColl) Then
                If MGlobal.SaveMode.CheckInDrawingAnd3D.Equals(saveMode) Then
                    If (TypeOf (dispObject) Is IFieldCollection) Then
                        Dim pFieldColl As IFieldCollection = dispObject
                        If Not pFieldColl Is Nothing Then
                            For Each pField As IField In pFieldColl
                                saveIt(pField.Value, baseDirectory, False)
                            Next
                        End If
                    End If
                Else
                    saveIt(dispObject, baseDirectory, False)
                End If
            End If

            ' From here on, cursorBusy tells the Finally block to switch the cursor back if a
            ' later step fails or throws.
            sde.SendCommand("(frame2::set-cursor-busy)")
            cursorBusy = True
            ' Fills each document with its file details from the system in one bulk call; addFiles
            ' later reads the FileID field to tell which files are new.
            If Not MProperties.getFileDetailsBulk(xplmDocumentColl) Then
                Return False
            End If
            If Not addFiles(xplmDocumentColl) Then
                Return False
            End If
            If Not updateReferences(xplmDocumentColl) Then
                Return False
            End If
            ' The property update runs twice around the check-in. The first pass, with True,
            ' updates properties and saves the objects again. The second pass, with False, only
            ' updates properties. Both passes do nothing unless the transaction setting for
            ' automatic update is on.
            performPropertyUpdate(xplmDocumentColl, dispObject, baseDirectory, saveMode, True)
            MAccess.checkin(xplmDocumentColl)
            performPropertyUpdate(xplmDocumentColl, dispObject, baseDirectory, saveMode, False)
            xplmDocumentColl = Nothing
            ' After the check-in, the parcel browser tree is rebuilt so it reflects the new state;
            ' the interactive cursor is then restored on the normal path.
            sde.SendCommand("(g-browser::rebuild-browser-tree ""parcel-gbrowser"" )")
            sde.SendCommand("(frame2::set-cursor-interactive)")
            cursorBusy = False
            Return True
        Catch ex As Exception
            MUtilities.errorhandler(ex)
            Return False
        Finally
            If cursorBusy Then
                sde.SendCommand("(frame2::set-cursor-interactive)")
            End If
            MUtilities.logEnd(MethodBase.GetCurrentMethod(), 2)
        End Try
    End Function
    ''' <summary>
    ''' Chooses what gets saved and traversed. In CheckIn3D this is the single selected item, and in
    ''' every other mode the caller's whole field collection is passed through unchanged.
    ''' </summary>
    Private Function getDispatchObject(pInput As CParameterList, saveMode As MGlobal.SaveMode) As Object
        'debug
        MUtilities.logStart(MethodBase.GetCurrentMethod(), 10)
        Dim dispatchObject As Object = Nothing
        If MGlobal.SaveMode.CheckIn3D.Equals(saveMode) Then
            dispatchObject = pInput.FieldCollection.getItemByName("ModelSelItemDispatch").Value
        Else
            dispatchObject = pInput.FieldCollection
        End If
        'debug
        MUtilities.logEnd(MethodBase.GetCurrentMethod(), 10)
        Return dispatchObject
    End Function
    ''' <summary>
    ''' Resolves the directory in this order. First it tries the dispatch pointer (CheckIn3D), or
    ''' the global MODELFULLNAME attribute, and then the drawing owners. If that gives nothing and
    ''' the object already carries a model full name, an error message is shown and Nothing is
    ''' returned. Only an object without any such attribute leads to the browse-folder dialog.
    ''' </summary>
    Private Function getBaseDirectoryForSave(iDispatch As Object, saveMode As MGlobal.SaveMode) As String
        'debug
        MUtilities.logStart(MethodBase.GetCurrentMethod(), 10)
        Dim baseDirectory As String = Nothing
        If MGlobal.SaveMode.CheckIn3D.Equals(saveMode) Then
            baseDirectory = MUtilities.getBaseDirectoryFromDispachPointer(iDispatch)
        Else
            MUtilities.log(MethodBase.GetCurrentMethod(), 10, "SD: calling GetAttribute")
            Dim fullname As String = sde.GetAttribute("1", "XPLM", ":MODELFULLNAME")
            If String.IsNullOrEmpty(fullname) Then
                baseDirectory = getBaseDirectoryFromDrawingOwners(iDispatch)
            Else
                baseDirectory = MUtilities.getBaseDirectory(fullname)
            End If
        End If

        If String.IsNullOrEmpty(baseDirectory) Then
            If objectHasAttribute(iDispatch, saveMode) Then
                'debug
                MUtilities.messageboxhandler(app.GetMessage("SDE0730"), app.GetMessage("SDE0729"), MsgBoxStyle.Critical)
            Else
                Dim pDocument As IXPlmDocument = New CXPlmDocument
                ' If the transaction file has no browseFolder parameters, the method returns
                ' Nothing and no dialog is opened.
                pDocument.ParameterList = MGlobal.utilities.GetXmlParameterList(MGlobal.transactionFile, "browseFolder", Nothing)
                If pDocument.ParameterList Is Nothing Then
                    'debug
                    MUtilities.logEnd(MethodBase.GetCurrentMethod(), 10)
                    Return Nothing
                End If
                ' The browse request goes through the connector, and the chosen folder comes back
                ' in the TargetPath field. An empty TargetPath leaves baseDirectory at its
                ' previous value.
                Dim outDocument As IXPlmDocument = MUtilities.pdmpConnectorInvoke(pDocument)
                pDocument = Nothing
                Dim targetPath As String = outDocument.ParameterList.FieldCollection.getItemByName2("TargetPath")
                If Not String.IsNullOrEmpty(targetPath) Then
                    baseDirectory = targetPath
                End If
            End If
        End If

        If baseDirectory Is Nothing Then
            MUtilities.log(MethodBase.GetCurrentMethod(), 10, "BaseDirectory = Nothing")
        Else
            MUtilities.log(MethodBase.GetCurrentMethod(), 10, "BaseDirectory = " + baseDirectory)
        End If
        'debug
        MUtilities.logEnd(MethodBase.GetCurrentMethod(), 10)
        Return baseDirectory
    End Function
    ''' <summary>
    ''' Walks the fields of the collection in order and returns the base directory of the first
    ''' field value that yields a non-empty one. It returns Nothing when the input is not a field
    ''' collection or when no field value gives a directory.
    ''' </summary>
    Private Function getBaseDirectoryFromDrawingOwners(iDispatch As Object) As String
        'debug
        MUtilities.logStart(MethodBase.GetCurrentMethod(), 10)
        If (TypeOf (iDispatch) Is IFieldCollection) Then
            Dim pFieldColl As IFieldCollection = iDispatch
            If Not pFieldColl Is Nothing Then
                For Each pField As IField In pFieldColl
                    Dim baseDirectory As String = MUtilities.getBaseDirectoryFromDispachPointer(pField.Value)
                    If Not String.IsNullOrEmpty(baseDirectory) Then
                        'debug
                        MUtilities.log(MethodBase.GetCurrentMethod(), 10, "BaseDirectory = " + baseDirectory)
                        MUtilities.logEnd(MethodBase.GetCurrentMethod(), 10)
                        Return baseDirectory
                    End If
                Next
            End If
        End If
        'debug
        MUtilities.log(MethodBase.GetCurrentMethod(), 10, "BaseDirectory = Nothing")
        MUtilities.logEnd(MethodBase.GetCurrentMethod(), 10)
        Return Nothing
    End Function
    ''' <summary>
    ''' In CheckIn3D, the result is True when the dispatch object's model full name attribute is
    ''' non-empty. In the other mode, it is True when the global MODELFULLNAME attribute is set or
    ''' when any field value carries a model full name. The loop stops at the first field that has
    ''' one.
    ''' </summary>
    Private Function objectHasAttribute(iDispatch As Object, saveMode As MGlobal.SaveMode) As Boolean
        'debug
        MUtilities.logStart(MethodBase.GetCurrentMethod(), 10)
        If MGlobal.SaveMode.CheckIn3D.Equals(saveMode) Then
            Dim fullNameMissing As Boolean = String.IsNullOrEmpty(MUtilities.getModelFullNameFromAttribute(iDispatch))
            'debug
            MUtilities.log(MethodBase.GetCurrentMethod(), 10, "Object has attributes? " + fullNameMissing.ToString())
            MUtilities.logEnd(MethodBase.GetCurrentMethod(), 10)
            Return (Not fullNameMissing)
        Else
            MUtilities.log(MethodBase.GetCurrentMethod(), 10, "SD: calling GetAttribute")
            Dim fullname = sde.GetAttribute("1", "XPLM", ":MODELFULLNAME")
            If Not String.IsNullOrEmpty(fullname) Then
                'debug
                MUtilities.log(MethodBase.GetCurrentMethod(), 10, "Object has attributes")
                MUtilities.logEnd(MethodBase.GetCurrentMethod(), 10)
                Return True
            End If
            If (TypeOf (iDispatch) Is IFieldCollection) Then
                Dim pFieldColl As IFieldCollection = iDispatch
                If Not pFieldColl Is Nothing Then
                    For Each pField As IField In pFieldColl
                        If Not String.IsNullOrEmpty(MUtilities.getModelFullNameFromAttribute(pField.Value)) Then
                            'debug
                            MUtilities.log(MethodBase.GetCurrentMethod(), 10, "Object has attributes")
                            MUtilities.logEnd(MethodBase.GetCurrentMethod(), 10)
                            Return True
                        End If
                    Next
                End If
            End If
            'debug
            MUtilities.log(MethodBase.GetCurrentMethod(), 10, "Object has NO attributes")
            MUtilities.logEnd(MethodBase.GetCurrentMethod(), 10)
            Return False
        End If
    End Function
    Private Function doTraverse(pInput As CParameterList, iDispatch As Object, baseDirectory As String, saveMode As MGlobal.SaveMode) As IXPlmDocumentCollection
        'debug
        MUtilities.logStart(MethodBase.GetCurrentMethod(), 4)
        Dim xplmDocColl As IXPlmDocumentCollection = Nothing
        ' Adding OptionRecursive with value "1" to the caller's parameter list is what makes
        ' getSelectedDocuments traverse recursively.
        If MGlobal.SaveMode.CheckIn3D.Equals(saveMode) Then
            'File-Check-In selected: make traverse recursively
            Dim fieldRecursive As IField = New CField
            fieldRecursive.Name = "OptionRecursive"
            fieldRecursive.Value = "1"
            pInput.FieldCollection.Add(fieldRecursive)
            'get list of documents from selected item for recursive check-in (file-check-in of selected item)
            xplmDocColl = MTraverseUtilities.getSelectedDocuments(pInput, baseDirectory, MGlobal.traverseWithProperties)
        Else
            'get list of documents from selected item(s)
            xplmDocColl = MTraverseUtilities.TraverseDrawingAndModel(iDispatch, MGlobal.traverseWithProperties, baseDirectory)
        End If
        'debug
        MUtilities.logEnd(MethodBase.GetCurrentMethod(), 4)
        Return xplmDocColl
    End Function
    ''' <summary>
    ''' Returns True for a Nothing collection, or when every ModelFullName is an existing file. For
    ''' each missing file, the object is marked as modified and the parcel's filename is set to the
    ''' file-name part of ModelFullName. For example, a missing C:\w\p1.pkg gives
    ''' SetFilename(parcelPath, "p1.pkg"), and the result becomes False. Failures in those calls are
    ''' swallowed, but the file is still counted as missing. An exception outside the inner Try ends
    ''' the loop and keeps the result reached so far.
    ''' </summary>
    Private Function checkForFileCompletenessAndSetObjectsOfMissingFilesToModified(docColl As IXPlmDocumentCollection) As Boolean
        Dim filesComplete As Boolean = True
        Try
            'debug
            MUtilities.logStart(MethodBase.GetCurrentMethod(), 4)
            If docColl Is Nothing Then
                'debug
                MUtilities.log(MethodBase.GetCurrentMethod(), 4, "Files complete: True")
                MUtilities.logEnd(MethodBase.GetCurrentMethod(), 4)
                Return True
            End If

            For Each idoc As IXPlmDocument In docColl
                Dim fullName As String = idoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                If (Not My.Computer.FileSystem.FileExists(fullName)) Then
                    Try
                        'selected model missing or filename different on DMS, set it to modified
                        setObjectsToModified(idoc)
                        Dim baseFilename As String = System.IO.Path.GetFileName(fullName)
                        Dim parcelPath As String = idoc.ParameterList.FieldCollection.getItemByName2("ParcelPath")
                        MUtilities.log(MethodBase.GetCurrentMethod(), 4, "SD: calling SetFilename for parcel path " + parcelPath)
                        sde.SetFilename(parcelPath, baseFilename)
                    Catch ex As Exception
                    End Try
                    filesComplete = False
                End If
            Next
        Catch ex As Exception
        Finally
            'debug
            MUtilities.log(MethodBase.GetCurrentMethod(), 4, "Files complete? " + filesComplete.ToString())
            MUtilities.logEnd(MethodBase.GetCurrentMethod(), 4)
        End Try
        Return filesComplete
    End Function
    ''' <summary>
    ''' Marks the object at the document's ParcelPath as modified so that the next save writes it.
    ''' An empty ParcelPath is skipped, and errors are swallowed so one bad document cannot stop the
    ''' completeness check.
    ''' </summary>
    Private Sub setObjectsToModified(idoc As IXPlmDocument)
        Try
            'debug
            MUtilities.logStart(MethodBase.GetCurrentMethod(), 10)
            Dim parcelPath As String = idoc.ParameterList.FieldCollection.getItemByName2("ParcelPath")
            If Not String.IsNullOrEmpty(parcelPath) Then
                'debug
                MUtilities.log(MethodBase.GetCurrentMethod(), 10, "SD: calling setModified for parcel path " + parcelPath)
                sde.setModified(parcelPath)
            End If
        Catch ex As Exception
        Finally
            'debug
            MUtilities.logEnd(MethodBase.GetCurrentMethod(), 10)
        End Try
    End Sub
    ''' <summary>
    ''' Collects every document whose FileID is empty or "0" into one batched addFiles request.
    ''' Afterwards it copies the new IDs and lock state back onto the matching original documents,
    ''' so that updateReferences and the check-in see them. The dictionary is keyed by
    ''' ModelFullName, so two such documents with the same full name make Dictionary.Add throw; that
    ''' exception is handled, and the method returns False.
    ''' </summary>
    Private Function addFiles(xplmDocumentColl As IXPlmDocumentCollection) As Boolean
        Try
            'debug
            MUtilities.logStart(MethodBase.GetCurrentMethod(), 3)

            'Get files which are not on DMS and create a connector call to add it.
            Dim xplmDocCollForAdd As IXPlmDocumentCollection = Nothing
            Dim dictAddFiles As Dictionary(Of String, IXPlmDocument) = Nothing
            For Each idoc As IXPlmDocument In xplmDocumentColl
                Dim fileId As String = idoc.ParameterList.FieldCollection.getItemByName2("FileID")
                If String.IsNullOrEmpty(fileId) OrElse "0".Equals(fileId) Then
                    Dim fullName As String = idoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                    If dictAddFiles Is Nothing Then
                        dictAddFiles = New Dictionary(Of String, IXPlmDocument)
                    End If
                    dictAddFiles.Add(fullName, idoc)
                    Dim docForAdd As IXPlmDocument = New CXPlmDocument
                    docForAdd.ParameterList = MGlobal.utilities.GetXmlParameterList(MGlobal.transactionFile, "addFile", idoc)
                    ' When the addFile template does not provide a TargetPath, one is derived from
                    ' the model full name, so each added file is placed according to its own path.
                    If String.IsNullOrEmpty(docForAdd.ParameterList.FieldCollection.getItemByName2("TargetPath")) Then
                        Dim targetPathField As IField = New CField
                        targetPathField.Name = "TargetPath"
                        targetPathField.Value = MGlobal.utilities.GetPathByFullname(fullName)
                        docForAdd.ParameterList.FieldCollection.Update2(targetPathField)
                    End If
                    If xplmDocCollForAdd Is Nothing Then
                        xplmDocCollForAdd = New CXPlmDocumentCollection
                    End If
                    xplmDocCollForAdd.Add(docForAdd)
                End If
            Next

            ' addFiles call
            If Not xplmDocCollForAdd Is Nothing Then
                ' One addFiles call carries all per-file requests as children. When no document is
                ' new, the connector is not called and the method returns True.
                Dim docAddFiles As IXPlmDocument = New CXPlmDocument
                docAddFiles.ParameterList = MGlobal.utilities.GetXmlParameterList(MGlobal.transactionFile, "addFiles", Nothing)
                If docAddFiles.ParameterList Is Nothing Then
                    Return False
                End If
                docAddFiles.Children = xplmDocCollForAdd
                Dim outXplmDocAdd As IXPlmDocument = MUtilities.pdmpConnectorInvoke(docAddFiles)
                docAddFiles = Nothing
                ' copy the locked states of the new files to the existing files
                If Not outXplmDocAdd Is Nothing AndAlso Not outXplmDocAdd.Children Is Nothing Then
                    For Each addedDoc As IXPlmDocument In outXplmDocAdd.Children
                        Dim addedFullName As String = addedDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                        If Not String.IsNullOrEmpty(addedFullName) Then
                            For Each existingDoc As IXPlmDocument In xplmDocumentColl
                                Dim existingFullName As String = existingDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                                If MUtilities.stringEqualsIgnoreCase(addedFullName, existingFullName) Then
                                    ' found the matching file, so copy the locked states
                                    Dim fieldValue As String = addedDoc.ParameterList.FieldCollection.getItemByName2("FileID")
                                    existingDoc.ParameterList.FieldCollection.getItemByName("FileID").Value = fieldValue
                                    fieldValue = addedDoc.ParameterList.FieldCollection.getItemByName2("FolderID")
                                    existingDoc.ParameterList.FieldCollection.getItemByName("FolderID").Value = fieldValue
                                    fieldValue = addedDoc.ParameterList.FieldCollection.getItemByName2("LockedOnComputer")
                                    existingDoc.ParameterList.FieldCollection.getItemByName("mbsLockComputer").Value = fieldValue
                                    fieldValue = addedDoc.ParameterList.FieldCollection.getItemByName2("LockedByUser")
                                    existingDoc.ParameterList.FieldCollection.getItemByName("mbsLockUser").Value = fieldValue
                                    fieldValue = addedDoc.ParameterList.FieldCollection.getItemByName2("LockPath")
                                    existingDoc.ParameterList.FieldCollection.getItemByName("mbsLockPath").Value = fieldValue
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If
            End If
            Return True
        Catch ex As Exception
            MUtilities.errorhandler(ex)
            Return False
        Finally
            'debug
            MUtilities.logEnd(MethodBase.GetCurrentMethod(), 3)
        End Try
    End Function
    ''' <summary>
    ''' Builds one updateReferences request with an entry for each document reserved in the current
    ''' vault; each entry lists its children once by ModelFullName. For example, an assembly with
    ''' three instances of the same part gets one child entry, not three. The connector is called
    ''' even when no document qualifies, and its result is not inspected.
    ''' </summary>
    Private Function updateReferences(xplmDocumentColl As IXPlmDocumentCollection) As Boolean
        Try
            'debug
            MUtilities.logStart(MethodBase.GetCurrentMethod(), 3)
            Dim docUpdateReferences As IXPlmDocument = New CXPlmDocument
            docUpdateReferences.ParameterList = MGlobal.utilities.GetXmlParameterList(MGlobal.transactionFile, "updateReferences", Nothing)
            For Each xplmDocument As IXPlmDocument In xplmDocumentColl
                If MUtilities.isReserverdInCurrentVault(xplmDocument.ParameterList.FieldCollection) Then
                    Dim docUpdateReference As IXPlmDocument = New CXPlmDocument
                    docUpdateReference.ParameterList = MGlobal.utilities.GetXmlParameterList(MGlobal.transactionFile, "updateReference", xplmDocument.ParameterList)
                    ' A missing updateReference template for a parent document stops the whole
                    ' update with False, before the connector is called.
                    If docUpdateReference.ParameterList Is Nothing Then
                        Return False
                    End If
                    ' Quantity is removed from each entry, which fits the deduplication below:
                    ' each child reference is sent only once, whatever its instance count.
                    docUpdateReference.ParameterList.FieldCollection.RemoveByName("Quantity")
                    docUpdateReference.Children = New CXPlmDocumentCollection
                    If Not xplmDocument.Children Is Nothing AndAlso xplmDocument.Children.Count > 0 Then
                        Dim childrenAdded As New HashSet(Of String)
                        For Each xplmDocChild As IXPlmDocument In xplmDocument.Children
                            If Not xplmDocChild.ParameterList.FieldCollection Is Nothing Then
                                Dim docFullName As String = xplmDocChild.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                                If Not childrenAdded.Contains(docFullName) Then
                                    childrenAdded.Add(docFullName)
                                    Dim docUpdateReferenceChild As IXPlmDocument = New CXPlmDocument
                                    docUpdateReferenceChild.ParameterList = MGlobal.utilities.GetXmlParameterList(MGlobal.transactionFile, "updateReference", xplmDocChild.ParameterList)
                                    docUpdateReference.Children.Add(docUpdateReferenceChild)
                                End If
                            End If
                        Next
                    End If
                    If docUpdateReferences.Children Is Nothing Then
                        docUpdateReferences.Children = New CXPlmDocumentCollection
                    End If
                    docUpdateReferences.Children.Add(docUpdateReference)
                End If
            Next
            MUtilities.pdmpConnectorInvoke(docUpdateReferences)
            docUpdateReferences = Nothing
            Return True
        Catch ex As Exception
            MUtilities.errorhandler(ex)
            Return False
        Finally
            'debug
            MUtilities.logEnd(MethodBase.GetCurrentMethod(), 3)
        End Try
    End Function
    Private Sub performPropertyUpdate(xplmDocumentColl As IXPlmDocumentCollection, iDispatch As Object, baseDirectory As String, saveMode As MGlobal.SaveMode, setModifyFlagAndDoSave As Boolean)
        MUtilities.logStart(MethodBase.GetCurrentMethod(), 3)
        ' Nothing happens unless the transaction value for automatic property update on check-in
        ' is true; the default passed here is False.
        If MUtilities.getPropertyUpdateTransactionValue(
            "AutomaticPropertyUpdateOnCheckIn",
            False) Then
            MProperties.getLocalVersions(xplmDocumentColl)
            MProperties.updatePropertiesDoer(xplmDocumentColl, setModifyFlagAndDoSave)
            If MGlobal.SaveMode.CheckInDrawingAnd3D.Equals(saveMode) Then
                ' In drawing and 3D mode, the ModelFullName of the document at index 1 is written
                ' as the annotation MODELFULLNAME attribute. Backslashes are doubled before quotes
                ' are escaped, so the backslashes added for quotes are not doubled again. For
                ' example, C:\a\"b".mi is sent as C:\\a\\\"b\".mi.
                Dim modelFullname As String = xplmDocumentColl(1).ParameterList.FieldCollection.getItemByName2("ModelFullName")
                MUtilities.log(MethodBase.GetCurrentMethod(), 4, "SD calling SendCommand with xplm::set-anno-attribute for file " + modelFullname)
                sde.SendCommand("(xplm::set-anno-attribute ""MODELFULLNAME"" """ & modelFullname.Replace("\", "\\").Replace("""", "\""") & """)")
            End If
            ' Only the pass before check-in saves again, so that property changes reach the files
            ' that are about to be checked in. The save always uses plain Save.
            If setModifyFlagAndDoSave Then
                MUtilities.log(MethodBase.GetCurrentMethod(), 4, "SD: calling Save")
                saveIt(iDispatch, baseDirectory, False)
                If (MGlobal.SaveMode.CheckInDrawingAnd3D.Equals(saveMode)) Then
                    If (TypeOf (iDispatch) Is IFieldCollection) Then
                        Dim pFieldColl As IFieldCollection = iDispatch
                        If Not pFieldColl Is Nothing Then
                            For Each pField As IField In pFieldColl
                                'debug
                                MUtilities.log(MethodBase.GetCurrentMethod(), 3, "SD: calling Save")
                                saveIt(pField.Value, baseDirectory, False)
                            Next
                        End If
                    End If
                End If
            End If
        End If
        'debug
        MUtilities.logEnd(MethodBase.GetCurrentMethod(), 3)
    End Sub
    ''' <summary>
    ''' Builds the target path from GetName2 and baseDirectory. If that file exists and is
    ''' read-only, the attribute is cleared so the save can write the file. The Finally block sets
    ''' ReadOnly again even when Save or SaveAll throws. When GetName2 gives no name, no attributes
    ''' are touched and only the save is done.
    ''' </summary>
    Private Sub saveIt(obj As Object, baseDirectory As String, saveAllMode As Boolean)
        Dim isReadOnly As Boolean = False
        Dim fullFilename As String = Nothing
        Dim filename As String = sde.GetName2(obj, Nothing, False)
        If Not String.IsNullOrEmpty(filename) Then
            fullFilename = System.IO.Path.Combine(baseDirectory, filename)
            If My.Computer.FileSystem.FileExists(fullFilename) Then
                Dim fileAttributes As System.IO.FileAttributes = System.IO.File.GetAttributes(fullFilename)
                If (fileAttributes And System.IO.FileAttributes.ReadOnly) = System.IO.FileAttributes.ReadOnly Then
                    isReadOnly = True
                    System.IO.File.SetAttributes(fullFilename, System.IO.FileAttributes.Normal)
                End If
            End If
        End If

        Try
            If saveAllMode Then
                MUtilities.log(MethodBase.GetCurrentMethod(), 3, "SD: calling SaveAll")
                sde.SaveAll(obj, baseDirectory)
            Else
                MUtilities.log(MethodBase.GetCurrentMethod(), 3, "SD: calling Save")
                sde.Save(obj, baseDirectory)
            End If
        Finally
            'Wenn gefunden und ReadOnly gesetzt war, also SD den read-only status ebenfalss entfernt hat, dann wider setzen
            If isReadOnly And Not String.IsNullOrEmpty(fullFilename) Then
                System.IO.File.SetAttributes(fullFilename, System.IO.FileAttributes.ReadOnly)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' An empty or missing application property means the duplicate check is off. Any other value
    ''' is turned into a Boolean by GetBoolFromStringVal.
    ''' </summary>
    Private Function checkForDuplicateFilenameActive() As Boolean
        'debug
        MUtilities.logStart(MethodBase.GetCurrentMethod(), 10)
        Dim repairSetting As String = app.GetProperty("SolidDesignerPDMPRepairDuplicateFilenamesBeforeCheckinToPDMP")
        If String.IsNullOrEmpty(repairSetting) Then
            'debug
            MUtilities.logEnd(MethodBase.GetCurrentMethod(), 10)
            Return False
        Else
            Dim isActive As Boolean = MUtilities.GetBoolFromStringVal(repairSetting)
            'debug
            MUtilities.logEnd(MethodBase.GetCurrentMethod(), 10)
            Return isActive
        End If
    End Function
    Private Function checkForDuplicateFilename(iDispatch As Object, saveMode As MGlobal.SaveMode) As Boolean
        'debug
        MUtilities.logStart(MethodBase.GetCurrentMethod(), 4)
        Dim objHasDuplicates As Boolean = False
        ' For CheckInDrawingAnd3D with an active annotation, each field value is checked and the loop stops
        ' at the first duplicate. Otherwise the object is checked as a whole.
        If saveMode = MGlobal.SaveMode.CheckInDrawingAnd3D AndAlso sde.IsAnnotationActive() Then
            If TypeOf (iDispatch) Is CalroTec.IFieldCollection Then
                Dim pFieldColl As CalroTec.IFieldCollection = iDispatch
                For Each pField As CalroTec.IField In pFieldColl
                    MUtilities.log(MethodBase.GetCurrentMethod(), 4, "SD: calling CheckDuplicateFilename")
                    objHasDuplicates = sde.CheckDuplicateFilename(pField.Value)
                    If objHasDuplicates Then
                        Exit For
                    End If
                Next
            End If
        Else
            MUtilities.log(MethodBase.GetCurrentMethod(), 4, "SD: calling CheckDuplicateFilename")
            objHasDuplicates = sde.CheckDuplicateFilename(iDispatch)
        End If
        'debug
        MUtilities.log(MethodBase.GetCurrentMethod(), 4, "Object has duplicates? " + objHasDuplicates.ToString())
        MUtilities.logEnd(MethodBase.GetCurrentMethod(), 4)
        Return objHasDuplicates
    End Function
    ''' <summary>
    ''' Renames the drawing only when baseDirectory already holds drawingName.mi. The numbered
    ''' suffixes are tried from 1 upwards until a free one is found. For example, with D100.mi and
    ''' D100-1.mi present and D100-2.mi free, the drawing is renamed to D100-2. The new name is
    ''' escaped for the Lisp string in the same way as the annotation attribute.
    ''' </summary>
    Private Sub SetUniqueDrawingName(baseDirectory As String)
        'debug
        MUtilities.logStart(MethodBase.GetCurrentMethod(), 4)
        MUtilities.log(MethodBase.GetCurrentMethod(), 5, "SD: GetNameDrawing is called")
        Dim drawingName As String = sde.GetNameDrawing()
        Dim newDrawingFullname As String = System.IO.Path.Combine(baseDirectory, drawingName + ".mi")
        If My.Computer.FileSystem.FileExists(newDrawingFullname) Then
            Dim finished As Boolean = False
            Dim validatedDrawingName As String = Nothing
            Dim index As Integer = 1
            While Not finished
                validatedDrawingName = drawingName + "-" + index.ToString()
                Dim fullname As String = System.IO.Path.Combine(baseDirectory, validatedDrawingName + ".mi")
                If My.Computer.FileSystem.FileExists(fullname) Then
                    index = index + 1
                Else
                    finished = True
                End If
            End While
            MUtilities.log(MethodBase.GetCurrentMethod(), 5, "SD: calling SendCommand with AM_DRAWING_RENAME with " + validatedDrawingName)
            sde.SendCommand("(AM_DRAWING_RENAME :new_name """ + validatedDrawingName.Replace("\", "\\").Replace("""", "\""") + """)")
        End If
        MUtilities.logEnd(MethodBase.GetCurrentMethod(), 4)
    End Sub
End Module
