' Keeps vault metadata and AutoCAD drawings in step. showProperties and the ByRef updateTitleBlock
' start from the selected or active drawing and fetch vault data for all documents in one batched
' request through getFileDetailsBulk. They then open each checked-out drawing, write title-block
' attributes and custom properties into it, and close it again. Every path that writes drawings
' first calls a FilterOpenDocuments overload and then ReopenDocuments in a Finally block, because
' both use the shared reopen list in MReload. Most routines log and rethrow exceptions, while
' getFileDetailsBulk and the ByRef updateTitleBlock hand them to errorhandler and return False.
Imports CalroTec

Module MProperties
    ''' <summary>
    ''' Shows the vault file card for each selected drawing. When the card reports Result "OK", it
    ''' fetches the refreshed vault data and writes it into that drawing. The selection is read only
    ''' when pInputData is Nothing; otherwise docColl stays Nothing, the loop is skipped and True is
    ''' returned after the vault and connection checks.
    ''' </summary>
    Public Function showProperties(pInputData As IXPlmDocument) As Boolean
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 2)

            Dim docColl As IXPlmDocumentCollection = Nothing
            If Not isDocumentInVault(Nothing) Then
                Return False
            End If
            If Not connect("") Then
                Return False
            End If
            If pInputData Is Nothing Then
                docColl = AutoCADConnector.GetSelectedModels()
            End If
            If docColl IsNot Nothing Then
                ' Fills each selected item's parameter list in place, so the "showFileCard"
                ' transaction below can build its fields from the vault data.
                If Not getFileDetailsBulk(docColl) Then
                    Return False
                End If

                For Each doc As IXPlmDocument In docColl
                    Dim headDoc As New CXPlmDocument
                    ' A new header is built for every document, so each file card is a separate
                    ' server call with exactly one child.
                    headDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "showFileCards", Nothing)
                    If headDoc.ParameterList Is Nothing Then
                        Return False
                    End If
                    log(3, "HEADDOCUMENT", headDoc)
                    Dim plmDoc As New CXPlmDocument
                    plmDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "showFileCard", doc)
                    If headDoc.Children Is Nothing Then
                        headDoc.Children = New CXPlmDocumentCollection
                    End If
                    headDoc.Children.Add(plmDoc)
                    log(3, "CHILDDOCUMENT", plmDoc)
                    Dim reopened As Boolean
                    Try
                        ' Closes the open drawings under the vault path and records them. The
                        ' Finally block reopens them even when this iteration ends through Return
                        ' False or Continue For.
                        If Not FilterOpenDocuments() Then
                            Return False
                        End If
                        Dim output As IXPlmDocument = pdmpConnector.InvokeMethod(headDoc)
                        log(3, "OUTPUT", output)
                        Dim result As String = output?.ParameterList?.FieldCollection?.getItemByName2("Result")
                        ' A missing output, parameter list or field yields Nothing through the
                        ' null-conditional chain, which also fails this comparison. Only an
                        ' explicit "OK" leads to an update.
                        If Not "OK".Equals(result) Then
                            Continue For
                        End If
                        ' The details are fetched again for this one document, so the update uses
                        ' the vault values as they are after the file card, not those read before
                        ' the loop.
                        Dim updateDocColl As New CXPlmDocumentCollection
                        updateDocColl.Add(doc)
                        If Not getFileDetailsBulk(updateDocColl) Then
                            Return False
                        End If
                        For Each plmDocument As IXPlmDocument In updateDocColl
                            If Not updateProperties(plmDocument) Then
                                Return False
                            End If
                        Next
                    Finally
                        reopened = ReopenDocuments()
                    End Try
                    ' Reached only when the Try ended normally; ReopenDocuments as shown either
                    ' returns True or throws.
                    If Not reopened Then
                        Return False
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            log(2, ex)
            Throw
        Finally
            logEnd(2)
        End Try
    End Function

    ''' <summary>
    ''' Update properties of active and local referenced models.
    ''' </summary>
    ''' <param name="pInput">List of properties which changed in the AutoCAD</param>
    ''' <param name="documentList">Document list.</param>
    ''' <returns>True, if successful</returns>
    Public Function updateProperties(ByVal pInput As CParameterList, Optional documentList As IXPlmDocumentCollection = Nothing,
                                     Optional setModifyFlag As Boolean = False) As Boolean
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 2)
            If pInput Is Nothing Then
                Return False
            End If
            ' An empty pInput means the call came from a context menu and uses the active drawing;
            ' otherwise the drawing comes from the dispatch pointer in ModelSelItemDispatch.
            Dim baseDirectory As String = Nothing
            Dim fullName As String = Nothing
            Dim disp As Object = Nothing
            Dim refDocumentList As IXPlmDocumentCollection = Nothing

            'check whether pInput contains properties
            If pInput.FieldCollection.Count = 0 Then
                'update triggered from the context menus
                'active document to set the cplExchangeTitleBlock property
                disp = AutoCADConnector.GetActiveDocument()
                fullName = AutoCADConnector.GetFullName(disp)
                If Not String.IsNullOrEmpty(fullName) Then
                    baseDirectory = utilities.GetPathByFullname(fullName)
                End If
            Else
                'update triggered from the transfer properties command
                disp = pInput.FieldCollection.getItemByName("ModelSelItemDispatch").Value
                baseDirectory = getBaseDirectoryFromDispachPointer(disp)
            End If

            ' The base directory serves only as a gate: if neither source yields one, nothing is
            ' updated.
            If baseDirectory Is Nothing Then
                Return False
            End If

            ' Without a caller-supplied list, the documents come from traversing the active
            ' document, so disp is reset to the active document in both branches.
            If documentList Is Nothing Then
                disp = AutoCADConnector.GetActiveDocument()
                If Not traverse(disp, documentList) Then
                    Return False
                End If
            End If
            refDocumentList = documentList
            If refDocumentList IsNot Nothing Then
                ' As in check-in, the open drawings of the list are closed while they are written
                ' and reopened afterwards, the active one active again.
                If Not FilterOpenDocuments(refDocumentList) Then
                    Return False
                End If
                Try
                    ' A Return inside Try still runs the Finally, so the drawings closed by
                    ' FilterOpenDocuments are reopened before the result reaches the caller.
                    Return updateProperties(refDocumentList, setModifyFlag)
                Finally
                    ReopenDocuments()
                End Try
            End If
            ' Reached only when there is still no document list after traverse.
            Return False
        Catch ex As Exception
            log(2, ex)
            Throw
        Finally
            logEnd(2)
        End Try
    End Function

    ''' <summary>
    ''' Applies the single-document update to each item in order and stops at the first failure,
    ''' leaving later items unwritten. An empty collection returns True; Nothing returns False.
    ''' </summary>
    Public Function updateProperties(docColl As IXPlmDocumentCollection, setModifyFlag As Boolean) As Boolean
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 5)
            If docColl Is Nothing Then
                Return False
            End If
            For Each doc As IXPlmDocument In docColl
                If Not updateProperties(doc) Then
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            log(2, ex)
            Throw
        Finally
            logEnd(5)
        End Try
    End Function

    ''' <summary>
    ''' Writes vault data into one drawing: first the title-block attributes on all layouts, then
    ''' the custom-property structures. Documents without a FileID, or that are not checked out with
    ''' a valid state, are skipped but still count as success. It does not close other open drawings
    ''' itself, so its callers in this module run it between FilterOpenDocuments and
    ''' ReopenDocuments.
    ''' </summary>
    Private Function updateProperties(aDocument As IXPlmDocument) As Boolean
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 6)
            Dim disp As Object = Nothing
            Dim modelFullName As String = aDocument.ParameterList.FieldCollection.getItemByName2("FileID")

            If Not String.IsNullOrEmpty(modelFullName) Then
                ' FileID only decides whether the document belongs to the vault. The variable is
                ' then reused for ModelFullName, which is the path actually opened.
                modelFullName = aDocument.ParameterList.getFieldFromFieldCollection("ModelFullName").StringValue
                Dim valid As Boolean
                If isCheckedOut(aDocument, valid) AndAlso valid Then
                    Try
                        ' The Finally closes this drawing whether the updates succeed, return
                        ' False or throw. If Open itself fails, disp stays Nothing and nothing is
                        ' closed.
                        disp = AutoCADConnector.Open(modelFullName)
                        If Not updateTitleBlock(aDocument, True, disp) Then
                            Return False
                        End If
                        Dim modelType As String = aDocument.ParameterList.FieldCollection.getItemByName2("ModelType")
                        ' The "UpdateProperties" transaction yields a structure named by the
                        ' AutoCADCustomPropertiesName setting. Each of its fields is merged into
                        ' the document's structure of that name, and then the whole
                        ' StructureCollection, not only that structure, is sent to the drawing.
                        Dim propList As IFieldCollection = utilities.GetXmlParameterList(transactionFile, "UpdateProperties", aDocument).getStructure(utilities.GetProperty("AutoCADCustomPropertiesName")).FieldCollection
                        Dim plmProperties As IStructure = aDocument.ParameterList.getStructure(utilities.GetProperty("AutoCADCustomPropertiesName"))
                        For Each field As IField In propList
                            plmProperties.FieldCollection.Update2(field)
                        Next
                        AutoCADConnector.SetProperties(disp, aDocument.ParameterList.StructureCollection)
                    Finally
                        If disp IsNot Nothing Then
                            AutoCADConnector.Close(disp, True)
                        End If
                    End Try
                End If
            Else
                log(5, "No File ID found")
            End If
            Return True
        Finally
            logEnd(6)
        End Try
    End Function

    ''' <summary>
    ''' Finds the title blocks in the drawing file and fills in their attributes. Each block first
    ''' looks for its own transaction "UpdateTitleBlock_" plus its name; a block named A3 uses
    ''' "UpdateTitleBlock_A3" if it exists and otherwise falls back to the generic
    ''' "UpdateTitleBlock". The file is addressed by ModelFullName, so pDisp is read only for the
    ''' active layout when allLayouts is False.
    ''' </summary>
    Public Function updateTitleBlock(doc As IXPlmDocument, allLayouts As Boolean, pDisp As Object) As Boolean
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 5)
            Dim modelFullName As String = doc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            Dim titleblocks As IParameterList = utilities.GetXmlParameterList(transactionFile, "DetectTitleBlocks", Nothing)
            Dim blocks As IFieldCollection = AutoCADConnector.DetectBlocks2(modelFullName, titleblocks)
            For Each blk As IField In blocks
                Dim blockName As String = blk.StringValue
                Dim transaction As String = "UpdateTitleBlock_" & blockName
                Dim titleblock As IParameterList = Nothing
                If Not transactionExists(transaction, titleblock, doc) Then
                    titleblock = utilities.GetXmlParameterList(transactionFile, "UpdateTitleBlock", doc)
                End If
                Dim layoutName As String = Nothing
                If Not allLayouts Then
                    layoutName = AutoCADConnector.GetActiveLayoutName(pDisp)
                End If
                ' With allLayouts True, layoutName stays Nothing and every layout is written.
                AutoCADConnector.SetBlockAttributes3(modelFullName, blockName, allLayouts, layoutName, titleblock.FieldCollection)
            Next
            Return True
        Catch ex As Exception
            log(2, ex)
            Throw
        Finally
            logEnd(5)
        End Try
    End Function

    ''' <summary>
    ''' Sends one "getFileDetailsBulk" request with a "getFileDetailBulk" child per document and
    ''' copies the returned fields back into the caller's documents. It returns False when a
    ''' parameter list or the output is missing; exceptions go to errorhandler and also become False
    ''' instead of propagating.
    ''' </summary>
    Public Function getFileDetailsBulk(ByVal docColl As IXPlmDocumentCollection) As Boolean
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 5)
            Dim headerDoc As IXPlmDocument = New CXPlmDocumentClass
            headerDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "getFileDetailsBulk", Nothing)
            If headerDoc.ParameterList Is Nothing Then
                Return False
            End If
            For Each doc As IXPlmDocument In docColl
                Dim childDoc As IXPlmDocument = New CXPlmDocumentClass
                childDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "getFileDetailBulk", doc)
                If childDoc.ParameterList Is Nothing Then
                    Return False
                End If
                If headerDoc.Children Is Nothing Then
                    headerDoc.Children = New CXPlmDocumentCollection
                End If
                headerDoc.Children.Add(childDoc)
            Next

            Dim output As IXPlmDocument = pdmpConnector.InvokeMethod(headerDoc)
            'clean the DocumentCollection for the local references
            headerDoc = Nothing

            If output Is Nothing Then
                Return False
            End If

            ' Results are matched by position, not by name: output child i updates docColl(i),
            ' both 1-based, so the answer must keep the request order. For example, the third
            ' child returned updates the third document sent.
            If output.Children IsNot Nothing Then
                Dim count As Integer = output.Children.Count
                Dim i As Integer
                For i = 1 To count
                    Dim child As IXPlmDocument = output.Children.Item(i)
                    docColl(i).ParameterList.FieldCollection.Update(child.ParameterList.FieldCollection)
                Next
            End If

            Return True
        Catch ex As Exception
            errorhandler(ex)
            Return False
        Finally
            logEnd(5)
        End Try
    End Function

    ''' <summary>
    ''' Command entry for the active drawing. It saves the drawing, which provides reloadDoc and
    ''' reloadDocColl, and then updates the title blocks of every checked-out, valid document in
    ''' that list. Outside the vault it returns True without changes; each Exit Function returns the
    ''' Boolean default, False.
    ''' </summary>
    Public Function updateTitleBlock(ByRef pInput As IParameterList, ByRef pOutput As IParameterList, allLayouts As Boolean) As Boolean
        Try
            If Not initApplication() Then
                Return False
            End If
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

            If isDocumentInVault(Nothing) Then
                If Not connect("") Then
                    Return False
                End If
                Dim disp As Object = AutoCADConnector.GetActiveDocument()
                If disp Is Nothing Then
                    Exit Function
                End If
                Dim doc As IXPlmDocument = AutoCADConnector.CreateDocument(disp, 1)
                If doc Is Nothing Then
                    Exit Function
                End If
                Dim valid As Boolean
                If isCheckedOut(doc, valid) Then
                    If valid Then
                        Dim reloadDoc As IXPlmDocument = Nothing
                        Dim reloadDocColl As IXPlmDocumentCollection = Nothing
                        ' A failed save stops here only when it still produced a document list.
                        If Not save(disp, reloadDoc, reloadDocColl) AndAlso reloadDocColl IsNot Nothing Then
                            'abort if user hits cancel button
                            Exit Function
                        End If
                        Try
                            ' Closes the listed drawings so each can be opened on its own below;
                            ' the outer Finally reopens them and reactivates the former active
                            ' drawing however the loop ends.
                            If Not FilterOpenDocuments(reloadDocColl) Then
                                Return False
                            End If
                            If Not getFileDetailsBulk(reloadDocColl) Then
                                Return False
                            End If
                            Dim parentModelFullName As String = reloadDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                            For Each reloadItem As IXPlmDocument In reloadDocColl
                                Dim modelFullName As String = reloadItem.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                                Dim disp2 As Object = Nothing
                                Try
                                    Dim valid2 As Boolean
                                    ' Each item is checked on its own; items that are not checked
                                    ' out or not valid are skipped without failing the run.
                                    If isCheckedOut(reloadItem, valid2) AndAlso valid2 Then
                                        disp2 = AutoCADConnector.Open(modelFullName)
                                        If Not updateTitleBlock(reloadItem, allLayouts, disp2) Then
                                            Return False
                                        End If
                                    End If
                                Finally
                                    ' Closes the drawing opened for this item, including when
                                    ' updateTitleBlock returned False or threw.
                                    If disp2 IsNot Nothing Then
                                        AutoCADConnector.Close(disp2, True)
                                    End If
                                End Try
                            Next
                        Finally
                            ReopenDocuments()
                        End Try
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            ' Errors here end in errorhandler and a False result rather than a rethrow.
            log(1, ex)
            errorhandler()
            Return False
        Finally
            logEnd(1)
        End Try
    End Function

End Module
