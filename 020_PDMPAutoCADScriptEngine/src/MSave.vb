' Saves the active AutoCAD model through the AutoCAD connector and walks its reference tree into a
' flat list of unique documents. It then sends reference, add-file and collaboration requests to
' the PDM connector, and separately offers a dialog-driven save of brand-new drawings. Public save
' and traverse replace two module-level collections, m_Documents (one entry per lower-cased
' ModelFullName, in first-visit order with the root first) and m_DocumentMultiMap (every
' occurrence grouped under that lower-cased path), and fill them through the recursive private
' traverse. The private helpers read those collections afterwards, so they rely on one of the
' entry points having run first, and each later entry call overwrites them. PDM requests are
' parameter-list documents built from named transactions in transactionFile and sent with
' pdmpConnector.InvokeMethod, while saveNewAutoCADDocument works on its own from optional settings
' and a save dialog.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports CalroTec
Imports SolmeTro
Imports XPlmAutoCADConnector

Module MSave
#Region "Public Interface"
    Public Function save(ByRef iDispatch As Object, ByRef pResultDoc As IXPlmDocument, ByRef pResultDocsFlat As IXPlmDocumentCollection) As Boolean
        ' Returns False when the connection fails, iDispatch is Nothing, traversal yields no root,
        ' any unique document lies outside the vault, or the reference update fails; in those
        ' cases pResultDocsFlat is left unassigned. pResultDoc is assigned the traversal root
        ' before the vault check, so the caller sees it even on a False result. Exceptions are
        ' logged at level 2 and rethrown.
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, minLogLevel:=2)

            Dim traverseOptions As IAutoCADTraverseOptions
            traverseOptions = New CAutoCADTraverseOptions()

            If Not connect("") Then Return False
            If iDispatch Is Nothing Then Return False
            ' The model is written first and only then traversed, so the save takes effect even
            ' when a later check returns False.
            autoCADConnector.Save(iDispatch)
            log(3, "save was executed")

            ' Same options as the public traverse; the private walk below descends through
            ' whatever Children the connector returns under the root.
            traverseOptions.Level = 0
            traverseOptions.Components = True

            pResultDoc = autoCADConnector.TraverseModel(iDispatch, traverseOptions)
            ' A Nothing root stops the method here, but the save above has already happened.
            If pResultDoc Is Nothing Then Return False
            log(3, "traverse was executed")

            log(3, "ROOT", pResultDoc)

            ' Both collections are replaced, not cleared, discarding the results of any earlier
            ' save or traverse call.
            m_Documents = New CXPlmDocumentCollection

            m_DocumentMultiMap = New CXPlmMultiMapDocumentCollection

            If Not traverse(pResultDoc) Then Return False

            ' The first unique document that fails the vault check shows a message box and aborts,
            ' before pResultDocsFlat is set and before any reference update is sent.
            For Each aDoc As IXPlmDocument In m_Documents
                If (Not isVaultDocument(aDoc)) Then
                    MsgBox("Can't process over file " + aDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName") + " because it's not saved in a vault directory.", , utilities.GetMessage("PDMP0023"))
                    Return False
                End If
            Next
            pResultDocsFlat = m_Documents
            log(3, "document collection was created")

            'Replace references
            If Not updateReferences() Then Return False
            log(3, "updating of references was executed")

            Return True

        Catch ex As Exception
            log(2, ex)
            Throw
        Finally
            logEnd(2)
        End Try
    End Function

    ''' <summary>
    ''' builds a parameter list with the information about the document collections
    ''' </summary>
    ''' <param name="iDispatch"></param>
    ''' <param name="DocCollection"></param>
    ''' <returns>Boolean</returns>
    Public Function traverse(ByRef iDispatch As Object, ByRef DocCollection As IXPlmDocumentCollection) As Boolean
        ' Same pipeline as save but without writing the model or checking vault membership. The
        ' collections are reset before connecting, so a False return leaves them empty. Unlike
        ' save, exceptions are rethrown without being logged.
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, minLogLevel:=2)

            Dim resultDoc As CXPlmDocument
            Dim traverseOptions As IAutoCADTraverseOptions
            traverseOptions = New CAutoCADTraverseOptions()

            m_Documents = New CXPlmDocumentCollection
            m_DocumentMultiMap = New CXPlmMultiMapDocumentCollection

            If Not connect("") Then Return False
            If iDispatch Is Nothing Then Return False

            traverseOptions.Level = 0
            traverseOptions.Components = True

            resultDoc = autoCADConnector.TraverseModel(iDispatch, traverseOptions)
            log(3, "traverse was executed")

            log(3, "ROOT", resultDoc)

            ' using shallow collection traverse to get collection
            If resultDoc Is Nothing Then Return False

            ' The one-argument call resolves to the private recursive traverse, which fills both
            ' module collections from the root down.
            If Not traverse(resultDoc) Then Return False
            log(3, "document collection was created")

            'assign RESULT value
            DocCollection = m_Documents

            Return True

        Catch ex As Exception
            Throw
        Finally
            logEnd(2)
        End Try
    End Function

