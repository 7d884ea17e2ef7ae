' Saves a CAD model into the PLM. save optionally writes the part to disk, traverses it with its
' components, requires the root to be checked out, and flattens the tree into a document list plus
' a multimap. It then runs handlePostTraverseOperations, addFiles and _UpdateReferences in that
' order, and finally restores the model as work and display part. The multimap is searched by
' lower-cased full name, and each entry can hold several documents walked from head to next. Both
' handlePostTraverseOperations and addFiles copy values onto every document in a matching entry.
' Failures return False, and exceptions go to errorhandler instead of being rethrown.
Imports System.IO
Imports SolmeTro
Imports CalroTec
Imports XPlmNXConnector

Module MSave

    ''' <summary>
    ''' modelFullName and iRoot are ByRef, so the caller sees the work-part name substituted for an
    ''' empty name and the traversed root tree. True is returned only after files and references are
    ''' processed. When errorhandler returns, save keeps its initial False.
    ''' </summary>
    Public Function save(ByRef modelFullName As String, ByRef iRoot As CXPlmDocument, Optional doSaveOnDisk As Boolean = True) As Boolean
        save = False
        Try
            logStart()
            If Not connect(Nothing) Then
                Exit Function
            End If
            Dim plmUtilities As CXPlmUtilities
            plmUtilities = New CXPlmUtilities()

            Dim iDocList As CXPlmDocumentCollection
            Dim iTraverseMultiMapList As CXPlmMultiMapDocumentCollection
            Dim iTraverseOptions As CTraverseOptions
            iTraverseOptions = New CTraverseOptions()
            iTraverseMultiMapList = New CXPlmMultiMapDocumentCollection()

            iDocList = New CXPlmDocumentCollection()
            If String.IsNullOrEmpty(modelFullName) Then
                modelFullName = xplmCAD.GetWorkPart()
            End If
            ' Passing doSaveOnDisk = False skips writing the part locally before it is traversed.
            If doSaveOnDisk Then
                SaveLocalFile(modelFullName)
            End If
            ' The traversal runs through the INXConnector interface with only the Components
            ' option set, and its result is cast to CXPlmDocument.
            iTraverseOptions.Components = True
            iRoot = CType(CType(xplmCAD, INXConnector).TraverseModel2(modelFullName, iTraverseOptions), CXPlmDocument)

            If iRoot Is Nothing Then
                Throw New Exception("No data after analyzing model found!")
            End If
            ' Saving requires a checked-out root. Otherwise the raised exception names the root's
            ' ModelFullName and goes to errorhandler.
            If Not MUtilities.isCheckedOut(iRoot) Then
                Throw New Exception(String.Format("{0} is not checked out", iRoot.ParameterList.FieldCollection.getItemByName2("ModelFullName")))
            End If
            ' Flat receives the empty list and multimap created above. The following steps iterate
            ' the list and search the map, so this call must come first.
            Flat(iRoot, iDocList, iTraverseMultiMapList, False, False)
            log(LogLevel.Debug, "document collection was created")

            ' Type fields are copied onto the multimap documents here, before addFiles builds its
            ' requests from the same documents.
            handlePostTraverseOperations(iRoot, iDocList, iTraverseMultiMapList)

            If Not addFiles(iDocList, iTraverseMultiMapList) Then
                Return False
            Else
                log(LogLevel.Debug, "adding of files was executed")
            End If
            If Not _UpdateReferences(iDocList) Then
                Return False
            Else
                log(LogLevel.Debug, "updating of references was executed")
            End If


            ' After a successful save the model becomes both the work part and the display part.
            xplmCAD.SetWorkPart(modelFullName, True)
            xplmCAD.SetDisplayPart(modelFullName)
            Return True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try
    End Function

    ''' <summary>
    ''' Runs IdentifyModelType on each flattened document. It then copies that document's ModelType,
    ''' ModelType2 and ModelMustNotSave into every document the multimap holds under the same
    ''' lower-cased ModelFullName, so all occurrences of one file match. The function stops with
    ''' False at the first document IdentifyModelType rejects.
    ''' </summary>
    Private Function handlePostTraverseOperations(ByRef iRoot As CXPlmDocument,
                                                  ByRef iDocList As CXPlmDocumentCollection,
                                                  ByRef iTraverseMultiMapList As CXPlmMultiMapDocumentCollection) As Boolean
        handlePostTraverseOperations = False
        Try
            logStart()
            ' HandleMissingFiles runs once, before any document is processed.
            HandleMissingFiles()

            For Each iChildDoc As CXPlmDocument In iDocList
                Dim iMultiDocumentList As CXPlmMultiMapDocumentCollection = Nothing
                If Not IdentifyModelType(iChildDoc, iMultiDocumentList) Then
                    log(LogLevel.Debug, String.Format("IdentifyModelType failed for {0}", CStr(iChildDoc.ParameterList.FieldCollection.getItemByName2("ModelName"))))
                    Exit Function
                End If
                ' A Nothing multimap skips the copying, but type identification still runs for
                ' every document.
                If iTraverseMultiMapList IsNot Nothing Then
                    Dim iDocuments As CXPlmMultiMapDocumentCollection = Nothing
                    Dim modelFullName As String = String.Empty
                    Dim iDoc As CXPlmDocument = Nothing

                    modelFullName = iChildDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName").ToLower()
                    iDocuments = iTraverseMultiMapList.Find(modelFullName)
                    If iDocuments IsNot Nothing Then
                        iDoc = iDocuments.GetHeadElement()
                        While iDoc IsNot Nothing
                            Dim modelTypeField As CField
                            Dim modelType2Field As CField
                            Dim modelMustNotSaveField As CField

                            modelTypeField = iDoc.ParameterList.FieldCollection.getItemByName("ModelType")
                            modelType2Field = iDoc.ParameterList.FieldCollection.getItemByName("ModelType2")
                            modelMustNotSaveField = iDoc.ParameterList.FieldCollection.getItemByName("ModelMustNotSave")
                            ' A field is overwritten only when the occurrence already has it; a
                            ' missing field is not added.
                            If modelTypeField IsNot Nothing Then
                                modelTypeField.Value = iChildDoc.ParameterList.FieldCollection.getItemByName("ModelType").Value
                            End If
                            If modelType2Field IsNot Nothing Then
                                modelType2Field.Value = iChildDoc.ParameterList.FieldCollection.getItemByName("ModelType2").Value
                            End If
                            If modelMustNotSaveField IsNot Nothing Then
                                modelMustNotSaveField.Value = iChildDoc.ParameterList.FieldCollection.getItemByName("ModelMustNotSave").Value
                            End If
                            ' GetHeadElement and GetNextElement step through the entry's documents
                            ' until Nothing ends the loop.
                            iDoc = iDocuments.GetNextElement()
                        End While
                    End If
                End If
            Next
            handlePostTraverseOperations = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

    End Function

    ''' <summary>
    ''' Fetches PLM status for all documents and assigns target paths. It then sends one "addFiles"
    ''' request with an "addFile" child for each document still lacking XPlmCollaboration data. Each
    ''' reply child is matched back by lower-cased SourceFullName, and its fields are merged into
    ''' every occurrence in the multimap. If no document needs adding, no request is sent and the
    ''' result is True.
    ''' </summary>
    Private Function addFiles(ByRef documentList As CXPlmDocumentCollection, ByRef multidocumentList As CXPlmMultiMapDocumentCollection) As Boolean
        addFiles = False
        Try
            Dim plmUtilities As CXPlmUtilities
            plmUtilities = New CXPlmUtilities()
            Dim iInputDocChildren As CXPlmDocumentCollection = Nothing
            logStart()
            ' If either preparatory step fails, the function returns False before any request is
            ' built.
            If Not GetPlmKnownStatusForDocuments(documentList, multidocumentList) Then
                Return False
            End If
            If Not _SetTargetPath(documentList) Then
                Return False
            End If
            For Each iDoc As CXPlmDocument In documentList
                Dim modelPath As String = String.Empty
                Dim iInputDocChild As CXPlmDocument = Nothing
                modelPath = iDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                log(LogLevel.Debug, String.Format("aModelPath = {0}", modelPath))

                ' Documents with an XPlmCollaboration structure are treated as PLM-known, as in
                ' _SetTargetPath, and get no addFile child.
                If iDoc.ParameterList.StructureCollection.getItemByName("XPlmCollaboration") Is Nothing Then
                    iInputDocChild = New CXPlmDocument()
                    iInputDocChild.ParameterList = plmUtilities.GetXmlParameterList(transactionXmlFile, "addFile", iDoc)
                    If iInputDocChildren Is Nothing Then
                        iInputDocChildren = New CXPlmDocumentCollection()
                    End If

                    iInputDocChildren.Add(iInputDocChild)
                End If
            Next
            If iInputDocChildren IsNot Nothing Then
                Dim iOutput As CXPlmDocument
                Dim iInput As CXPlmDocument
                iInput = New CXPlmDocument()
                iInput.ParameterList = plmUtilities.GetXmlParameterList(transactionXmlFile, "addFiles", Nothing)
                If iInput.ParameterList Is Nothing Then
                    Return False
                End If
                log(LogLevel.Trace, "HEADDOCUMENT")
                log(LogLevel.Trace, CType(iInput, IXPlmDocument))
                If iInput.Children Is Nothing Then
                    iInput.Children = New CXPlmDocumentCollection()
                End If
                ' The collected children replace whatever collection the head already had.
                iInput.Children = iInputDocChildren
                iOutput = xplmPLM.InvokeMethod(iInput)
                log(LogLevel.Trace, "OUTPUT")
                log(LogLevel.Trace, CType(iOutput, IXPlmDocument))
                For Each iDocChild As CXPlmDocument In iOutput.Children
                    Dim sourceFullName As String = iDocChild.ParameterList.FieldCollection.getItemByName2("SourceFullName")
                    Dim multiMapDocument As CXPlmMultiMapDocumentCollection

                    ' SourceFullName is lower-cased to match the multimap lookup. Reply children
                    ' with no matching entry are ignored.
                    multiMapDocument = multidocumentList.Find(sourceFullName.ToLower())
                    If multiMapDocument IsNot Nothing Then
                        Dim iItem As CXPlmDocument
                        iItem = multiMapDocument.GetHeadElement()
                        While iItem IsNot Nothing
                            ' Update merges the reply's fields into each occurrence's field
                            ' collection.
                            iItem.ParameterList.FieldCollection.Update(iDocChild.ParameterList.FieldCollection)
                            iItem = multiMapDocument.GetNextElement()
                        End While
                    End If

                Next

            End If
            addFiles = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try
    End Function

    ''' <summary>
    ''' Builds one "updateReferences" request. For each non-member document with children it adds an
    ''' "updateReference" parent entry, whose children are that parent's distinct relations. The
    ''' request is sent in one call even when no parent qualified. The function returns False only
    ''' when a parent's parameter list is missing or an exception occurs.
    ''' </summary>
    Private Function _UpdateReferences(ByRef documentList As CXPlmDocumentCollection) As Boolean
        _UpdateReferences = False
        Try
            logStart()
            Dim plmUtilities As CXPlmUtilities
            plmUtilities = New CXPlmUtilities()
            Dim iOutputDoc As CXPlmDocument
            Dim iInputDoc As CXPlmDocument
            iInputDoc = New CXPlmDocument()
            iInputDoc.ParameterList = plmUtilities.GetXmlParameterList(transactionXmlFile, "updateReferences", Nothing)
            log(LogLevel.Trace, "HEADDOCUMENT")
            log(LogLevel.Trace, CType(iInputDoc, IXPlmDocument))
            For Each iDoc As CXPlmDocument In documentList
                ' A parent whose ModelMember is "1" gets no reference entry of its own.
                If iDoc.ParameterList.FieldCollection.getItemByName2("ModelMember") = "1" Then
                    log(LogLevel.Trace, String.Format("Parent ({0}) is member, so no references handling to be done", iDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")))
                ElseIf iDoc.Children IsNot Nothing AndAlso iDoc.Children.Count > 0 Then
                    ' The hashtable is keyed by upper-cased ModelName and deduplicates relations
                    ' per parent. For example, children "bolt", "Bolt" and "nut" produce two
                    ' relations, and the second bolt is skipped.
                    Dim children As New Hashtable
                    Dim iInputDocMetData As CParameterList
                    Dim iDocUpdateReference As CXPlmDocument
                    ' The parent entry is built from a minimal list holding only ModelFullName and
                    ' an empty ModelQuantity, not from the document's full parameters.
                    iInputDocMetData = New CParameterList()
                    iInputDocMetData.FieldCollection.AddField("ModelFullName", iDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName"))
                    iInputDocMetData.FieldCollection.AddField("ModelQuantity", "")
                    iDocUpdateReference = New CXPlmDocument()
                    iDocUpdateReference.ParameterList = plmUtilities.GetXmlParameterList(transactionXmlFile, "updateReference", iInputDocMetData)
                    If iDocUpdateReference.ParameterList Is Nothing Then
                        Return False
                    End If
                    log(LogLevel.Trace, "_UpdateReferences for PARENTDOC")
                    log(LogLevel.Trace, CType(iDocUpdateReference, IXPlmDocument))
                    For Each iChildDoc As CXPlmDocument In iDoc.Children
                        Dim iDocUpdateReferenceChild As CXPlmDocument
                        Dim iChildName As String = iChildDoc.ParameterList.FieldCollection.getItemByName2("ModelName")
                        Dim iChildFullName As String = iChildDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                        Dim iClRelationModel As CXPlmDocument
                        iClRelationModel = iChildDoc
                        If children.ContainsKey(iChildName.ToUpper()) Then
                            log(LogLevel.Trace, String.Format("Child ({0}) already added as relation", iChildFullName))
                            Continue For
                        End If
                        ' A member child is replaced by its first child (index 1) as the relation
                        ' target, and a member without children is skipped. The dedupe key still
                        ' uses the member's own name.
                        If iChildDoc.ParameterList.FieldCollection.getItemByName2("ModelMember") = "1" Then
                            log(LogLevel.Trace, String.Format("Child ({0}) is member, so no get generic to be child instead", iDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")))
                            If iChildDoc.Children IsNot Nothing AndAlso iChildDoc.Children.Count > 0 Then
                                iClRelationModel = iChildDoc.Children(1)
                            Else
                                log(LogLevel.Trace, String.Format("Child ({0}) is member,  but no generic found below :", iDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")))
                                Continue For
                            End If
                        End If
                        iDocUpdateReferenceChild = New CXPlmDocument()
                        ' The child entry is built from the relation target's parameter list,
                        ' which is the generic for members and otherwise the child itself.
                        iDocUpdateReferenceChild.ParameterList = plmUtilities.GetXmlParameterList(transactionXmlFile, "updateReference", iClRelationModel.ParameterList)
                        log(LogLevel.Trace, "_UpdateReferences for CHILDDOC")
                        log(LogLevel.Trace, CType(iDocUpdateReferenceChild, IXPlmDocument))
                        If iDocUpdateReference.Children Is Nothing Then
                            iDocUpdateReference.Children = New CXPlmDocumentCollection()
                        End If
                        iDocUpdateReference.Children.Add(iDocUpdateReferenceChild)
                        children.Add(iChildName.ToUpper(), iClRelationModel)
                    Next
                    If iInputDoc.Children Is Nothing Then
                        iInputDoc.Children = New CXPlmDocumentCollection()
                    End If
                    iInputDoc.Children.Add(iDocUpdateReference)
                End If
            Next

            iOutputDoc = xplmPLM.InvokeMethod(iInputDoc)
            log(LogLevel.Trace, "_UpdateReferences OUTPUT")
            log(LogLevel.Trace, CType(iOutputDoc, IXPlmDocument))
            _UpdateReferences = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try


    End Function

    ''' <summary>
    ''' Processes each document that is neither PLM-known nor already given a TargetPath. It picks a
    ''' folder, copies the file there when it lies outside LocalVaultDir, and records TargetPath. A
    ''' model under LocalVaultDir uses its own directory; otherwise a "browseFolder" request asks
    ''' the PLM for TargetPath.
    ''' </summary>
    Private Function _SetTargetPath(documentList As CXPlmDocumentCollection) As Boolean
        Try
            logStart()
            Dim plmUtilities As CXPlmUtilities
            plmUtilities = New CXPlmUtilities()
            Dim retVal As Boolean = False
            Dim targetDir As String = Nothing
            If documentList IsNot Nothing AndAlso documentList.Count > 0 Then
                For Each iDoc As CXPlmDocument In documentList
                    Dim modelFullName As String = String.Empty
                    ' PLM-known documents count as success and need no target folder.
                    If iDoc.ParameterList.StructureCollection.getItemByName("XPlmCollaboration") IsNot Nothing Then
                        log(LogLevel.Debug, String.Format("Found CLB data for model ({0}) so no TargetPath need because is PLM-Known", CStr(iDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName"))))
                        retVal = True
                        Continue For
                    End If

                    modelFullName = iDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                    log(LogLevel.Trace, "ADOC")
                    log(LogLevel.Trace, CType(iDoc, IXPlmDocument))
                    If String.IsNullOrEmpty(iDoc.ParameterList.FieldCollection.getItemByName2("TargetPath")) Then
                        log(LogLevel.Trace, "TargetPath does not exist in document")

                        ' The prefix test is case-sensitive. With LocalVaultDir "C:\Vault", model
                        ' "C:\Vault\P\a.prt" gives "C:\Vault\P" with no browse or copy. Model
                        ' "D:\W\a.prt" triggers a browse, and a reply of "C:\Vault\X" saves it as
                        ' "C:\Vault\X\a.prt".
                        If modelFullName.StartsWith(LocalVaultDir) Then

                            targetDir = Path.GetDirectoryName(modelFullName)
                        End If
                        ' targetDir is declared outside the loop. A model outside the vault
                        ' therefore reuses a vault folder found for an earlier document and is not
                        ' browsed again.
                        If String.IsNullOrEmpty(targetDir) OrElse Not targetDir.StartsWith(LocalVaultDir) Then
                            Dim iInputDoc As CXPlmDocument = New CXPlmDocument()
                            iInputDoc.ParameterList = plmUtilities.GetXmlParameterList(transactionXmlFile, "browseFolder", Nothing)
                            If iInputDoc.ParameterList Is Nothing Then
                                Return False
                            End If
                            targetDir = CType(xplmPLM.InvokeMethod(iInputDoc), CXPlmDocument).ParameterList.FieldCollection.getItemByName2("TargetPath")
                        End If

                        log(LogLevel.Trace, "TargetPath was determined")

                        ' A folder that does not exist, including an empty browse reply, ends the
                        ' loop and returns False.
                        If Not System.IO.Directory.Exists(targetDir) Then
                            retVal = False
                            Exit For
                        End If
                        ' Files outside the vault are saved into the target folder, and
                        ' ModelFullName and ModelPath are repointed to the copy.
                        If Not modelFullName.StartsWith(LocalVaultDir) Then
                            Dim fileName As String
                            Dim fileNameWithoutExtension As String
                            Dim extension As String
                            Dim targetFile As String
                            fileName = Path.GetFileName(modelFullName)
                            fileNameWithoutExtension = Path.GetFileNameWithoutExtension(modelFullName)
                            extension = Path.GetExtension(modelFullName)
                            targetFile = Path.Combine(targetDir, fileName)
                            SaveAsLocalFile(modelFullName, targetFile)
                            iDoc.ParameterList.FieldCollection.getItemByName("ModelFullName").Value = targetFile
                            iDoc.ParameterList.FieldCollection.getItemByName("ModelPath").Value = targetDir

                        End If
                        ' TargetPath is written into the document's fields through Update2, so
                        ' addFile requests built later can read it.
                        Dim iField As IField
                        iField = New CField()
                        iField.Name = "TargetPath"
                        iField.Value = (targetDir)
                        iDoc.ParameterList.FieldCollection.Update2(iField)
                        retVal = True

                    End If
                Next
            End If
            Return retVal
        Catch ex As Exception
            ' Exceptions are passed to errorhandler and reported to addFiles as False.
            errorhandler(ex)
            Return False
        Finally
            logEnd()
        End Try
    End Function


End Module
