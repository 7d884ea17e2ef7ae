' Saves, converts and re-references CAD models by pairing a CAD-side connector with the PDM
' connector MGlobal.pdmpConnector, whose requests are parameter lists built from named XML
' configuration sections. The Obsolete add helpers walk the module-level m_Documents and
' m_DocumentMultiMap, which RefGetAll and GetRefConfigInfo replace with new empty collections.
' convertPDF and convertSTEP funnel into createViewFiles, which opens the model, reads export
' settings from the transaction file, names the output through getModelSaveAsName and saves a view
' file. saveNewInventorDocument saves through a file dialog and registers vault paths with the PDM
' before writing, while RefSetPath rewrites the references inside a model.
Imports CalroTec
Imports SolmeTro
Imports System.Windows.Forms

Module MSave

    ''' <summary>
    ''' Documents walked by addFiles and updateReferences. Index 1 is treated as the root model:
    ''' addFiles returns it, and replaceInventorReferences saves it. RefGetAll and GetRefConfigInfo
    ''' replace this with a new empty collection whenever a model name is given.
    ''' </summary>
    Private m_Documents As CalroTec.CXPlmDocumentCollection
    ''' <summary>
    ''' Groups documents by lowercased model full name, so that collaboration data or a reference
    ''' replacement for one file reaches every occurrence of it. setCollaboration and
    ''' replaceInventorReferences both lowercase their key before calling Find.
    ''' </summary>
    Private m_DocumentMultiMap As CalroTec.CXPlmMultiMapDocumentCollection

    ''' <summary>
    ''' add files to pdmp-vault
    ''' </summary>
    ''' <param name="pResult"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Obsolete>
    Private Function addFiles(ByRef pResult As CalroTec.IXPlmDocument) As Boolean
        ' Splits m_Documents into files outside MGlobal.VaultFullPath and files already in the
        ' vault. Files outside are queued as addFile requests and remembered by ModelFullName.
        ' Files inside only receive collaboration data. False is returned only through the two
        ' explicit early exits.
        addFiles = False
        Try
            MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 4)
            Dim aHeadDocument As CalroTec.IXPlmDocument
            Dim aAddDocs As CalroTec.IXPlmDocumentCollection = Nothing
            Dim aConvertedDocs As Dictionary(Of String, CalroTec.IXPlmDocument) = Nothing
            For Each aDoc As CalroTec.IXPlmDocument In m_Documents
                Dim aModelPath As String = aDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                MUtilities.log(5, "aModelPath = " & aModelPath)
                ' This is a case-sensitive prefix test. With VaultFullPath C:\Vault, the path
                ' C:\Vault\a.ipt counts as in the vault, but c:\vault\a.ipt does not.
                If Not aModelPath.StartsWith(MGlobal.VaultFullPath) Then
                    MUtilities.log(5, "file does not exist in vault")
                    MUtilities.log(5, "CHILDDOCUMENT", aDoc)
                    If aConvertedDocs Is Nothing Then
                        aConvertedDocs = New Dictionary(Of String, CalroTec.IXPlmDocument)
                    End If
                    ' Dictionary.Add throws ArgumentException when two documents outside the vault
                    ' share a ModelFullName, which aborts the whole call. The key must equal the
                    ' SourceFullName that the PDM echoes back, because the reply loop looks
                    ' documents up by that value.
                    aConvertedDocs.Add(aDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName"), aDoc)
                    Dim aAddDoc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocumentClass
                    ' Each request document gets a parameter list mapped from its source document
                    ' through the addFile XML template.
                    aAddDoc.ParameterList = MUtilities.getXMLParameterList("addFile", aDoc)
                    If aAddDocs Is Nothing Then
                        aAddDocs = New CalroTec.CXPlmDocumentCollectionClass
                    End If
                    aAddDocs.Add(aAddDoc)
                Else
                    'the file is in vault
                    MUtilities.log(5, "file exists in vault")
                    ' Files already in the vault get their XPlmCollaboration structure right away.
                    ' New files get it only after the PDM reply below has been merged in.
                    setCollaboration(aDoc)
                End If
            Next
            If Not aAddDocs Is Nothing Then
                ' Every queued file needs a TargetPath before the request is sent. setTargetPath
                ' may ask once for a folder, and returns False when no document received a path in
                ' this call.
                If Not setTargetPath(aAddDocs) Then
                    Return False
                End If
                aHeadDocument = New CalroTec.CXPlmDocumentClass
                aHeadDocument.ParameterList = MUtilities.getXMLParameterList("addFiles", Nothing)
                If aHeadDocument.ParameterList Is Nothing Then
                    Return False
                End If
                MUtilities.log(5, "HEADDOCUMENT", aHeadDocument)
                If aHeadDocument.Children Is Nothing Then
                    aHeadDocument.Children = New CalroTec.CXPlmDocumentCollectionClass
                End If
                ' The head request owns all queued addFile documents as its children, so a single
                ' InvokeMethod call adds every new file.
                aHeadDocument.Children = aAddDocs
                ' This is one round trip to the PDM. Each child of the reply must carry a
                ' SourceFullName naming the local file it answers.
                Dim aResult As CalroTec.IXPlmDocument = MGlobal.pdmpConnector.InvokeMethod(aHeadDocument)
                MUtilities.log(5, "OUTPUT", aResult)

                For Each aDoc As CalroTec.IXPlmDocument In aResult.Children

                    Dim aSourceFullName As String = aDoc.ParameterList.FieldCollection.getItemByName2("SourceFullName")
                    ' Maps the reply back to the original document. A SourceFullName that is not a
                    ' key of aConvertedDocs raises KeyNotFoundException, which reaches the caller
                    ' through the rethrow.
                    Dim aSourceDoc As CalroTec.IXPlmDocument = aConvertedDocs(aSourceFullName)
                    ' Merges the reply fields into the source document. setCollaboration then
                    ' picks up the returned SourceFullName as its lookup key in preference to
                    ' ModelFullName.
                    aSourceDoc.ParameterList.FieldCollection.Update(aDoc.ParameterList.FieldCollection)
                    setCollaboration(aSourceDoc)
                    MUtilities.log(5, "SOURCEDOC after setCollaboration(...)", aSourceDoc)
                Next

                ' Must run after every setCollaboration call, because it reads the new vault name
                ' from each occurrence's XPlmCollaboration structure.
                replaceInventorReferences(aAddDocs)

                MUtilities.log(5, "replacing of inventor references was executed")
            End If

            'return first document 
            pResult = m_Documents(1)
            Return True
        Catch Ex As Exception
            ' Rethrows without wrapping, so the caller sees the original exception and stack.
            Throw

        Finally
            ' logEnd in Finally pairs with logStart, so the log scope closes on success, on an
            ' early Return and on an exception alike.
            MUtilities.logEnd(4)
        End Try


    End Function

    <Obsolete>
    Private Function setCollaboration(pDoc As CalroTec.IXPlmDocument) As Boolean
        ' Maps pDoc through the setCollaboration XML template into an XPlmCollaboration structure.
        ' The same fields are then merged into pDoc and into every occurrence of the same file
        ' found in m_DocumentMultiMap, so all instances of a file carry identical vault data.
        setCollaboration = False
        Try
            MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 4)

            Dim aParamList As CalroTec.IParameterList = New CalroTec.CParameterListClass
            Dim aModelFullName As String = Nothing
            Dim aStructure As CalroTec.CStructure

            Dim aUpdateParamList As CalroTec.CParameterList = New CalroTec.CParameterListClass
            Dim aMultiMapDocumentCollection As CalroTec.CXPlmMultiMapDocumentCollection
            Dim aDoc As CalroTec.CXPlmDocument

            MUtilities.log(5, "PDOC", pDoc)

            ' SourceFullName takes precedence whenever it is set. Either value is lowercased to
            ' form the multimap key; for example, SourceFullName C:\Work\A.ipt gives the key
            ' c:\work\a.ipt.
            If String.IsNullOrEmpty(pDoc.ParameterList.FieldCollection.getItemByName2("SourceFullName")) Then
                aModelFullName = pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName").ToLower
                MUtilities.log(5, "modelFullName = " & aModelFullName & "(from ModelFullName)")
            Else
                aModelFullName = pDoc.ParameterList.FieldCollection.getItemByName2("SourceFullName").ToLower
                MUtilities.log(5, "modelFullName = " & aModelFullName & "(from SourceFullName)")
            End If

            ' The mapped list is computed once and reused for pDoc and for every occurrence below.
            aUpdateParamList = MUtilities.getXMLParameterList("setCollaboration", pDoc)
            MUtilities.log(5, "MAPPED PARAMETERLIST", aUpdateParamList)

            ' Reuses an existing XPlmCollaboration structure or creates and attaches one. Repeated
            ' calls therefore update fields in place rather than adding a second structure.
            aStructure = pDoc.ParameterList.getStructure("XPlmCollaboration")
            If aStructure Is Nothing Then
                aStructure = New CalroTec.CStructureClass
                aStructure.Name = "XPlmCollaboration"
                pDoc.ParameterList.StructureCollection.Add(aStructure)
            End If
            aStructure.FieldCollection.Update(aUpdateParamList.FieldCollection)

            ' When Find returns Nothing, the file has no registered occurrences. Only pDoc is then
            ' updated, and this is not an error.
            aMultiMapDocumentCollection = m_DocumentMultiMap.Find(aModelFullName)
            If Not aMultiMapDocumentCollection Is Nothing Then
                ' The bucket is iterated cursor-style. GetNextElement returns Nothing after the
                ' last element, which ends the loop.
                aDoc = aMultiMapDocumentCollection.GetHeadElement
                While Not aDoc Is Nothing
                    aStructure = aDoc.ParameterList.StructureCollection.getItemByName("XPlmCollaboration")
                    If aStructure Is Nothing Then
                        aStructure = New CalroTec.CStructureClass
                        aStructure.Name = "XPlmCollaboration"
                        aDoc.ParameterList.StructureCollection.Add(aStructure)
                    End If
                    aStructure.FieldCollection.Update(aUpdateParamList.FieldCollection)
                    aDoc = aMultiMapDocumentCollection.GetNextElement
                End While
            End If
            MUtilities.log(5, "reused docs was updated")
            Return True

        Catch Ex As Exception
            Throw

        Finally
            MUtilities.logEnd(4)
        End Try

    End Function

    <Obsolete>
    Private Function updateReferences() As Boolean
        ' Handles documents that have children and already carry collaboration data. For each, it
        ' counts the children by their vault ModelFullName and builds one updateReference parent
        ' entry holding a child entry per distinct vault file with its quantity. All parent
        ' entries go under one head document, which is sent in a single call.
        updateReferences = False
        Try
            MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 4)

            Dim aResult As CalroTec.IXPlmDocument
            Dim aHeadDocument As CalroTec.IXPlmDocument
            aHeadDocument = New CalroTec.CXPlmDocumentClass
            aHeadDocument.ParameterList = MUtilities.getXMLParameterList("updateReferences", Nothing)
            MUtilities.log(5, "HEADDOCUMENT", aHeadDocument)
            Dim aQuantity As String
            For Each aDoc As CalroTec.IXPlmDocument In m_Documents
                If aDoc.Children IsNot Nothing AndAlso aDoc.Children.Count > 0 Then
                    If aDoc.ParameterList.getStructure("XPlmCollaboration") IsNot Nothing Then
                        Dim aConvertedDocs As Dictionary(Of String, CalroTec.IXPlmDocument) = Nothing
                        Dim aQuantities As Dictionary(Of String, Integer) = Nothing
                        ' The parent is identified by its vault path from XPlmCollaboration, not
                        ' by its local ModelFullName.
                        Dim aVaultFullPath As String = aDoc.ParameterList.getStructure("XPlmCollaboration").FieldCollection.getItemByName2("ModelFullName")
                        For Each aChildDoc As CalroTec.IXPlmDocument In aDoc.Children
                            ' Every child must carry an XPlmCollaboration structure, because the
                            ' field is read from it without a Nothing check. Children whose vault
                            ' name is empty are left out of the counts.
                            Dim aConvertedModelFullName As String = aChildDoc.ParameterList.getStructure("XPlmCollaboration").FieldCollection.getItemByName2("ModelFullName")
                            If Not String.IsNullOrEmpty(aConvertedModelFullName) Then
                                If aQuantities Is Nothing Then
                                    aQuantities = New Dictionary(Of String, Integer)

                                End If
                                If aConvertedDocs Is Nothing Then
                                    aConvertedDocs = New Dictionary(Of String, CalroTec.IXPlmDocument)
                                End If
                                ' Worked example: three children with vault names A, A and B give
                                ' aConvertedDocs {A, B}, keeping the first child for each name,
                                ' and aQuantities {A: 2, B: 1}.
                                If Not aConvertedDocs.ContainsKey(aConvertedModelFullName) Then
                                    aConvertedDocs.Add(aConvertedModelFullName, aChildDoc)
                                End If
                                If Not aQuantities.ContainsKey(aConvertedModelFullName) Then
                                    aQuantities.Add(aConvertedModelFullName, 1)
                                Else
                                    aQuantities(aConvertedModelFullName) = aQuantities(aConvertedModelFullName) + 1
                                End If
                            End If
                        Next
                        ' Both dictionaries are created together on the first child that has a
                        ' vault name. A parent whose children all lack one therefore adds no
                        ' entry.
                        If aConvertedDocs IsNot Nothing And aQuantities IsNot Nothing Then
                            Dim aParamList As CalroTec.IParameterList = New CalroTec.CParameterListClass
                            aParamList.FieldCollection.AddField("ModelFullName", aVaultFullPath)
                            ' The parent entry carries an empty Quantity; only the child entries
                            ' carry counts.
                            aParamList.FieldCollection.AddField("Quantity", "")
                            Dim aParentRefDoc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocumentClass
                            aParentRefDoc.ParameterList = MUtilities.getXMLParameterList("updateReference", aParamList)
                            If aParentRefDoc.ParameterList Is Nothing Then
                                ' Returning here discards the whole batch, including parents
                                ' already gathered, and the PDM is never contacted.
                                Return False
                            End If
                            aParentRefDoc.Children = New CalroTec.CXPlmDocumentCollectionClass

                            For Each aKVP As KeyValuePair(Of String, CalroTec.IXPlmDocument) In aConvertedDocs
                                Dim aChildParamList As CalroTec.IParameterList = New CalroTec.CParameterListClass
                                aChildParamList.FieldCollection.AddField("ModelFullName", aKVP.Key)
                                ' The count is passed as an Integer, for example 2 for file A in
                                ' the example above.
                                aChildParamList.FieldCollection.AddField("Quantity", aQuantities(aKVP.Key))

                                Dim aChildRefDoc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocumentClass
                                aChildRefDoc.ParameterList = MUtilities.getXMLParameterList("updateReference", aChildParamList)

                                MUtilities.log(5, "CHILDDOC", aChildRefDoc)
                                aParentRefDoc.Children.Add(aChildRefDoc)
                            Next

                            If aHeadDocument.Children Is Nothing Then
                                aHeadDocument.Children = New CalroTec.CXPlmDocumentCollectionClass
                            End If
                            aHeadDocument.Children.Add(aParentRefDoc)
                            MUtilities.log(5, "PARENTDOC", aParentRefDoc)


                        End If
                    End If
                End If
            Next
            ' The request is sent even when no parent qualified. In that case the head document
            ' has no children.
            aResult = MGlobal.pdmpConnector.InvokeMethod(aHeadDocument)
            MUtilities.log(5, "OUTPUT", aResult)
            updateReferences = True
        Catch Ex As Exception
            Throw

        Finally
            MUtilities.logEnd(4)
        End Try
    End Function

    ''' <summary>
    ''' set path for new documents in local fs
    ''' </summary>
    ''' <param name="aAddDocs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Obsolete>
    Private Function setTargetPath(aAddDocs As IXPlmDocumentCollection) As Boolean
        ' Gives a TargetPath to each queued document that lacks one. The folder is requested at
        ' most once, through the PDM browseFolder request, and reused for the rest of the call.
        ' The function returns True only if at least one document received a path and the chosen
        ' folder exists; it returns False when every document already had a TargetPath.
        setTargetPath = False
        Try
            MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 4)
            Dim aResult As Boolean = False
            Dim aPath As String = Nothing
            Dim aFilename As String
            If aAddDocs IsNot Nothing AndAlso aAddDocs.Count > 0 Then
                For Each aDoc As CalroTec.IXPlmDocument In aAddDocs
                    MUtilities.log(5, "ADOC", aDoc)
                    If String.IsNullOrEmpty(aDoc.ParameterList.FieldCollection.getItemByName2("TargetPath")) Then
                        MUtilities.log(5, "TargetPath does not exist in document")
                        ' aPath stays empty only until the first folder is chosen. After that,
                        ' later documents reuse it without another request.
                        If String.IsNullOrEmpty(aPath) Then
                            Dim aBrowseFolderDoc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocumentClass
                            aBrowseFolderDoc.ParameterList = MUtilities.getXMLParameterList("browseFolder", Nothing)
                            If aBrowseFolderDoc.ParameterList Is Nothing Then
                                Return False
                            End If
                            aBrowseFolderDoc = MGlobal.pdmpConnector.InvokeMethod(aBrowseFolderDoc)
                            aPath = aBrowseFolderDoc.ParameterList.FieldCollection.getItemByName2("TargetPath")
                            MUtilities.log(5, "TargetPath was determined")
                            ' A returned folder that does not exist on disk ends the loop at once,
                            ' so the function returns False.
                            If Not IO.Directory.Exists(aPath) Then
                                aResult = False
                                Exit For
                            End If
                        End If
                        aFilename = IO.Path.GetFileName(aDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName"))
                        ' Existing files are never overwritten. For example, source C:\Work\A.ipt
                        ' with folder D:\New throws if D:\New\A.ipt already exists, which aborts
                        ' addFiles.
                        If IO.File.Exists(IO.Path.Combine(aPath, aFilename)) Then
                            Throw New Exception("file '" & aFilename & "' exists in '" & aPath & "'")
                        End If
                        Dim aField As CalroTec.IField = New CalroTec.CFieldClass
                        aField.Name = "TargetPath"
                        aField.Value = aPath
                        ' Update2 writes the single TargetPath field into the document's field
                        ' collection.
                        aDoc.ParameterList.FieldCollection.Update2(aField)
                        aResult = True
                    End If
                Next
            End If
            Return aResult

        Catch Ex As Exception
            Throw
        Finally
            MUtilities.logEnd(4)
        End Try
    End Function

    <Obsolete>
    Private Function replaceInventorReferences(aDocs As IXPlmDocumentCollection) As Boolean
        ' For every newly added file, finds each occurrence of its old local name in
        ' m_DocumentMultiMap and points it at the vault name stored in its XPlmCollaboration
        ' structure. The root model is saved once at the end. Occurrences without collaboration
        ' data or without a ModelOccurrenceDispatch field are left as they are.
        replaceInventorReferences = False
        Try
            MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 4)
            Dim aNewFilename As String = Nothing
            Dim aOldFilename As String = Nothing
            If aDocs IsNot Nothing Then
                Dim aDocCollection As CalroTec.CXPlmMultiMapDocumentCollection
                Dim aDoc As CalroTec.CXPlmDocument
                For Each aAddDoc As CalroTec.IXPlmDocument In aDocs
                    MUtilities.log(5, "ADOC", aAddDoc)
                    ' The old name comes from the request document's SourceFullName. It is
                    ' lowercased to match the keys used by setCollaboration.
                    aOldFilename = aAddDoc.ParameterList.FieldCollection.getItemByName2("SourceFullName").ToLower
                    aDocCollection = m_DocumentMultiMap.Find(aOldFilename)
                    If Not aDocCollection Is Nothing Then
                        aDoc = aDocCollection.GetHeadElement
                        While Not aDoc Is Nothing
                            If Not aDoc.ParameterList.getStructure("XPlmCollaboration") Is Nothing Then
                                aNewFilename = aDoc.ParameterList.getStructure("XPlmCollaboration").FieldCollection.getItemByName2("ModelFullName")
                                MUtilities.log(5, "replace inventor reference of (" & aOldFilename & ") to (" & aNewFilename & ")")
                                If Not aDoc.ParameterList.FieldCollection.getItemByName("ModelOccurrenceDispatch") Is Nothing Then
                                    Dim aModelOccDispatch As Object = aDoc.ParameterList.FieldCollection.getItemByName("ModelOccurrenceDispatch").Value
                                    ' Replaces the occurrence's referenced file with the vault
                                    ' name. The model is then reloaded from disk after each
                                    ' replacement rather than once at the end.
                                    inventorConnector.Replace(aModelOccDispatch, aNewFilename, False)
                                    inventorConnector.ReloadDocumentsFromDisk()
                                    MUtilities.log(5, "replace inventor reference was executed")
                                End If
                            End If
                            aDoc = aDocCollection.GetNextElement
                        End While
                    End If
                Next
                ' Saves only the root model, resolved from m_Documents(1) by getModelDispatch.
                ' This runs whenever aDocs is not Nothing, even if no occurrence was replaced.
                inventorConnector.Save(getModelDispatch(m_Documents(1)))
                MUtilities.log(5, "model was saved after replacing")
            End If

            Return True
        Catch Ex As Exception
            Throw

        Finally
            MUtilities.logEnd(4)
        End Try
    End Function
    <Obsolete>
    Private Function getModelDispatch(aDoc As CalroTec.IXPlmDocument) As Object
        ' Returns the CAD-side model object for aDoc. If aDoc is the active document, compared
        ' through SourceFullName or through ModelFullName when that is empty, the object comes
        ' from the active document's ModelDispatch field; otherwise it comes from aDoc's own
        ' field. A missing field throws, and a Nothing aDoc yields Nothing.
        Try
            Dim aModelDispatch As Object = Nothing
            If aDoc IsNot Nothing Then
                Dim aActiveFilename As String = inventorConnector.GetActiveDocument2.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                Dim aSourcefullname As String = aDoc.ParameterList.FieldCollection.getItemByName2("SourceFullName")
                Dim aModelFullName As String = aDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                If String.IsNullOrEmpty(aSourcefullname) Then
                    aSourcefullname = aModelFullName
                End If
                ' This is plain string equality, so names that differ in case or in path form take
                ' the second branch.
                If aActiveFilename = aSourcefullname Then
                    Dim aActiveDocument As CalroTec.IXPlmDocument = inventorConnector.GetActiveDocument2
                    If aActiveDocument.ParameterList.FieldCollection.getItemByName("ModelDispatch") Is Nothing Then
                        Throw New Exception("field 'ModelDispatch' does not exist in root doc")
                    End If
                    aModelDispatch = aActiveDocument.ParameterList.FieldCollection.getItemByName("ModelDispatch").Value
                Else
                    If aDoc.ParameterList.FieldCollection.getItemByName("ModelDispatch") Is Nothing Then
                        Throw New Exception("field 'ModelDispatch' does not exist")
                    End If
                    aModelDispatch = aDoc.ParameterList.FieldCollection.getItemByName("ModelDispatch").Value
                End If

            End If
            Return aModelDispatch
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Converts a given inventor part, assembly or layout into PDF
    ''' use the filename under migrationtarget as convertion name
    ''' if file under migrationtarget does not exist, convert job abort
    ''' </summary>
    ''' <param name="pInput">Inputdocument including filename of inventorfile</param>
    ''' <returns>result</returns>
    ''' <remarks></remarks>
    Public Function convertPDF(pInput As CalroTec.IParameterList) As Boolean
        ' Reads CADSYSTEM and TargetPath from the createViewFiles XML section. It converts only
        ' when the system is INVENTOR, compared case-insensitively. Any other system, or a Nothing
        ' pInput, returns True without converting, while a missing section returns False.
        Try
            MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 4)
            If Not pInput Is Nothing Then

                Dim aViewableInput As CalroTec.IParameterList = MUtilities.getXMLParameterList("createViewFiles", Nothing)
                If aViewableInput Is Nothing Then Return False
                Dim aCADSystem As String = aViewableInput.FieldCollection.getItemByName2("CADSYSTEM")
                Dim aTargetformat As String = "PDF"
                Dim aTargetPath As String = aViewableInput.FieldCollection.getItemByName2("TargetPath")

                MUtilities.log(5, "convert to (" & aTargetformat & ") and save to (" & aTargetPath & ")")

                Select Case aCADSystem.ToUpper
                    Case "INVENTOR"
                        If Not createViewFiles(pInput, aCADSystem, aTargetformat, aTargetPath) Then
                            Return False
                        End If
                End Select
            End If
            Return True
        Catch ex As Exception
            Throw

        Finally
            MUtilities.logEnd(4)

        End Try

    End Function

    ''' <summary>
    ''' Converts a given inventor part into STEP
    ''' use the filename under migrationtarget as convertion name
    ''' if file under migrationtarget does not exist, convert job abort
    ''' </summary>
    ''' <param name="pInput">Inputdocument including filename of inventorfile</param>
    ''' <returns>result</returns>
    ''' <remarks></remarks>
    Public Function convertSTEP(pInput As CalroTec.IParameterList) As Boolean
        ' Follows the same path as convertPDF, but with STEP as the target format. The
        ' single-sheet check inside createViewFiles applies only to PDF, so it never runs here.
        Try
            MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 4)
            If Not pInput Is Nothing Then

                Dim aViewableInput As CalroTec.IParameterList = MUtilities.getXMLParameterList("createViewFiles", Nothing)
                If aViewableInput Is Nothing Then Return False
                Dim aCADSystem As String = aViewableInput.FieldCollection.getItemByName2("CADSYSTEM")
                Dim aTargetformat As String = "STEP"
                Dim aTargetPath As String = aViewableInput.FieldCollection.getItemByName2("TargetPath")
                MUtilities.log(5, "convert to (" & aTargetformat & ") and save to (" & aTargetPath & ")")

                Select Case aCADSystem.ToUpper
                    Case "INVENTOR"
                        If Not createViewFiles(pInput, aCADSystem, aTargetformat, aTargetPath) Then
                            Return False
                        End If
                End Select
            End If
            Return True
        Catch Ex As Exception
            Throw

        Finally
            MUtilities.logEnd(4)

        End Try
    End Function

    ''' <summary>
    ''' core for default and lightweight converter
    ''' </summary>
    ''' <param name="pInput"></param>
    ''' <param name="aCADSystem"></param>
    ''' <param name="aTargetExtension"></param>
    ''' <param name="aTargetPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function createViewFiles(pInput As CalroTec.CParameterList, aCADSystem As String,
                                     aTargetExtension As String, aTargetPath As String) As Boolean
        ' Opens the model and reads optional translator settings from the transaction file. It
        ' then computes the output name and saves a view file, either by extension alone or
        ' through a translator ClassID together with the full parameter list. Errors never
        ' propagate from here: they are logged, passed to errorhandler, the model is closed, and
        ' False is returned.
        createViewFiles = False
        ' Any runtime error below jumps to L1. createViewFiles still holds its default False
        ' there, so failure is reported through the return value instead of an exception.
        On Error GoTo L1

        '---logging!
        MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 4)

        Dim aUtilites As CXPlmUtilities = New CXPlmUtilities
        Dim aTargetFile As String
        Dim aModelFullName As String
        Dim aMigrationTarget As String
        Dim aExtension As String
        Dim aAction As String
        Dim aModel
        Dim aRenameExtension As Boolean = False
        Dim aViewableExportParams As CalroTec.IParameterList = Nothing
        Dim aFieldCollection As CalroTec.IFieldCollection = New CalroTec.CFieldCollectionClass
        ' If application initialisation fails, False is returned before any model is opened.
        If Not MUtilities.initApplication() Then Return False
        ' Starts as the lowercased format, for example PDF becomes pdf. getModelSaveAsName
        ' replaces it through ByRef with the final extension before it is stored as TargetFormat.
        aExtension = aTargetExtension.ToLower
        ' aAction keeps the original case. It becomes SINGLESHEET-PDF only for PDF output
        ' configured as single sheet.
        aAction = aTargetExtension
        aModelFullName = pInput.FieldCollection.getItemByName2("ModelFullName")
        aMigrationTarget = pInput.FieldCollection.getItemByName2("MigrationTarget")

        MUtilities.log(5, "action = " & aAction & ", modelFullName = " & aModelFullName & ", migrationTarget = " & aMigrationTarget)

        If aTargetExtension.ToUpper = "PDF" Then
            If isSingelSheet(aCADSystem, aTargetExtension) Then
                aAction = "SINGLESHEET-PDF"
            End If
            MUtilities.log(5, "PDF : action = " & aAction)
        End If

        ' Suppresses the application's alert dialogs for the open and save that follow.
        inventorConnector.DisplayAlerts = False

        '---open source file in Inventor
        aModel = inventorConnector.Open(aModelFullName, New CalroTec.CFieldCollectionClass)
        MUtilities.log(5, "model was loaded")

        '---require data from XML config file
        Dim aUseTranslator As Boolean = getViewableExportParameter(aCADSystem, aTargetExtension, aViewableExportParams)
        MUtilities.log(5, "PARAMETERLIST", aViewableExportParams)

        If aViewableExportParams IsNot Nothing Then
            ' A section without a Translator structure stops the job: errorMessage is set, the
            ' model is closed, and False is returned.
            If aViewableExportParams.getStructure("Translator") Is Nothing Then
                errorMessage = "Missing Translator Parameter for Job"
                inventorConnector.Close(aModelFullName)
                Return False
            End If
        Else
            ' When no section exists, an empty list is created so the fields below can still be
            ' added. The default export is used in this case.
            aViewableExportParams = New CalroTec.CParameterListClass
            aViewableExportParams.FieldCollection = New CalroTec.CFieldCollectionClass
        End If

        ' Example: action PDF, model C:\W\Part1.ipt and an empty TargetPath give
        ' C:\W\Part1.ipt.pdf. The new extension is appended to the full file name, keeping its own
        ' extension.
        aTargetFile = getModelSaveAsName(aAction, aModelFullName, aViewableExportParams, aExtension, aTargetPath)

        '---add further parameter which may be required by method SaveAsViewable:
        aViewableExportParams.FieldCollection.AddField("ModelSaveAsName", aTargetFile)
        aViewableExportParams.FieldCollection.AddField("TargetFormat", aExtension)
        aViewableExportParams.FieldCollection.AddField("ACTION", aAction)

        MUtilities.log(5, "PARAMETERLIST", aViewableExportParams)

        '---save the model
        If aUseTranslator = False Then
            ' The default export selects the format from the extension alone.
            aFieldCollection = inventorConnector.SaveAsViewFile(aModel, aExtension)
        Else
            ' The translator export passes the ClassID from the Translator structure and every
            ' list field, including ModelSaveAsName, TargetFormat and ACTION added above.
            aFieldCollection = inventorConnector.SaveAsViewFile2(aModel, aViewableExportParams.getStructure("Translator").FieldCollection.getItemByName2("ClassID"), aViewableExportParams.FieldCollection)
        End If

        MUtilities.log(5, "viewable was created")

        '---close the open model
        inventorConnector.Close(aModelFullName)

        createViewFiles = True
        MUtilities.logEnd(4)

        Exit Function
L1:
        MUtilities.log(4, Err.Description)
        errorhandler()
        ' aModel is still Nothing when the failure happened before or during Open. In that case
        ' there is nothing to close.
        If Not aModel Is Nothing Then
            closeModelQuietly(aModelFullName)
        End If
        MUtilities.logEnd(4)
        Exit Function

    End Function

    ''' <summary>
    ''' Closes a model by name and logs any exception instead of rethrowing it. The error path uses
    ''' it so that a failing close cannot replace the error that led there.
    ''' </summary>
    Private Sub closeModelQuietly(pModelFullName As String)
        Try
            inventorConnector.Close(pModelFullName)
        Catch ex As Exception
            MUtilities.log(4, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Function to get a given Translation Exporter Parameter form XML file
    ''' to carry out inventor export functions. A translation exporter configure
    ''' different settings. These Settings should be handled here and required
    ''' parameter should be read from the Converter_Configuration File
    ''' </summary>
    ''' <param name="cadsystem">the Cad System the function shall be executed against, in case of multiple systems in scope add the correspondent scripting library or function</param>
    ''' <param name="action">the Action field value from transactionfile</param>
    ''' <param name="params">the parameterliststructure to add data to</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getViewableExportParameter(cadsystem As String, action As String, ByRef params As CalroTec.CParameterList) As Boolean
        ' Looks up the section named <cadsystem>_ViewableExportParameter_<action> in
        ' MGlobal.transactionFile. A failing lookup is swallowed, so params becomes Nothing and
        ' False is returned instead of an exception.
        Try
            Dim aUtilites As CXPlmUtilities = New CXPlmUtilities
            Dim aparamList As CalroTec.CParameterList = Nothing
            Try
                aparamList = aUtilites.GetXmlParameterList(
                                    MGlobal.transactionFile,
                                    cadsystem & "_ViewableExportParameter_" & action,
                                    Nothing)
            Catch Ex As Exception
                Err.Clear()
            End Try

            ' params is always overwritten, so any list passed in by the caller is discarded.
            params = aparamList
            If params Is Nothing Then
                Return False   'nothing to do 
            Else
                Return True
            End If

        Catch Ex As Exception
            Throw

        End Try

    End Function


    ''' <summary>
    ''' Function to get the Filename to save a Inventor CAD File in the Export-Input directory 
    ''' Check for file conventions in file Converter_Configuration.xml
    ''' check in method if the getViewableExport parameter and use targetFormat from method as file extension
    ''' </summary>
    ''' <param name="action">viewable target file type</param>
    ''' <param name="ModelFullName">Source File ModelFullName</param>
    ''' <param name="targetFormat">new name of target filename</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getModelSaveAsName(action As String,
                                        ByRef ModelFullName As String,
                                        ByRef viewAbleExportParameters As CalroTec.CParameterList,
                                        ByRef targetFormat As String,
                                        aTargetPath As String
                                        ) As String
        ' Chooses the output extension. It starts from the lowercased action, then applies fixed
        ' substitutions: 3DPDF and SINGLESHEET-PDF to pdf, VRML to zgl, TIF to tiff, JPEG to jpg.
        ' 3DPDF and VRML match case-sensitively, the others case-insensitively. A non-blank
        ' Translator FileExtension overrides all of these.
        Try
            Dim aDirectory As String = IO.Path.GetDirectoryName(ModelFullName)
            Dim aFilename As String = IO.Path.GetFileName(ModelFullName)

            '---lowercase extension for output-filename, e.g.: Test.dwg --> Test.sat

            Dim aExtension As String = action.ToLower

            '---rename extension 
            If action = "3DPDF" Then
                aExtension = "pdf"
            End If

            If action = "VRML" Then
                aExtension = "zgl"
            End If

            If action.ToUpper = "TIF" Then
                aExtension = "tiff"
            End If

            If action.ToUpper = "JPEG" Then
                aExtension = "jpg"
            End If

            If action.ToUpper = "SINGLESHEET-PDF" Then
                aExtension = "pdf"
            End If

            If Not viewAbleExportParameters Is Nothing AndAlso Not viewAbleExportParameters.StructureCollection.getItemByName("Translator") Is Nothing Then
                If Not viewAbleExportParameters.StructureCollection.getItemByName("Translator").FieldCollection.getItemByName("FileExtension") Is Nothing Then
                    ' A blank or whitespace-only FileExtension keeps the extension chosen earlier.
                    If viewAbleExportParameters.StructureCollection.getItemByName("Translator").FieldCollection.getItemByName2("FileExtension").Trim.Length > 0 Then
                        aExtension = viewAbleExportParameters.StructureCollection.getItemByName("Translator").FieldCollection.getItemByName2("FileExtension")
                    End If
                End If
            End If

            ' The chosen extension is written back through the ByRef targetFormat, so the caller
            ' stores the same value as TargetFormat.
            targetFormat = aExtension

            ' Without a target path, the output sits beside the source file. Example: C:\W\Asm.iam
            ' with action STEP and TargetPath D:\Out gives D:\Out\Asm.iam.step.
            If String.IsNullOrEmpty(aTargetPath) Then
                getModelSaveAsName = IO.Path.Combine(aDirectory, aFilename & "." & aExtension)
            Else
                getModelSaveAsName = IO.Path.Combine(aTargetPath, aFilename & "." & aExtension)
            End If
        Catch Ex As Exception
            Throw

        End Try
    End Function


    ''' <summary>
    ''' Check from Transactionfile if the pdf output should be singlesheet or multisheet file
    ''' </summary>
    ''' <param name="cadsystem"></param>
    ''' <param name="action"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function isSingelSheet(cadsystem As String, action As String) As Boolean
        ' Reads the <cadsystem>_getPDFType section and returns the SINGLESHEET field of the
        ' structure named after the uppercased action. A missing section or structure means False,
        ' that is, multi-sheet. Unlike getViewableExportParameter, errors from the lookup
        ' propagate.
        Try
            Dim aResult As Boolean = False
            Dim aUtilites As CXPlmUtilities = New CXPlmUtilities
            Dim aparamList As CalroTec.IParameterList = Nothing
            aparamList = aUtilites.GetXmlParameterList(
                                MGlobal.transactionFile,
                                cadsystem & "_getPDFType",
                                Nothing)

            If aparamList Is Nothing Then Return False 'nothing to do 

            Dim aStructure As CalroTec.IStructure = aparamList.getStructure(action.ToUpper)
            If Not aStructure Is Nothing Then
                ' Convert.ToBoolean accepts only true or false, ignoring case. Any other text
                ' throws, and the exception is rethrown.
                aResult = Convert.ToBoolean(aStructure.FieldCollection.getItemByName2("SINGLESHEET"))
            End If
            Return aResult
        Catch Ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' open dialog impersonate a document for pdm
    ''' </summary>
    ''' <param name="pInput">CalroTec.IParameterList.fieldCollection.getItemByName("ModelDoc").Value as inventor document</param>
    ''' <remarks></remarks>
    Public Sub saveNewInventorDocument(pInput As CalroTec.IParameterList)
        ' Saves the model passed as ModelDoc under a name the user chooses in a SaveFileDialog
        ' limited to the model's native extension. The proposed name is a serial number when one
        ' is configured. A vault path is registered with the PDM before the file is written, and
        ' the data card may be shown afterwards. DWG drawings and a Nothing ModelDoc are skipped
        ' without any action.
        Try
            MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 4)
            Dim objModelDoc As Object = pInput.FieldCollection.getItemByName("ModelDoc").Value
            If Not objModelDoc Is Nothing Then
                If Not inventorConnector.IsInventorDWG(objModelDoc) Then
                    MUtilities.log(10, "objModelDoc was found")

                    Dim aDirectory As String = ""
                    Dim aOutputFullFilename As String
                    Dim aOutputSerialNumber As String
                    Dim aShowDatacard As Boolean
                    Dim aMaxIteration As Integer
                    Dim aUseSerialNumber As Boolean
                    Dim aSerialNumberName As String
                    Dim aResultDoc As IXPlmDocument

                    Dim aInputDoc As IXPlmDocument
                    Dim aDocuments As IXPlmDocumentCollection
                    Dim aResultDocs As IXPlmDocumentCollection

                    Dim aSaveFileDialog As SaveFileDialog = New SaveFileDialog
                    Dim aFilterText As String
                    Dim aFileExtension As String
                    Dim aModelType As String
                    ' Fills the four ByRef settings from defaults and the getNewDocumentSettings
                    ' XML section.
                    getNewDocumentSettings(aShowDatacard, aMaxIteration, aUseSerialNumber, aSerialNumberName)

                    If aUseSerialNumber Then
                        ' When serial numbers are on but connect fails, the method returns before
                        ' any dialog is shown.
                        If Not connect(aOutputFullFilename) Then Return

                        aOutputSerialNumber = createSerialNumber(aSerialNumberName)
                    End If

                    aModelType = inventorConnector.GetModelType2(objModelDoc)
                    MUtilities.log(10, String.Format("file type is {0}", aModelType))
                    ' The type code arrives as text. Any code other than the four handled throws
                    ' before the dialog opens.
                    Select Case aModelType
                        Case "1" 'kDocumentPartModel
                            aFileExtension = "ipt"
                        Case "2" 'kDocumentAssemblyModel
                            aFileExtension = "iam"
                        Case "3" 'kDocumentDrawingModel
                            aFileExtension = "idw"
                        Case "4" 'kPresentationModel
                            aFileExtension = "ipn"
                        Case Else
                            Throw New Exception("file typ is unknown")
                    End Select
                    ' Example: ipt gives the filter "ipt files (*.ipt)|*.ipt".
                    aFilterText = String.Format("{0} files (*.{0})|*.{0}", aFileExtension)
                    ' The dialog opens in the folder last saved to through this method, or in the
                    ' vault root the first time.
                    If String.IsNullOrEmpty(lastSaveDirectoryName) Then
                        aDirectory = VaultFullPath
                    Else
                        aDirectory = lastSaveDirectoryName
                    End If
                    aSaveFileDialog.Filter = aFilterText
                    aSaveFileDialog.Title = "Save New Document"
                    aSaveFileDialog.InitialDirectory = aDirectory
                    ' False keeps the older style of file dialog instead of upgrading it.
                    aSaveFileDialog.AutoUpgradeEnabled = False
                    If Not String.IsNullOrEmpty(aOutputSerialNumber) Then
                        aSaveFileDialog.FileName = String.Format("{0}", aOutputSerialNumber)
                    Else
                        ' Otherwise the current file name without its extension is proposed.
                        ' objModelDoc is late bound, so FullFileName is resolved at run time.
                        aSaveFileDialog.FileName = IO.Path.GetFileNameWithoutExtension(objModelDoc.FullFileName)
                    End If

                    ' Show the SaveFileDialog
                    If aSaveFileDialog.ShowDialog() = DialogResult.OK Then
                        aOutputFullFilename = aSaveFileDialog.FileName
                        MUtilities.log(10, String.Format("modelfullname is {0}", aOutputFullFilename))
                        If Not String.IsNullOrEmpty(aOutputFullFilename) Then
                            ' Paths inside the vault go through the PDM add before saving. Paths
                            ' outside are saved directly in the Else branch.
                            If isDocumentInVault2(aOutputFullFilename) Then
                                ' If the connection check fails here, the method returns and the
                                ' model is not saved.
                                If Not connect(aOutputFullFilename) Then Return

                                Dim addData As Dictionary(Of String, String) = New Dictionary(Of String, String)
                                ' prepareAddFiles receives a single entry whose key and value are
                                ' the same path.
                                addData.Add(aOutputFullFilename, aOutputFullFilename)
                                Dim oPackage As CalroTec.IXPlmDocument
                                oPackage = prepareAddFiles(addData)
                                Dim oResult As CalroTec.IXPlmDocument
                                oResult = pdmpConnector.InvokeMethod(oPackage)
                                ' The first reply child must report ResultID 0. Any other value
                                ' throws with the PDM's Result text, so the model is not saved
                                ' under the new name.
                                If oResult.Children(1).ParameterList.FieldCollection.getItemByName2("ResultID") <> "0" Then
                                    Throw New Exception(oResult.Children(1).ParameterList.FieldCollection.getItemByName2("Result"))
                                End If
                                MUtilities.log(4, String.Format("file '{0}' was added to vault", aOutputFullFilename))

                                ' Setting FullFileName and then calling Save writes the model to
                                ' the chosen path.
                                objModelDoc.FullFileName = aOutputFullFilename
                                objModelDoc.Save()
                                MUtilities.log(4, String.Format("file '{0}' was saved", aOutputFullFilename))
                                ' Remembered for the next dialog's starting folder.
                                lastSaveDirectoryName = IO.Path.GetDirectoryName(aOutputFullFilename)
                                ' File details are fetched for the new file only when showDatacard
                                ' is on.
                                If aShowDatacard = True Then
                                    Dim aDoc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocumentClass
                                    aDoc.ParameterList = New CalroTec.CParameterListClass
                                    aDoc.ParameterList.FieldCollection.AddField("ModelFullName", aOutputFullFilename)

                                    If aDocuments Is Nothing Then
                                        aDocuments = New CXPlmDocumentCollectionClass
                                    End If
                                    aDocuments.Add(aDoc)
                                    ' aDocuments holds only this file, so the first result
                                    ' returned describes it.
                                    aResultDocs = getFileDetails_Bulk(aDocuments)
                                    If Not aResultDocs Is Nothing AndAlso aResultDocs.Count > 0 Then
                                        MUtilities.log(4, "get file details", aResultDocs(1))
                                        aResultDoc = aResultDocs(1)
                                        Dim aCheckedOutByUser As Boolean
                                        Dim aModelCurrentState As String = aResultDoc.ParameterList.FieldCollection.getItemByName2("moCurrentState")
                                        isCheckedOut(aResultDoc, aCheckedOutByUser)
                                        ' The data card step is reached only for a file with an
                                        ' empty moCurrentState that the current user has checked
                                        ' out.
                                        If String.IsNullOrEmpty(aModelCurrentState) Then
                                            'update datacard
                                            If aCheckedOutByUser Then
                                                MUtilities.log(4, "show data card")
                                                Dim aRootDoc As CalroTec.CXPlmDocument = New CalroTec.CXPlmDocumentClass
                                                aRootDoc.Children = New CalroTec.CXPlmDocumentCollectionClass
                                                aRootDoc.Children.Add(aResultDoc)
                                                showProperties()
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                objModelDoc.FullFileName = aOutputFullFilename
                                objModelDoc.Save()
                                lastSaveDirectoryName = IO.Path.GetDirectoryName(aOutputFullFilename)
                            End If
                        End If
                    End If

                End If
            End If
        Catch Ex As Exception
            Throw

        Finally
            MUtilities.logEnd(4)

        End Try
    End Sub


    ''' <summary>
    ''' get parameter from selected configuration
    ''' </summary>
    ''' <param name="boolShowDatacard">flag for datacard after new document was opened</param>
    ''' <param name="intMaxIteration">flagn for counting max iteration for getting serialnumber</param>
    ''' <param name="boolUseSerialNumber">flag for usage of serialnumber functionality</param>
    ''' <param name="strSerialNumberName">flag for reading name of selected serialnumber definition</param>
    ''' <remarks></remarks>
    Private Sub getNewDocumentSettings(ByRef boolShowDatacard As Boolean, ByRef intMaxIteration As Int32, ByRef boolUseSerialNumber As Boolean, ByRef strSerialNumberName As String)
        ' Sets the defaults first: data card shown, 1000 iterations, no serial number. Each
        ' default is then overridden by a non-empty value from the getNewDocumentSettings section;
        ' a failing section lookup is swallowed and the defaults stand.
        Try
            MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 4)
            Dim aParams As CalroTec.IParameterList
            boolShowDatacard = True
            intMaxIteration = 1000
            boolUseSerialNumber = False
            strSerialNumberName = ""
            'read parameters from xml
            Try
                aParams = MUtilities.getXMLParameterList("getNewDocumentSettings", Nothing)
            Catch ex As Exception
            End Try
            If Not aParams Is Nothing Then
                Dim aParamValue As String
                aParamValue = aParams.FieldCollection.getItemByName2("showDatacard")
                If Not String.IsNullOrEmpty(aParamValue) Then
                    ' Convert.ToBoolean and Convert.ToInt32 throw on malformed text, and that
                    ' exception is rethrown to the caller.
                    boolShowDatacard = Convert.ToBoolean(aParamValue)
                End If
                aParamValue = aParams.FieldCollection.getItemByName2("maxIteration")
                If Not String.IsNullOrEmpty(aParamValue) Then
                    intMaxIteration = Convert.ToInt32(aParamValue)
                End If
                If Not aParams.getStructure("SerialNumber") Is Nothing Then
                    aParamValue = aParams.getStructure("SerialNumber").FieldCollection.getItemByName2("createSerialnumber")
                    If Not String.IsNullOrEmpty(aParamValue) Then
                        boolUseSerialNumber = Convert.ToBoolean(aParamValue)
                    End If
                    strSerialNumberName = aParams.getStructure("SerialNumber").FieldCollection.getItemByName2("usedSerialNumber")
                    ' Serial numbers stay enabled only when usedSerialNumber names a definition.
                    ' For example, createSerialnumber=true with an empty name still gives False.
                    If String.IsNullOrEmpty(strSerialNumberName) Then
                        boolUseSerialNumber = False
                    End If
                End If
            End If

        Catch ex As Exception
            Throw

        Finally
            MUtilities.logEnd(4)
        End Try

    End Sub


    Public Function RefGetAll(pInput As CalroTec.IXPlmDocument, pOutput As CalroTec.IXPlmDocument) As Boolean
        ' Traverses the model given as ModelFullName with TraverseModelLite2 and post-processes
        ' every flattened document. The traversal tree is returned as the only child of pOutput.
        ' Ignored folders and empty names return True and leave pOutput untouched.
        RefGetAll = False
        Try
            MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 4)
            Dim aModelFullname As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            If isFolderIgnored(aModelFullname) <> True Then
                If Not String.IsNullOrEmpty(aModelFullname) Then
                    ' Both shared collections are replaced with new empty ones before the
                    ' traversal.
                    m_Documents = New CalroTec.CXPlmDocumentCollectionClass
                    m_DocumentMultiMap = New CalroTec.CXPlmMultiMapDocumentCollectionClass
                    Dim aResult As CalroTec.IXPlmDocument = Nothing
                    MUtilities.log(5, "TraverseModelLite2 start")
                    Dim aOptions As CalroTec.ITraverseOptions
                    aOptions = MUtilities.createTraverseLite2Options()

                    aResult = inventorConnector.TraverseModelLite2(aModelFullname, aOptions)
                    MUtilities.log(5, "TraverseModelLite2 end")
                    If Not aResult Is Nothing Then
                        Dim aFlatDocs As CalroTec.IXPlmDocumentCollection
                        aFlatDocs = aResult.Flat
                        Dim aIsSubstitutePart As String
                        Dim aRecursionflag As String
                        Dim aDoCaching As String = "false"

                        Dim aExt As String = utilities.GetExtension(aModelFullname)
                        ' Caching is off only when the root file's extension is IPT as returned by
                        ' GetExtension, and on otherwise, for example for an assembly. The same
                        ' flag is then added to every flattened document.
                        If aExt = "IPT" Then
                            aDoCaching = "false"
                        Else
                            aDoCaching = "true"
                        End If
                        For Each aDoc As CalroTec.IXPlmDocument In aFlatDocs
                            Dim aFieldCollection As CalroTec.IFieldCollection = aDoc.ParameterList.FieldCollection
                            aModelFullname = aFieldCollection.getItemByName2("ModelFullName")

                            aIsSubstitutePart = aFieldCollection.getItemByName2("ModelIsSubstitutePart")
                            aRecursionflag = aFieldCollection.getItemByName2("ModelRecursionFlag")
                            ' For a substitute part, a set recursion flag is copied up to the
                            ' father, which must exist and already have the field. Otherwise the
                            ' substitute's own flag value, "1", is written to its first child, and
                            ' the field is created if missing.
                            If aIsSubstitutePart = "1" Then
                                If aRecursionflag = "1" Then
                                    aDoc.Father.ParameterList.FieldCollection.getItemByName("ModelRecursionFlag").Value = aRecursionflag
                                Else
                                    If Not aDoc.Children Is Nothing AndAlso aDoc.Children.Count > 0 Then
                                        Dim aChildDoc As CalroTec.IXPlmDocument = aDoc.Children.Item(1)
                                        Dim aField As CalroTec.IField = aChildDoc.ParameterList.FieldCollection.getItemByName("ModelRecursionFlag")
                                        If aField Is Nothing Then
                                            aChildDoc.ParameterList.FieldCollection.AddField("ModelRecursionFlag", aIsSubstitutePart)
                                        Else
                                            aField.Value = aIsSubstitutePart
                                        End If
                                    End If
                                End If
                            End If
                            aFieldCollection.AddField("ModelDoCaching", aDoCaching)

                            'update ModelQuantity in Inventor < 2015
                            If aFieldCollection.getItemByName("ModelQuantity") Is Nothing Then
                                ' A missing ModelQuantity defaults to 1, so every flattened
                                ' document carries a quantity.
                                aFieldCollection.AddField("ModelQuantity", "1")
                            End If

                        Next
                        ' pOutput's previous children are replaced, not extended.
                        pOutput.Children = New CalroTec.CXPlmDocumentCollectionClass
                        pOutput.Children.Add(aResult)
                    End If
                End If
            End If

            Return True

        Catch ex As Exception
            MUtilities.log(4, ex)
            Throw

        Finally
            MUtilities.logEnd(4)
        End Try

    End Function

    Public Function GetRefConfigInfo(pInput As CalroTec.IXPlmDocument, pOutput As CalroTec.IXPlmDocument) As Boolean
        ' With a ModelFullName present, this only replaces m_Documents and m_DocumentMultiMap with
        ' new empty collections. pOutput is left unchanged and True is returned.
        Try
            MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 4)
            Dim aModelFullname As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            If Not String.IsNullOrEmpty(aModelFullname) Then
                m_Documents = New CalroTec.CXPlmDocumentCollectionClass
                m_DocumentMultiMap = New CalroTec.CXPlmMultiMapDocumentCollectionClass
            End If

            Return True

        Catch ex As Exception
            MUtilities.log(4, ex)
            Throw

        Finally
            MUtilities.logEnd(4)
        End Try
    End Function

    Public Function RefSetPath(pInput As CalroTec.IXPlmDocument, pOutput As CalroTec.IXPlmDocument) As Boolean
        ' Replaces references inside the model ModelFullName. Each child of pInput supplies an old
        ' reference in mpbRefId and a new path in mbsPath. Pairs that differ are collected into
        ' one field collection keyed by the old name and applied in a single
        ' ReplaceReferencedDocument call.
        Try
            MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 4)
            If ApprenticeConnector Is Nothing Then
                ' The connector is created on first use and kept in ApprenticeConnector for later
                ' calls.
                ApprenticeConnector = New XPlmInventorApprenticeConnector.CInventorClass
            End If
            Dim aModelFullname As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            If Not String.IsNullOrEmpty(aModelFullname) Then
                MUtilities.log(5, "replace references start")

                Dim aDocs As CalroTec.IXPlmDocumentCollection
                aDocs = pInput.Children
                If Not aDocs Is Nothing AndAlso aDocs.Count > 0 Then
                    Dim aFieldCollection As CalroTec.IFieldCollection = New CalroTec.CFieldCollectionClass
                    For Each aDoc As CalroTec.IXPlmDocument In aDocs

                        Dim aOldFilename As String = aDoc.ParameterList.FieldCollection.getItemByName2("mpbRefId")
                        Dim aNewFilename As String = aDoc.ParameterList.FieldCollection.getItemByName2("mbsPath")
                        MUtilities.log(4, "data from fileformatplugin", aDoc.ParameterList)
                        MUtilities.log(4, String.Format("OldName = {0}, NewName = {1}", aOldFilename, aNewFilename))
                        ' The comparison is exact, so names that differ only in case count as a
                        ' change.
                        If aOldFilename <> aNewFilename Then
                            ' The check is made on the parent model, not on the referenced file.
                            ' When the parent is outside the vault, the old referenced file is
                            ' made writable by resetting its attributes and then deleted. For a
                            ' vault model, the old file stays on disk.
                            If Not isDocumentInVault2(aModelFullname) Then
                                If IO.File.Exists(aOldFilename) Then
                                    Dim oldFileInfo As New IO.FileInfo(aOldFilename)
                                    oldFileInfo.Attributes = IO.FileAttributes.Normal
                                    IO.File.Delete(aOldFilename)
                                    MUtilities.log(4, String.Format("File '{0}' was deleted", aOldFilename))
                                End If
                            End If

                            aFieldCollection.AddField(aOldFilename, aNewFilename)
                        End If

                    Next

                    ' When every pair was unchanged, the collection is empty and no replacement
                    ' call is made.
                    If aFieldCollection.Count > 0 Then
                        ApprenticeConnector.ReplaceReferencedDocument(aModelFullname, aFieldCollection)
                    End If
                End If
                MUtilities.log(5, "replace references end")
            End If


            Return True

        Catch ex As Exception
            MUtilities.log(4, ex)
            Throw

        Finally
            MUtilities.logEnd(4)
        End Try
    End Function


End Module