#End Region

#Region "Private Member"
    ' hash table with document elements to provide document search by model path
    Private m_DocumentMultiMap As CXPlmMultiMapDocumentCollection
    ' collection assigned to the result value which includes all documents (used for the update reference operation)
    Private m_Documents As CXPlmDocumentCollection


    ''' <summary>
    ''' traverses recursive the document collection and add document elements to the parameter list
    ''' </summary>
    ''' <param name="aDoc"></param>
    ''' <returns>Boolean</returns>
    Private Function traverse(aDoc As IXPlmDocument) As Boolean
        ' Depth-first, pre-order walk: a document enters m_Documents only on the first visit of
        ' its lower-cased ModelFullName, but every visit enters m_DocumentMultiMap, and children
        ' are walked on every visit. A node with an empty path is skipped together with its whole
        ' subtree. Example: root A with children B and b (same path, different case) plus C gives
        ' m_Documents = A, B, C, while the key of B holds two entries in the multimap.
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, minLogLevel:=4)

            If Not aDoc Is Nothing Then
                Dim aModelPath As String
                ' Lower-casing makes the map keys ignore case; replaceAutoCADReferences and
                ' setCollaboration lower-case their lookup paths to match.
                aModelPath = aDoc.ParameterList.getFieldFromFieldCollection("ModelFullName").StringValue.ToLower()
                log(5, "aModelPath = " & aModelPath)

                If Not String.IsNullOrEmpty(aModelPath) Then
                    'multivalued MultiMap with modelPath
                    If m_DocumentMultiMap.Find(aModelPath) Is Nothing Then
                        m_Documents.Add(aDoc)
                        log(5, "document was added in document collection")
                    End If

                    m_DocumentMultiMap.Add(aModelPath, aDoc)

                    If Not aDoc.Children Is Nothing Then
                        log(5, "traverse to next level, " & Convert.ToString(aDoc.Children.Count) & " children")

                        For Each aChild As IXPlmDocument In aDoc.Children
                            ' The private traverse only ever returns True or the result of its
                            ' children, so in practice an exception is the only early exit.
                            If Not traverse(aChild) Then Return False
                        Next
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            Throw
        Finally
            logEnd(4)
        End Try
    End Function

#Region "Add new Files"

    ''' <summary>
    ''' adds new files to pdm
    ''' </summary>
    ''' <param name="pResult"></param>
    ''' <returns>Boolean</returns>
    Private Function addFiles(ByRef pResult As IXPlmDocument) As Boolean
        ' Splits the unique documents into new files, whose ModelFullName does not start with
        ' VaultFullPath, and files already in the vault, which get their collaboration structure
        ' refreshed at once. All new files go out in one addFiles request. Each result row is
        ' matched back to its source by SourceFullName, merged into it and given its
        ' collaboration, and then the AutoCAD references are repointed. pResult ends as the
        ' element at index 1 of m_Documents, whichever branch ran.
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, minLogLevel:=4)
            Dim pAddFileDoc As IXPlmDocument
            Dim pHeadDoc As IXPlmDocument

            ' Both stay Nothing when every document is already in the vault, which skips the whole
            ' add branch.
            Dim pAddDocs As IXPlmDocumentCollection = Nothing
            Dim pNewDocsByPath As Dictionary(Of String, IXPlmDocument) = Nothing

            For Each aDoc As IXPlmDocument In m_Documents
                Dim aModelPath As String
                aModelPath = aDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                log(5, "aModelPath = " & aModelPath)

                ' The prefix test against VaultFullPath decides between a new and an existing
                ' file. It ignores case, like the lower-cased multimap keys.
                If Not aModelPath.StartsWith(VaultFullPath, StringComparison.OrdinalIgnoreCase) Then

                    log(5, "file does not exist in vault")
                    log(5, "CHILDDOCUMENT", aDoc)

                    If pNewDocsByPath Is Nothing Then
                        pNewDocsByPath = New Dictionary(Of String, IXPlmDocument)
                    End If

                    ' Keyed by the original-case path. m_Documents holds one document per
                    ' lower-cased path, so this Add never meets a duplicate key. The
                    ' SourceFullName returned by the add request must match this key exactly.
                    pNewDocsByPath.Add(aDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName"), aDoc)

                    pAddFileDoc = New CXPlmDocument()
                    ' The addFile transaction maps aDoc's fields into a new request document; that
                    ' request, not aDoc, is what goes into pAddDocs.
                    pAddFileDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "addFile", aDoc)

                    If pAddDocs Is Nothing Then
                        pAddDocs = New CXPlmDocumentCollection()
                    End If

                    pAddDocs.Add(pAddFileDoc)
                Else
                    log(5, "file exists in vault")
                    ' Existing files get their collaboration immediately; new files get it only
                    ' after their add result has been merged in.
                    setCollaboration(aDoc)
                End If
            Next

            If Not pAddDocs Is Nothing Then

                ' setTargetPath returns True only when it assigned a folder to at least one
                ' request. If every request already carries a TargetPath, or the browsed folder
                ' does not exist, nothing is sent and False is returned.
                If Not setTargetPath(pAddDocs) Then Return False

                pHeadDoc = New CXPlmDocument()
                pHeadDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "addFiles", Nothing)

                If pHeadDoc.ParameterList Is Nothing Then Return False

                log(5, "HEADDOCUMENT", pHeadDoc)
                ' The empty collection created here is replaced on the next line, so the request
                ' children are exactly the addFile documents.
                If pHeadDoc.Children Is Nothing Then
                    pHeadDoc.Children = New CXPlmDocumentCollection
                End If

                pHeadDoc.Children = pAddDocs

                pResult = pdmpConnector.InvokeMethod(pHeadDoc)
                log(5, "OUTPUT", pResult)

                ' Each result child must carry a SourceFullName equal to a key recorded above; a
                ' missing key makes the dictionary indexer throw KeyNotFoundException, which
                ' propagates.
                For Each aDoc As IXPlmDocument In pResult.Children
                    Dim sourceFullPath As String = aDoc.ParameterList.FieldCollection.getItemByName2("SourceFullName")

                    Dim pSourceDoc As IXPlmDocument

                    pSourceDoc = pNewDocsByPath(sourceFullPath)

                    ' After this merge the source may carry a SourceFullName, which
                    ' setCollaboration prefers over ModelFullName as its lookup key.
                    pSourceDoc.ParameterList.FieldCollection.Update(aDoc.ParameterList.FieldCollection)

                    setCollaboration(pSourceDoc)
                    log(5, "SOURCEDOC after setCollaboration(...)", pSourceDoc)
                Next

                ' Runs after every setCollaboration call, because replaceAutoCADReferences reads
                ' each new path from the XPlmCollaboration structures those calls write.
                replaceAutoCADReferences(pAddDocs)
                log(5, "replacing of AutoCAD references was executed")
            End If

            pResult = m_Documents(1)
            Return True


        Catch ex As Exception
            Throw
        Finally
            logEnd(4)
        End Try
    End Function

    ''' <summary>
    ''' replaces the autocad references by the corresponding inventor filename
    ''' </summary>
    ''' <param name="aDocs"></param>
    ''' <returns>Boolean</returns>
    Private Function replaceAutoCADReferences(aDocs As IXPlmDocumentCollection) As Boolean
        ' For each added document, finds every occurrence of its lower-cased SourceFullName in
        ' m_DocumentMultiMap. Occurrences with both an XPlmCollaboration structure and a
        ' ModelOccurrenceDispatch field get their AutoCAD reference replaced by the structure's
        ' ModelFullName, followed by a reload from disk; others are passed over silently. The root
        ' model is saved once after the loop, and with Nothing input neither the replacements nor
        ' the save happen.
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, minLogLevel:=4)
            Dim newModelFullName As String = Nothing
            Dim oldModelFullName As String = Nothing

            If Not aDocs Is Nothing Then
                For Each aDoc As IXPlmDocument In aDocs
                    log(5, "ADOC", aDoc)
                    ' Lower-cased to match the keys written by the private traverse; because the
                    ' map holds every occurrence, a file inserted twice is replaced twice.
                    oldModelFullName = aDoc.ParameterList.FieldCollection.getItemByName2("SourceFullName").ToLower()

                    Dim pContainer As CXPlmMultiMapDocumentCollection = m_DocumentMultiMap.Find(oldModelFullName)
                    If Not pContainer Is Nothing Then
                        Dim pDoc As CXPlmDocument = pContainer.GetHeadElement()

                        ' The container is walked from GetHeadElement through GetNextElement until
                        ' it yields Nothing.
                        While Not pDoc Is Nothing
                            If Not pDoc.ParameterList.getStructure("XPlmCollaboration") Is Nothing Then
                                newModelFullName = pDoc.ParameterList.getStructure("XPlmCollaboration").FieldCollection.getItemByName2("ModelFullName")
                                log(5, "replace inventor reference of '" & oldModelFullName & "' to '" & newModelFullName & "'")

                                If Not pDoc.ParameterList.FieldCollection.getItemByName("ModelOccurrenceDispatch") Is Nothing Then
                                    Dim iDispatch As Object = pDoc.ParameterList.FieldCollection.getItemByName("ModelOccurrenceDispatch").Value

                                    ' Each replaced occurrence triggers its own parameterless
                                    ' Replace and reload, so the work grows with the number of
                                    ' occurrences rather than the number of unique files.
                                    autoCADConnector.Replace(iDispatch, newModelFullName, False)
                                    autoCADConnector.Replace()
                                    autoCADConnector.ReloadDocumentsFromDisk()
                                    log(5, "replace inventor reference was executed")
                                End If

                            End If

                            pDoc = pContainer.GetNextElement()
                        End While
                    End If
                Next

                ' model must be saved otherwise changes get lost (in case of assembly file)
                Dim rootDispatch As Object = getModelDispatch(m_Documents(1))
                autoCADConnector.Save(rootDispatch)
                log(5, "model was saved after replacing")
            End If
            Return True


        Catch ex As Exception
            Throw
        Finally
            logEnd(4)
        End Try
    End Function

    ''' <summary>
    ''' Returns the COM dispatch of aDoc's model. When aDoc's SourceFullName (or its ModelFullName
    ''' if SourceFullName is empty) equals the active AutoCAD document's ModelFullName, the dispatch
    ''' is taken from the active document's ModelDispatch field; otherwise it comes from aDoc's own
    ''' field. Throws when the chosen ModelDispatch field is missing, and returns Nothing when aDoc
    ''' is Nothing.
    ''' </summary>
    Private Function getModelDispatch(aDoc As IXPlmDocument) As Object
        Dim iDispatch As Object = Nothing
        Try
            If Not aDoc Is Nothing Then
                Dim activeModelFullPath As String = autoCADConnector.GetActiveDocument2().ParameterList.FieldCollection.getItemByName2("ModelFullName")
                Dim aSourcePath As String = aDoc.ParameterList.FieldCollection.getItemByName2("SourceFullName")
                Dim aModelPath As String = aDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                If String.IsNullOrEmpty(aSourcePath) Then
                    aSourcePath = aModelPath
                End If

                If activeModelFullPath = aSourcePath Then
                    ' get rootnode dispatch from active document
                    Dim aActiveDoc As IXPlmDocument = autoCADConnector.GetActiveDocument2()
                    If aActiveDoc.ParameterList.FieldCollection.getItemByName("ModelDispatch") Is Nothing Then
                        Throw New Exception("field 'ModelDispatch' does not exist in root doc")
                    End If

                    iDispatch = aActiveDoc.ParameterList.FieldCollection.getItemByName("ModelDispatch").Value
                Else
                    ' get dispatch from parameterlist
                    If aDoc.ParameterList.FieldCollection.getItemByName("ModelDispatch") Is Nothing Then
                        Throw New Exception("field 'ModelDispatch' does not exist")
                    End If

                    iDispatch = aDoc.ParameterList.FieldCollection.getItemByName("ModelDispatch").Value
                End If

            End If
            Return iDispatch
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "mapping and Collaboration"

    ''' <summary>
    ''' updates existing autocad structures with the current paths
    ''' </summary>
    ''' <param name="pDoc"></param>
    ''' <returns>Boolean</returns>
    Private Function setCollaboration(pDoc As IXPlmDocument) As Boolean
        ' Builds a mapped field list from the setCollaboration transaction for pDoc and merges it
        ' into the XPlmCollaboration structure of pDoc and of every occurrence sharing its key
        ' path, creating the structure where it is absent. pDoc may itself be one of those
        ' occurrences, in which case it receives the same merge twice. Always returns True; errors
        ' propagate.
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, minLogLevel:=4)
            Dim pStructure As CStructure
            Dim pMappedParamList As CParameterList = New CParameterList
            Dim pDocuments As CXPlmMultiMapDocumentCollection
            Dim pCurrentDoc As CXPlmDocument
            Dim aModelPath As String = Nothing

            log(5, "PDOC", pDoc)

            ' Preferring SourceFullName keeps the key equal to the path the document was traversed
            ' under, the same path addFiles uses to match results to their sources.
            If String.IsNullOrEmpty(pDoc.ParameterList.FieldCollection.getItemByName2("SourceFullName")) Then

                aModelPath = pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName").ToLower

                log(5, "modelFullName = " & aModelPath & "(from ModelFullName)")
            Else
                aModelPath = pDoc.ParameterList.FieldCollection.getItemByName2("SourceFullName").ToLower

                log(5, "modelFullName = " & aModelPath & "(from SourceFullName)")
            End If

            pMappedParamList = utilities.GetXmlParameterList(transactionFile, "setCollaboration", pDoc)

            log(5, "MAPPED PARAMETERLIST", pMappedParamList)

            pStructure = pDoc.ParameterList.getStructure("XPlmCollaboration")
            If pStructure Is Nothing Then
                pStructure = New CStructure
                pStructure.Name = "XPlmCollaboration"
                pDoc.ParameterList.StructureCollection.Add(pStructure)
            End If

            ' Update merges the mapped fields into the structure; the same mapped list is then
            ' merged into each occurrence below.
            pStructure.FieldCollection.Update(pMappedParamList.FieldCollection)

            'update also other reused docs
            pDocuments = m_DocumentMultiMap.Find(aModelPath)
            If Not pDocuments Is Nothing Then
                pCurrentDoc = pDocuments.GetHeadElement()
                While Not pCurrentDoc Is Nothing
                    pStructure = pCurrentDoc.ParameterList.StructureCollection.getItemByName("XPlmCollaboration")
                    If pStructure Is Nothing Then
                        pStructure = New CStructure
                        pStructure.Name = "XPlmCollaboration"
                        pCurrentDoc.ParameterList.StructureCollection.Add(pStructure)
                    End If

                    pStructure.FieldCollection.Update(pMappedParamList.FieldCollection)

                    pCurrentDoc = pDocuments.GetNextElement()
                End While
            End If

            log(5, "reused docs was updated")

            Return True

        Catch ex As Exception
            Throw
        Finally
            logEnd(4)
        End Try
    End Function

    ''' <summary>
    ''' set or determines the targetpath
    ''' </summary>
    ''' <param name="aAddDocs"></param>
    ''' <returns>Boolean</returns>
    Private Function setTargetPath(aAddDocs As IXPlmDocumentCollection) As Boolean
        ' Gives every request lacking a TargetPath one folder, chosen once through the
        ' browseFolder transaction and reused for the rest; requests that already have a
        ' TargetPath are left untouched. Returns False for Nothing or empty input, a missing
        ' browseFolder mapping, a returned folder that does not exist, or when no request needed a
        ' folder. Throws when a file of the same name already sits in the chosen folder.
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, minLogLevel:=4)
            Dim resultBoolean As Boolean = False
            Dim strTargetPath As String = Nothing

            If Not aAddDocs Is Nothing Then
                If aAddDocs.Count > 0 Then

                    For Each aDoc As IXPlmDocument In aAddDocs
                        log(5, "ADOC", aDoc)

                        'determine targetPath
                        If String.IsNullOrEmpty(aDoc.ParameterList.FieldCollection.getItemByName2("TargetPath")) Then
                            log(5, "TargetPath does not exist in document")
                            'get target path from browsefolder
                            If String.IsNullOrEmpty(strTargetPath) Then
                                Dim pBrowseFolderDoc As IXPlmDocument = New CXPlmDocument()
                                pBrowseFolderDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "browseFolder", Nothing)
                                If pBrowseFolderDoc.ParameterList Is Nothing Then Return False

                                ' Asked only once: strTargetPath stays set for all later documents
                                ' in the loop.
                                strTargetPath = pdmpConnector.InvokeMethod(pBrowseFolderDoc).ParameterList.FieldCollection.getItemByName2("TargetPath")
                                log(5, "TargetPath was determined")

                                ' Exit For returns False with nothing assigned, because the
                                ' document that triggered the browse is the first one needing a
                                ' folder.
                                If Not IO.Directory.Exists(strTargetPath) Then
                                    resultBoolean = False
                                    Exit For
                                End If
                            End If

                            'set targetpath
                            Dim fileName As String
                            fileName = System.IO.Path.GetFileName(aDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName"))

                            ' The add is refused by throwing, before any request is sent, when the
                            ' chosen folder already holds a file with this name.
                            If IO.File.Exists(System.IO.Path.Combine(strTargetPath, fileName)) Then
                                Throw New Exception("file '" & fileName & "' exists in '" & strTargetPath & "'")
                            End If

                            Dim pField As IField = New CField()
                            pField.Name = "TargetPath"
                            pField.Value = strTargetPath

                            aDoc.ParameterList.FieldCollection.Update2(pField)

                            resultBoolean = True
                        End If
                    Next

                End If
            End If

            Return resultBoolean


        Catch ex As Exception
            Throw
        Finally
            logEnd(4)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' update the references in vault
    ''' </summary>
    ''' <returns>boolean</returns>
    Private Function updateReferences() As Boolean
        ' Sends one updateReferences request that lists, for each unique document having children
        ' and a ModelFullName field, its distinct child paths with their occurrence counts.
        ' Example: parent A with children B, B and C yields one parent row with ModelFullName A
        ' and an empty Quantity, and child rows B with Quantity 2 and C with Quantity 1. Counts
        ' use the exact path string, so case variants count separately. The request is sent even
        ' when no parent qualified, and the connector result is only logged.
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, minLogLevel:=4)

            Dim pHeadDoc As IXPlmDocument
            Dim pResult As IXPlmDocument

            pHeadDoc = New CXPlmDocument
            pHeadDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "updateReferences", Nothing)

            log(5, "HEADDOCUMENT", pHeadDoc)

            ' Only unique documents are walked, so a file reached through several parents
            ' contributes its children once, from the occurrence the traversal kept.
            For Each aParentDoc As IXPlmDocument In m_Documents
                If aParentDoc.Children Is Nothing Then Continue For
                If aParentDoc.Children.Count <= 0 Then Continue For
                If aParentDoc.ParameterList.FieldCollection.getItemByName("ModelFullName") Is Nothing Then Continue For

                Dim parentModelFullName As String = aParentDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")

                Dim referenceDictionary As Dictionary(Of String, Integer) = Nothing
                Dim updateReferenceDictionary As Dictionary(Of String, IXPlmDocument) = Nothing

                For Each aChildDoc As IXPlmDocument In aParentDoc.Children
                    Dim refModelFullName As String = aChildDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")

                    ' Children without a path are left out of both the counts and the rows.
                    If String.IsNullOrEmpty(refModelFullName) Then Continue For

                    If referenceDictionary Is Nothing Then
                        referenceDictionary = New Dictionary(Of String, Integer)
                    End If

                    If updateReferenceDictionary Is Nothing Then
                        updateReferenceDictionary = New Dictionary(Of String, IXPlmDocument)
                    End If

                    If Not updateReferenceDictionary.ContainsKey(refModelFullName) Then
                        updateReferenceDictionary.Add(refModelFullName, aChildDoc)
                    End If

                    If Not referenceDictionary.ContainsKey(refModelFullName) Then
                        referenceDictionary.Add(refModelFullName, 1)
                    Else
                        referenceDictionary(refModelFullName) += 1
                    End If
                Next

                ' Both dictionaries are created together on the first child that has a path, so a
                ' parent whose children all lack one adds nothing.
                If updateReferenceDictionary IsNot Nothing And referenceDictionary IsNot Nothing Then

                    Dim pParentParamList As IParameterList = New CParameterList()
                    pParentParamList.FieldCollection.AddField("ModelFullName", parentModelFullName)
                    pParentParamList.FieldCollection.AddField("Quantity", "")

                    Dim aParentReferenceDoc As IXPlmDocument = New CXPlmDocument()
                    aParentReferenceDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "updateReference", pParentParamList)
                    ' A missing updateReference mapping aborts the whole update with False before
                    ' anything is sent.
                    If aParentReferenceDoc.ParameterList Is Nothing Then Return False

                    aParentReferenceDoc.Children = New CXPlmDocumentCollection()
                    For Each item In updateReferenceDictionary
                        Dim pChildParamList As IParameterList = New CParameterList
                        pChildParamList.FieldCollection.AddField("ModelFullName", item.Key)
                        pChildParamList.FieldCollection.AddField("Quantity", referenceDictionary.Item(item.Key))

                        Dim aChildReferenceDoc As IXPlmDocument = New CXPlmDocument()
                        aChildReferenceDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "updateReference", pChildParamList)
                        log(5, "CHILDDOC", aChildReferenceDoc)

                        aParentReferenceDoc.Children.Add(aChildReferenceDoc)
                    Next

                    If pHeadDoc.Children Is Nothing Then
                        pHeadDoc.Children = New CXPlmDocumentCollection()
                    End If

                    pHeadDoc.Children.Add(aParentReferenceDoc)
                    log(5, "PARENTDOC", aParentReferenceDoc)
                End If
            Next

            pResult = pdmpConnector.InvokeMethod(pHeadDoc)
            log(5, "OUTPUT", pResult)

            Return True
        Catch ex As Exception
            Throw
        Finally
            logEnd(4)
        End Try
    End Function
#End Region
#Region "newAutoCADDocument"
    ''' <summary>
    ''' saves a new AutoCAD document into PDM
    ''' </summary>
    ''' <param name="pInput"></param>
    Public Sub saveNewAutoCADDocument(pInput As IParameterList)
        ' Saves a drawing that has not been saved yet, taken from the ModelDoc field. It proposes
        ' a name (a created serial number when enabled, else the drawing's current name) in a .dwg
        ' save dialog opened at the last save folder or VaultFullPath, and returns on cancel. For
        ' a vault path whose file is not yet on disk, the file is first registered through an
        ' addFiles request built on an empty temporary placeholder, and only then is the drawing
        ' saved there; outside the vault it is simply saved.
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, minLogLevel:=4)

            Dim modelDoc As Object
            Dim aModelPath As String = Nothing
            modelDoc = pInput.FieldCollection.getItemByName("ModelDoc").Value

            If modelDoc Is Nothing Then Return

            log(10, "objModelDoc was found")

            Dim strSerialNumberName As String = Nothing

            Dim saveFileDialog As New SaveFileDialog
            Dim strFilter As String
            Dim strDirectory As String = ""
            Dim strSerialNumber As String = Nothing
            Dim intMaxIteration As Integer
            Dim boolShowProp As Boolean
            Dim boolUseSerialNumber As Boolean

            getNewDocumentSettings(boolShowProp, intMaxIteration, boolUseSerialNumber, strSerialNumberName)

            If boolUseSerialNumber Then
                ' connect receives aModelPath while it is still Nothing, because the path is only
                ' known after the dialog.
                If Not connect(aModelPath) Then
                    Return
                End If

                strSerialNumber = createSerialNumber(strSerialNumberName)
            End If

            strFilter = String.Format("{0} files (*.{0})|*.{0}", "dwg")

            ' LastSaveDirectoryName is written after each SaveAs2, so the dialog reopens where the
            ' previous new drawing went.
            If String.IsNullOrEmpty(LastSaveDirectoryName) Then
                strDirectory = VaultFullPath
            Else
                strDirectory = LastSaveDirectoryName
            End If

            saveFileDialog.Filter = strFilter
            saveFileDialog.Title = "Save New Document"
            saveFileDialog.InitialDirectory = strDirectory
            saveFileDialog.AutoUpgradeEnabled = False

            If Not String.IsNullOrEmpty(strSerialNumber) Then
                saveFileDialog.FileName = String.Format("{0}", strSerialNumber)
            Else
                saveFileDialog.FileName = System.IO.Path.GetFileNameWithoutExtension(modelDoc.Name)
            End If

            If saveFileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                aModelPath = saveFileDialog.FileName
                log(10, String.Format("modelfullname is {0}", aModelPath))
            Else
                'Cancel
                Return
            End If

            If Not String.IsNullOrEmpty(aModelPath) Then
                If isDocumentInVault2(aModelPath) Then
                    If String.IsNullOrEmpty(VaultName) Then
                        If Not connect(aModelPath) Then
                            Return
                        End If
                    End If

                    ' add file to PDM
                    If Not IO.File.Exists(aModelPath) Then

                        ' A fresh GUID-named subfolder of the temp path keeps the placeholder
                        ' apart from other files while keeping the chosen file name, e.g.
                        ' <temp>\pdm_<guid>\Part1.dwg.
                        Dim randomFolder As String = String.Format("pdm_{0}", System.Guid.NewGuid.ToString)
                        Dim tmpFilePath As String = String.Format("{0}{1}\{2}", System.IO.Path.GetTempPath, randomFolder, System.IO.Path.GetFileName(aModelPath))

                        IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(tmpFilePath))

                        ' File.Create with no writes leaves a zero-length file; only its name and
                        ' existence feed the add request.
                        Using oFileStream As System.IO.FileStream = System.IO.File.Create(tmpFilePath, 1024, System.IO.FileOptions.WriteThrough)
                            oFileStream.Close()
                            oFileStream.Dispose()
                        End Using

                        log(4, String.Format("tmp file '{0}' was created", tmpFilePath))

                        ' add file to vault
                        Dim pHeadDoc As IXPlmDocument
                        Dim pPlaceholderDoc As IXPlmDocument
                        Dim pAddFileDoc As IXPlmDocument
                        pHeadDoc = New CXPlmDocument()
                        pHeadDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "addFiles", Nothing)

                        pPlaceholderDoc = New CXPlmDocument()
                        pPlaceholderDoc.ParameterList = New CParameterList
                        ' ModelFullName points at the placeholder, TargetPath at the folder chosen
                        ' in the dialog, and NewName is empty; the addFile transaction maps these
                        ' into the request.
                        pPlaceholderDoc.ParameterList.FieldCollection.AddField("ModelFullName", tmpFilePath)
                        pPlaceholderDoc.ParameterList.FieldCollection.AddField("TargetPath", System.IO.Path.GetDirectoryName(aModelPath))
                        pPlaceholderDoc.ParameterList.FieldCollection.AddField("NewName", "")

                        pAddFileDoc = New CXPlmDocument()
                        pAddFileDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "addFile", pPlaceholderDoc)

                        pHeadDoc.Children = New CXPlmDocumentCollection()
                        pHeadDoc.Children.Add(pAddFileDoc)

                        Dim pResult As IXPlmDocument
                        Try
                            pResult = pdmpConnector.InvokeMethod(pHeadDoc)
                        Finally
                            ' The temp folder and its placeholder are deleted whether or not the
                            ' request throws.
                            IO.Directory.Delete(System.IO.Path.GetDirectoryName(tmpFilePath), True)
                        End Try
                        ' Children(1) is the result for the single addFile request; any ResultID
                        ' other than "0" throws with the returned Result text, before the drawing
                        ' is saved.
                        If Not pResult.Children(1).ParameterList.FieldCollection.getItemByName2("ResultID") = "0" Then
                            Throw New Exception(pResult.Children(1).ParameterList.FieldCollection.getItemByName2("Result"))
                        End If

                        log(4, String.Format("file '{0}' was added to vault", aModelPath))
                    End If

                    ' save as document at modelfullname
                    autoCADConnector.SaveAs2(modelDoc, aModelPath, "Current")

                    ' Only reached after SaveAs2 returns, so a failed save does not move the next
                    ' dialog's starting folder.
                    LastSaveDirectoryName = System.IO.Path.GetDirectoryName(aModelPath)

                    ' checkout file an shows properties
                    If boolShowProp Then
                        Dim newDoc As IXPlmDocument
                        Dim newDocDetails As IXPlmDocumentCollection
                        Dim newDocs As IXPlmDocumentCollection = Nothing

                        newDoc = New CXPlmDocument()
                        newDoc.ParameterList = New CParameterList
                        newDoc.ParameterList.FieldCollection.AddField("ModelFullName", aModelPath)

                        If newDocs Is Nothing Then newDocs = New CXPlmDocumentCollection
                        newDocs.Add(newDoc)
                        newDocDetails = getFileDetails_Bulk(newDocs)

                        If Not newDocDetails Is Nothing AndAlso newDocDetails.Count > 0 Then
                            log(4, "get file details", newDocDetails(1))

                            ' The properties dialog opens only for a checked-out file whose
                            ' moCurrentState is empty; in every other case the method simply ends.
                            Dim checkoutDoc As IXPlmDocument = newDocDetails(1)
                            Dim currentState As String = checkoutDoc.ParameterList.FieldCollection.getItemByName2("moCurrentState")

                            Dim boolCheckedOut As Boolean
                            isCheckedOut(checkoutDoc, boolCheckedOut)

                            If String.IsNullOrEmpty(currentState) Then
                                If boolCheckedOut Then
                                    log(4, "show data card")

                                    Dim dataCardDoc As New CXPlmDocument()
                                    dataCardDoc.Children = New CXPlmDocumentCollection
                                    dataCardDoc.Children.Add(checkoutDoc)
                                    showProperties(Nothing)
                                    Return
                                End If
                            End If

                        End If
                    End If
                Else
                    ' Outside the vault the drawing is saved without any PDM request or properties
                    ' step.
                    autoCADConnector.SaveAs2(modelDoc, aModelPath, "Current")
                    LastSaveDirectoryName = System.IO.Path.GetDirectoryName(aModelPath)
                End If
            End If
            Return

        Catch ex As Exception
            Throw
        Finally
            logEnd(4)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the four outputs with fallbacks (show data card True, maxIteration 1000, no serial
    ''' number, empty name) and overrides each from the getNewDocumentSettings transaction when the
    ''' value there is non-empty. A missing transaction is logged and the fallbacks stay, but a
    ''' value that Convert.ToBoolean or Convert.ToInt32 cannot parse throws. Serial numbers stay off
    ''' unless the SerialNumber structure exists, createSerialnumber is true and usedSerialNumber
    ''' names one.
    ''' </summary>
    Private Sub getNewDocumentSettings(ByRef boolShowDatacard As Boolean, ByRef intMaxIteration As Integer, ByRef boolUseSerialNumber As Boolean, ByRef strSerialNumberName As String)
        Try
            boolShowDatacard = True
            intMaxIteration = 1000
            boolUseSerialNumber = False
            strSerialNumberName = ""

            Dim pSettings As IParameterList = Nothing
            ' Any exception from the lookup is swallowed here, which makes the settings
            ' transaction optional.
            Try
                pSettings = getXMLParameterList("getNewDocumentSettings", Nothing)
            Catch ex As Exception
                log(10, "Transaction getNewDocumentSettings not found. Use Fallbacks.")
            End Try

            If Not pSettings Is Nothing Then

                Dim strValue As String

                strValue = pSettings.FieldCollection.getItemByName2("showDatacard")
                If Not String.IsNullOrEmpty(strValue) Then
                    boolShowDatacard = Convert.ToBoolean(strValue)
                End If

                strValue = pSettings.FieldCollection.getItemByName2("maxIteration")
                If Not String.IsNullOrEmpty(strValue) Then
                    intMaxIteration = Convert.ToInt32(strValue)
                End If

                If Not pSettings.getStructure("SerialNumber") Is Nothing Then
                    strValue = pSettings.getStructure("SerialNumber").FieldCollection.getItemByName2("createSerialnumber")
                    If Not String.IsNullOrEmpty(strValue) Then
                        boolUseSerialNumber = Convert.ToBoolean(strValue)
                    End If

                    strSerialNumberName = pSettings.getStructure("SerialNumber").FieldCollection.getItemByName2("usedSerialNumber")
                    ' Without a serial number name the flag is forced off, even if
                    ' createSerialnumber was true.
                    If String.IsNullOrEmpty(strSerialNumberName) Then
                        boolUseSerialNumber = False
                    End If

                End If

            End If

            Return

        Catch ex As Exception
            Throw
        Finally
            logEnd(4)
        End Try
    End Sub
#End Region

End Module
