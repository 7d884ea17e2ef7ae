' Saves the active Solid Edge document into the vault and supports the Solid Edge references
' dialog. The save entry point works in order: it resolves the active document, checks that the
' model is in the vault and connects. It then optionally saves the model locally and walks the
' document tree into a module-level collection. That collection goes to check-in, and afterwards
' the CAD BOM is rebuilt. The shared m_Documents collection links save and doTraverse and is
' cleared in save's Finally block, so doTraverse only has a collection to fill while a save is
' running. RefGetAll builds a reference tree for a model, RefSetPath points a parent's references
' at new paths, and addFiles and updateReferences package documents into connector transactions
' built from the transaction file.
Imports XPlmComLog
Imports CalroTec
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports XPlmSolidEdgeConnector

Module MSave

#Region "Module Variables"
    ''' <summary>
    ''' Flat list of the documents handed to check-in, filled by doTraverse or taken from the
    ''' caller's input; save sets it to Nothing both before and after each run, and GetRefConfigInfo
    ''' replaces it with an empty collection.
    ''' </summary>
    Private m_Documents As CXPlmDocumentCollection
    ''' <summary>
    ''' Created fresh by GetRefConfigInfo together with m_Documents.
    ''' </summary>
    Private m_DocumentMultiMap As CXPlmMultiMapDocumentCollection
#End Region

    ''' <summary>
    ''' Returns True when the BOM update succeeds, and also on the early exits for a missing root
    ''' document, a model outside the vault and a failed check-in. Returns False for a missing
    ''' dispatch, a missing root after input handling, a failed connect, an empty collection or a
    ''' failed BOM update. On an exception the Catch logs it and the function result keeps the False
    ''' set at the start. A saveMode of 0 is replaced by the application default during traversal.
    ''' </summary>
    Friend Function save(pInput As IParameterList, Optional ByVal saveMode As Long = 0) As Boolean
        save = False
        MUtilities.logStart(MethodBase.GetCurrentMethod, 2)
        Try
            Dim pModelDispatch As Object = Nothing
            Dim pXPlmDocument As IXPlmDocument
            Dim modelFullName As String = String.Empty
            Dim modelPathName As String = String.Empty
            Dim modelFileName As String = String.Empty
            ' Cleared up front so a collection left over from an earlier call cannot reach
            ' check-in.
            m_Documents = Nothing
            g_sErrorMsg = String.Empty

            ' The raw dispatch is needed for GetFullName and Save, while the wrapped document from
            ' GetActiveDocument2 carries the parameter list.
            pModelDispatch = xplmSolidEdge.GetActiveDocument()
            If pModelDispatch Is Nothing Then
                MUtilities.log(2, "Dispatch is nothing")
                Return False
            End If

            ' A missing root document ends the save with True, unlike the missing dispatch above,
            ' which returns False.
            pXPlmDocument = xplmSolidEdge.GetActiveDocument2()
            If pXPlmDocument Is Nothing Then
                MUtilities.log(2, "Root document is nothing")
                Return True
            End If

            ' Read here only to decide whether the model lies in the vault; it is read again later
            ' because the non-traversing path can replace the root document.
            modelFullName = pXPlmDocument.ParameterList.FieldCollection.getItemByName2(MGlobal.g_ParamKeys.ModelFullName)

            ' Models outside the vault are neither saved locally nor checked in, and the call
            ' still reports True.
            If Not MUtilities.modelInVault(modelFullName) Then
                MUtilities.log(2, "Open of (" & modelFullName & ") from outside SW PDM")
                Return True
            End If

            ' Traversal is switched off only when the doTraverse input field holds "false"; a
            ' missing or empty value keeps it on.
            Dim bTraverse As Boolean = pInput.FieldCollection.getItemByName2(MGlobal.Params.doTraverse) <> "false"
            If bTraverse Then
                m_Documents = New CXPlmDocumentCollection()
            Else
                ' Without traversal the caller supplies both the root document and the finished
                ' document collection as the object values of the RootDocument and Documents input
                ' fields.
                pXPlmDocument = CType(pInput.FieldCollection.getItemByName("RootDocument").Value, IXPlmDocument)
                m_Documents = CType(pInput.FieldCollection.getItemByName("Documents").Value, CXPlmDocumentCollection)
            End If

            ' Checked again because the RootDocument field taken from the input may be empty.
            If pXPlmDocument Is Nothing Then
                MUtilities.log(2, "Root is nothing")
                Return False
            End If

            MUtilities.log(4, "Active Doc: ", pXPlmDocument.ParameterList, True)

            ' Re-read from the possibly replaced root, since the connection has to be opened for
            ' that model.
            modelFullName = pXPlmDocument.ParameterList.FieldCollection.getItemByName2(MGlobal.g_ParamKeys.ModelFullName)
            If Not MUtilities.connect(modelFullName) Then
                MUtilities.log(1, "Error: connect(" & modelFullName & ")")
                Return False
            End If

            If bTraverse Then
                Dim resolveToLocalName As String = xplmSolidEdge.GetFullName(pModelDispatch)
                MUtilities.log(3, "GetFullModelName() = " & resolveToLocalName)

                If saveMode = 0 Then
                    ' The property value goes through CInt, so a value that cannot be converted
                    ' throws and ends the save through the Catch with False.
                    saveMode = CInt(MGlobal.xplmApp.GetProperty("SolidEdgeDefaultSaveMode"))
                End If

                ' The local save runs only when the file is writable; a read-only model skips it,
                ' but the flow still continues to traversal and check-in.
                If MGlobal.pUtilities.FileAccess(modelFullName, MGlobal.g_FileAccess.W) Then
                    xplmSolidEdge.Save(pModelDispatch)
                End If

                MUtilities.log(3, "Model saved locally")

            End If

            If bTraverse = True Then
                ' A failed traversal is only logged; whatever documents were collected before the
                ' failure still go to check-in.
                If doTraverse(pXPlmDocument, "not in use") = False Then
                    MUtilities.log(2, "doTraverse failed")
                End If
            End If

            ' Reachable only with traversal off and an empty Documents input field, because the
            ' traversing path creates the collection before this point.
            If m_Documents Is Nothing Then
                MUtilities.log(2, "doTraverse returns nothing")
                Return False
            End If

            ' A failed check-in ends with True and skips the BOM update.
            If Not MAccess.checkin(m_Documents) Then
                MUtilities.log(2, "checkin() fails")
                Return True
            End If

            If MBom.createCADBOM = False Then
                Return False
            End If

            MUtilities.log(2, "SolidEdge BOM updated")
            Return True

        Catch ex As Exception
            MUtilities.errorhandler(ex)
        Finally
            ' Runs after an exception too, so the next call never starts with this run's
            ' documents.
            m_Documents = Nothing
            MUtilities.logEnd(2)
        End Try
    End Function

#Region "Directory and path methods"

    ''' <summary>
    ''' Returns the directory part of the path when it lies under LocalVaultDir. Otherwise it
    ''' returns an empty string, because traverseInto is fixed to False and the browse branch is
    ''' skipped. On an exception the Catch logs it and the empty basePath is returned. The ByRef
    ''' argument is only read.
    ''' </summary>
    Private Function getBaseDirectoryForSave(ByRef modelPathName As String) As String
        MUtilities.logStart(MethodBase.GetCurrentMethod, 10)
        Dim basePath As String = String.Empty

        Try
            Dim traverseInto As Boolean = False

            Dim dirPath As String = Path.GetDirectoryName(modelPathName)
            Dim fileName As String = Path.GetFileName(modelPathName)
            MUtilities.log(10, "baseDirectory: " & dirPath)

            MUtilities.log(10, "LocalVaultDir: " & LocalVaultDir & Path.DirectorySeparatorChar)
            ' The appended directory separator keeps a sibling folder with the same prefix from matching:
            ' with LocalVaultDir "C:\Vault", "C:\Vault2\Parts" is rejected and "c:\vault\Parts" is
            ' accepted, since case is ignored.
            If dirPath.StartsWith(LocalVaultDir & Path.DirectorySeparatorChar, StringComparison.InvariantCultureIgnoreCase) Then
                Return dirPath
            End If

            ' In this branch the connector's browse-folder transaction supplies TargetPath, and an
            ' empty TargetPath leaves basePath empty.
            If traverseInto Then
                Dim pBrowseFolderDoc As IXPlmDocument = New CXPlmDocument()
                pBrowseFolderDoc.ParameterList = pUtilities.GetXmlParameterList(MGlobal.transactionFile, MGlobal.Mode.browseFolder, Nothing)
                If pBrowseFolderDoc.ParameterList Is Nothing Then
                    MUtilities.log(1, "browseFolder not set")
                    Return basePath
                End If

                Dim outputDoc As IXPlmDocument = MUtilities.pdmpConnectorInvoke(pBrowseFolderDoc, g_ContextIdentifierEnum.browseFolderContext)
                pBrowseFolderDoc = Nothing

                Dim targetPath As String = outputDoc.ParameterList.FieldCollection.getItemByName2("TargetPath")
                If Not String.IsNullOrEmpty(targetPath) Then
                    basePath = targetPath
                End If
            Else
                MUtilities.log(1, "select folder for save disabled")
            End If

            MUtilities.log(2, "BaseDirectory = " & basePath)

        Catch ex As Exception
            MUtilities.errorhandler(ex)
        Finally
            MUtilities.logEnd(2)
        End Try
        Return basePath
    End Function

#End Region

#Region "SolidEdge Interface"

    ''' <summary>
    ''' Reports False for every dispatch without inspecting it.
    ''' </summary>
    Private Function objectHasAttribute(iDispatch As Object) As Boolean
        MUtilities.logStart(MethodBase.GetCurrentMethod, 10)
        MUtilities.logEnd(10)
        Return False
    End Function

    ''' <summary>
    ''' Depth-first pre-order walk that adds each document before its children, so root A with
    ''' children B (which has child C) and D gives A, B, C, D. A document reachable through two
    ''' parents is added once per path. m_Documents must already exist; otherwise the Add throws,
    ''' the error is logged and False is returned. Results of recursive calls are ignored, so a
    ''' failure deep in the tree is logged but the top call can still return True.
    ''' </summary>
    Private Function doTraverse(pInputDoc As IXPlmDocument, baseDirectory As String) As Boolean
        Dim success As Boolean = False
        MUtilities.logStart(MethodBase.GetCurrentMethod, 4)

        Try
            m_Documents.Add(pInputDoc)
            If Not pInputDoc.Children Is Nothing Then
                ' Each child is cast to CXPlmDocument by the loop, so a child of another
                ' implementing type throws and is handled by the Catch.
                For Each pDoc As CXPlmDocument In pInputDoc.Children
                    doTraverse(pDoc, baseDirectory)
                Next
            Else
                MUtilities.log(6, "no children")
            End If
            success = True
        Catch ex As Exception
            MUtilities.errorhandler(ex)
        End Try

        MUtilities.logEnd(4)
        Return success
    End Function

    ''' <summary>
    ''' Only logs the document's ParcelPath when that field is set.
    ''' </summary>
    Private Sub setObjectsToModified(idoc As IXPlmDocument)
        Try
            MUtilities.logStart(MethodBase.GetCurrentMethod, 10)
            Dim ParcelPath As String = idoc.ParameterList.FieldCollection.getItemByName2("ParcelPath")
            If Not String.IsNullOrEmpty(ParcelPath) Then
                MUtilities.log(10, "SD: calling setModified for parcel path " & ParcelPath)
            End If

        Catch ex As Exception

        Finally
            MUtilities.logEnd(10)
        End Try
    End Sub

#End Region

#Region "PDMP Connector"

    ''' <summary>
    ''' Collects every document whose FileID is empty or "0" and sends all of them to the connector
    ''' in one addFiles transaction. It then copies the FileID, folder ID and lock fields from the
    ''' connector's reply onto the original documents with the same ModelFullName, ignoring case.
    ''' Returns True when nothing needs adding or the reply is empty, and False on an exception or a
    ''' missing addFiles template.
    ''' </summary>
    Private Function addFiles(xplmDocumentColl As IXPlmDocumentCollection) As Boolean
        Try
            MUtilities.logStart(MethodBase.GetCurrentMethod, 3)
            Dim pAddFilesDoc As IXPlmDocument
            Dim pOutputDoc As IXPlmDocument
            Dim pAddFilesDocumentCollection As IXPlmDocumentCollection = Nothing
            Dim targetPath As String = Nothing

            Dim addFilesDocDict As Dictionary(Of String, IXPlmDocument) = Nothing

            For Each pDoc As IXPlmDocument In xplmDocumentColl
                Dim FileID As String = pDoc.ParameterList.FieldCollection.getItemByName2("FileID")
                If (String.IsNullOrEmpty(FileID) OrElse "0".Equals(FileID)) Then
                    Dim modelFullName As String = pDoc.ParameterList.FieldCollection.getItemByName2(g_ParamKeys.ModelFullName)
                    If addFilesDocDict Is Nothing Then
                        addFilesDocDict = New Dictionary(Of String, IXPlmDocument)
                    End If
                    ' Dictionary.Add throws on a repeated key, so two unregistered documents with
                    ' the same ModelFullName end the method with False through the Catch.
                    addFilesDocDict.Add(modelFullName, pDoc)

                    Dim pAddFileDoc As IXPlmDocument = New CXPlmDocument()
                    pAddFileDoc.ParameterList = pUtilities.GetXmlParameterList(MGlobal.transactionFile, MGlobal.Mode.addFile, pDoc)

                    ' When the addFile template gives no TargetPath, the path derived from the
                    ' model's full name by GetPathByFullname is written into the entry.
                    If String.IsNullOrEmpty(pAddFileDoc.ParameterList.FieldCollection.getItemByName2("TargetPath")) Then
                        targetPath = pUtilities.GetPathByFullname(modelFullName)

                        Dim pField As IField = New CField()
                        pField.Name = "TargetPath"
                        pField.Value = targetPath

                        pAddFileDoc.ParameterList.FieldCollection.Update2(pField)
                    End If
                    If pAddFilesDocumentCollection Is Nothing Then
                        pAddFilesDocumentCollection = New CXPlmDocumentCollection()
                    End If
                    pAddFilesDocumentCollection.Add(pAddFileDoc)
                End If
            Next

            If Not pAddFilesDocumentCollection Is Nothing Then
                pAddFilesDoc = New CXPlmDocument()
                pAddFilesDoc.ParameterList = pUtilities.GetXmlParameterList(MGlobal.transactionFile, MGlobal.Mode.addFiles, Nothing)
                ' A missing addFiles template aborts before any connector call, and the per-file
                ' entries built above are discarded.
                If pAddFilesDoc.ParameterList Is Nothing Then
                    Return False
                End If

                pAddFilesDoc.Children = pAddFilesDocumentCollection
                pOutputDoc = MUtilities.pdmpConnectorInvoke(pAddFilesDoc, g_ContextIdentifierEnum.addFilesContext)
                pAddFilesDoc = Nothing

                If Not pOutputDoc Is Nothing Then
                    If Not pOutputDoc.Children Is Nothing Then
                        For Each pDoc As IXPlmDocument In pOutputDoc.Children
                            Dim modelFullName As String = pDoc.ParameterList.FieldCollection.getItemByName2(g_ParamKeys.ModelFullName)
                            If Not String.IsNullOrEmpty(modelFullName) Then
                                ' The inner loop stops at the first original with a matching name,
                                ' so when names repeat only the first one receives the reply's
                                ' values.
                                For Each origDoc As IXPlmDocument In xplmDocumentColl
                                    Dim origModelFullName As String = origDoc.ParameterList.FieldCollection.getItemByName2(g_ParamKeys.ModelFullName)
                                    If MUtilities.stringEqualsIgnoreCase(modelFullName, origModelFullName) Then
                                        Dim fileID As String = pDoc.ParameterList.FieldCollection.getItemByName2("FileID")
                                        origDoc.ParameterList.FieldCollection.getItemByName("FileID").Value = fileID

                                        Dim folderId As String = pDoc.ParameterList.FieldCollection.getItemByName2(g_ParamKeys.FolderID)
                                        origDoc.ParameterList.FieldCollection.getItemByName(g_ParamKeys.FolderID).Value = folderId

                                        Dim lockComputerID As String = pDoc.ParameterList.FieldCollection.getItemByName2("LockedOnComputer")
                                        ' The reply's LockedOnComputer, LockedByUser and LockPath
                                        ' fields are stored under the mbsLockComputer, mbsLockUser
                                        ' and mbsLockPath keys of the original.
                                        origDoc.ParameterList.FieldCollection.getItemByName(g_ParamKeys.mbsLockComputer).Value = lockComputerID

                                        Dim lockUserID As String = pDoc.ParameterList.FieldCollection.getItemByName2("LockedByUser")
                                        origDoc.ParameterList.FieldCollection.getItemByName(g_ParamKeys.mbsLockUser).Value = lockUserID

                                        Dim lockPath As String = pDoc.ParameterList.FieldCollection.getItemByName2("LockPath")
                                        origDoc.ParameterList.FieldCollection.getItemByName(g_ParamKeys.mbsLockPath).Value = lockPath

                                        Exit For
                                    End If
                                Next
                            End If
                        Next
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            MUtilities.errorhandler(ex)
            Return False
        Finally
            MUtilities.logEnd(3)
        End Try
    End Function

    ''' <summary>
    ''' Builds one updateReferences transaction that holds an updateReference entry for each
    ''' document reserved in the current vault, then sends it to the connector. Each entry gets one
    ''' child entry per distinct child model name. Unreserved documents are left out completely.
    ''' Returns False if a per-document template cannot be built, which aborts before anything is
    ''' sent; otherwise it returns True unless an exception occurs.
    ''' </summary>
    Private Function updateReferences(xplmDocumentColl As IXPlmDocumentCollection) As Boolean
        Try
            MUtilities.logStart(MethodBase.GetCurrentMethod, 3)

            Dim pUpdateReferencesDoc As IXPlmDocument = New CXPlmDocument()
            pUpdateReferencesDoc.ParameterList = pUtilities.GetXmlParameterList(MGlobal.transactionFile, MGlobal.Mode.updateReferences, Nothing)

            For Each pDoc As IXPlmDocument In xplmDocumentColl
                If MUtilities.isReservedInCurrentVault(pDoc) Then
                    Dim pUpdateReferenceDoc As IXPlmDocument = New CXPlmDocument()
                    pUpdateReferenceDoc.ParameterList = pUtilities.GetXmlParameterList(MGlobal.transactionFile, MGlobal.Mode.updateReference, pDoc.ParameterList)
                    If pUpdateReferenceDoc.ParameterList Is Nothing Then
                        Return False
                    End If

                    '-----------------------------------------------------------
                    ' don't send Quantity on updateReference command
                    '-----------------------------------------------------------
                    pUpdateReferenceDoc.ParameterList.FieldCollection.RemoveByName("Quantity")

                    pUpdateReferenceDoc.Children = New CXPlmDocumentCollection()
                    ' Names are compared in upper case, so children A.par, a.PAR and B.par produce
                    ' two reference entries.
                    If Not pDoc.Children Is Nothing AndAlso pDoc.Children.Count > 0 Then
                        Dim sentChildNames As HashSet(Of String) = New HashSet(Of String)
                        For Each pChild As IXPlmDocument In pDoc.Children
                            If Not pChild.ParameterList.FieldCollection Is Nothing Then
                                Dim childModelFullName As String = pChild.ParameterList.FieldCollection.getItemByName2(g_ParamKeys.ModelFullName)
                                ' An empty name is only logged; the child is still processed and
                                ' is deduplicated against other empty names.
                                If String.IsNullOrEmpty(childModelFullName) Then
                                    MUtilities.log(2, "ModelFullName not set")
                                End If
                                If sentChildNames.Contains(childModelFullName.ToUpper()) Then
                                Else
                                    sentChildNames.Add(childModelFullName.ToUpper())
                                    Dim pReferenceDoc As IXPlmDocument = New CXPlmDocument()
                                    pReferenceDoc.ParameterList = pUtilities.GetXmlParameterList(MGlobal.transactionFile, MGlobal.Mode.updateReference, pChild.ParameterList)
                                    pUpdateReferenceDoc.Children.Add(pReferenceDoc)
                                End If
                            End If
                        Next
                    End If
                    ' The outer children collection is created on first use when the template has
                    ' none, so with no reserved document the transaction is sent with whatever
                    ' children the template brought.
                    If pUpdateReferencesDoc.Children Is Nothing Then
                        pUpdateReferencesDoc.Children = New CXPlmDocumentCollection()
                    End If
                    pUpdateReferencesDoc.Children.Add(pUpdateReferenceDoc)
                End If
            Next
            ' The connector's returned document is not inspected; the method's result depends only
            ' on no exception being thrown.
            MUtilities.pdmpConnectorInvoke(pUpdateReferencesDoc, g_ContextIdentifierEnum.updateReferenceContext)
            pUpdateReferencesDoc = Nothing
            Return True
        Catch ex As Exception
            MUtilities.errorhandler(ex)
            Return False
        Finally
            MUtilities.logEnd(3)
        End Try
    End Function

#End Region

#Region "Business Methods"

    ''' <summary>
    ''' Refreshes local version information for the collection, then saves the Solid Edge document
    ''' only when setModifyFlagAndDoSave is True. baseDirectory is not read.
    ''' </summary>
    Private Sub performPropertyUpdate(xplmDocumentColl As IXPlmDocumentCollection, pDispatch As Object, baseDirectory As String, setModifyFlagAndDoSave As Boolean)
        MUtilities.logStart(MethodBase.GetCurrentMethod, 3)

        MProperties.getLocalVersions(xplmDocumentColl)

        If setModifyFlagAndDoSave Then
            MUtilities.log(4, "SE: calling Save")
            xplmSolidEdge.Save(pDispatch)
        End If

        MUtilities.logEnd(3)
    End Sub

#End Region

#Region "Solid Edge References Dialog Support Functions"

    ''' <summary>
    ''' Returns the reference tree for the model named by the input's ModelFullName. It returns
    ''' Nothing when the input or the name is missing, when traversal yields nothing, or after a
    ''' logged exception. With pre-traversal enabled it first runs a shallow traversal and
    ''' bulk-loads file details for one level of references. It skips the full traversal unless one
    ''' of those references is reserved in the current vault. Otherwise, or when the bulk load
    ''' fails, it runs a full traversal.
    ''' </summary>
    Friend Function RefGetAll(pInput As IXPlmDocument) As IXPlmDocument
        Try
            MUtilities.logStart(MethodBase.GetCurrentMethod, 3)
            Dim pOutput As IXPlmDocument = Nothing
            Dim pSeTraverseOptions As New XPlmSolidEdgeConnector.SolidEdgeTraverseOptions()

            If pInput Is Nothing = False Then
                Dim docName As String = pInput.ParameterList.FieldCollection.getItemByName2(g_ParamKeys.ModelFullName)
                MUtilities.log(3, g_ParamKeys.ModelFullName & ": " & docName)

                If String.IsNullOrEmpty(docName) = False Then

                    ' These options and the NotStartSolidEdge filter apply to both the shallow and
                    ' the full traversal, since the same options object is reused.
                    pSeTraverseOptions.Components = False
                    pSeTraverseOptions.ShowProgressControl = True

                    pSeTraverseOptions.Filter = New CFieldCollection()
                    pSeTraverseOptions.Filter.AddField(g_SeTraverseOptionKeys.NotStartSolidEdge, "true")
                    If MUtilities.isAnnihilateInterPartForPerformance() Then
                        pSeTraverseOptions.Filter.AddField(g_SeTraverseOptionKeys.SuppressInterPartRelationship, "true")
                    End If

                    Dim fullTrav As Boolean = True

                    Dim missingFiles As IFieldCollection

                    If MUtilities.isRefGetAllUsesPreTraversing() Then
                        Dim docType As String = xplmSolidEdge.GetModelType3(docName)
                        ' A model type of "2" gets one extra level so the loop below can collect
                        ' the documents two steps under the root; with Level 2 it collects the
                        ' direct children instead.
                        If docType = "2" Then
                            pSeTraverseOptions.Level = 3
                        Else
                            pSeTraverseOptions.Level = 2
                        End If
                        pOutput = CType(xplmSolidEdge, XPlmSolidEdgeConnector.ISolidEdge).TraverseModel21(docName, pSeTraverseOptions)

                        Dim docLevelColl As CXPlmDocumentCollection = New CXPlmDocumentCollection()
                        If pOutput IsNot Nothing AndAlso pOutput.Children IsNot Nothing Then
                            For Each pDoc As IXPlmDocument In pOutput.Children
                                If pSeTraverseOptions.Level = 3 Then
                                    If pDoc.Children IsNot Nothing Then
                                        For Each pChildDoc As IXPlmDocument In pDoc.Children
                                            docLevelColl.Add(pChildDoc)
                                        Next
                                    End If
                                Else
                                    docLevelColl.Add(pDoc)
                                End If
                            Next
                        End If

                        ' fullTrav becomes False only when the shallow traversal returned a
                        ' document and the bulk load succeeded, and the first reserved document
                        ' sets it back to True. An empty docLevelColl with a successful load keeps
                        ' the shallow result.
                        If pOutput IsNot Nothing AndAlso MProperties.getFileDetailsBulk(docLevelColl) Then
                            fullTrav = False
                            For Each pDoc As IXPlmDocument In docLevelColl
                                If MUtilities.isReservedInCurrentVault(pDoc) Then
                                    fullTrav = True
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    If fullTrav Then
                        ' The full traversal uses Level -1 and replaces any shallow result
                        ' entirely.
                        pSeTraverseOptions.Level = -1
                        pOutput = CType(xplmSolidEdge, XPlmSolidEdgeConnector.ISolidEdge).TraverseModel21(docName, pSeTraverseOptions)
                    End If

                    If IsNothing(pOutput) Then
                        MUtilities.log(2, "Error: TraverseModel21 returns Nothing")
                        Return Nothing
                    End If

                    ' Ensured so the configuration document can be added below without a null
                    ' check.
                    If IsNothing(pOutput.Children) Then
                        pOutput.Children = New CXPlmDocumentCollection()
                    End If

                    'Continue on error and show missing file list 
                    missingFiles = xplmSolidEdge.GetMissingFiles()
                    If Not IsNothing(missingFiles) Then
                        MUtilities.log(1, String.Format("Missing Files: {0}", vbNewLine), missingFiles, False)
                    End If

                    Dim pInPresenterDoc As IXPlmDocument = Nothing
                    ' These three checks run in this order on the final tree before it is logged
                    ' and returned.
                    MUtilities.CheckStructureForFOP(pOutput)
                    MUtilities.CheckForAssemblyDrivenGeometry(pOutput, pInPresenterDoc)
                    MUtilities.CheckRecursion(pOutput)

                    MUtilities.log(9, "RefGetAll result doc:", pOutput, -1)

                    ' For assemblies the configuration document from makeConfigDoc is appended as
                    ' an extra child of the root, after the structure checks.
                    If MUtilities.isAssembly(pOutput) Then
                        Dim pConfigDoc As CXPlmDocument = MUtilities.makeConfigDoc(pOutput)
                        If Not pConfigDoc Is Nothing Then
                            pOutput.Children.Add(pConfigDoc)
                        End If
                    End If

                Else
                    MUtilities.log(2, "Error: ModelFullName is not set")
                End If
            Else
                MUtilities.log(2, "Error: pInput is NULL")
            End If
            Return pOutput

        Catch ex As Exception
            MUtilities.errorhandler(ex)
        Finally
            MUtilities.logEnd(3)
        End Try
    End Function

    ''' <summary>
    ''' Builds an old-to-new map from the input's children (mpbRefId to mbsPath) and applies it to
    ''' the parent model in a single ReplaceReferencedDocument call. For example, pairs (a.par,
    ''' a.par), (b.par, c.par) and (x.cfg, y.cfg) leave only b.par to c.par in the map. If the map
    ''' stays empty, Solid Edge is not called. Returns False for a null input or an exception, and
    ''' True otherwise, including when ModelFullName is empty. pOutput is not used.
    ''' </summary>
    Public Function RefSetPath(pInput As IXPlmDocument, pOutput As IXPlmDocument) As Boolean
        Dim success As Boolean = False
        Try
            MUtilities.logStart(MethodBase.GetCurrentMethod, 3)

            If pInput Is Nothing = True Then
                MUtilities.log(2, "Error: pInput is NULL")
                Return success
            End If

            Dim parentModelFullName As String = pInput.ParameterList.FieldCollection.getItemByName2(g_ParamKeys.ModelFullName)
            MUtilities.log(3, g_ParamKeys.ModelFullName & ": " & parentModelFullName)

            If String.IsNullOrEmpty(parentModelFullName) Then
                MUtilities.log(2, "Error: ModelFullName is not set")
                Return True
            End If
            MUtilities.log(5, "replace references start")

            ' References of the parent document
            Dim references As IXPlmDocumentCollection = pInput.Children
            If references IsNot Nothing AndAlso references.Count > 0 Then
                Dim pFC_Paths As IFieldCollection = New CFieldCollection()
                For Each reference As IXPlmDocument In references
                    MUtilities.log(5, reference.ParameterList)

                    Dim oldName As String = reference.ParameterList.FieldCollection.getItemByName2(g_ParamKeys.mpbRefId)
                    Dim newName As String = reference.ParameterList.FieldCollection.getItemByName2(g_ParamKeys.mbsPath)
                    ' The extension is lowercased, so configuration references are skipped
                    ' whatever their case.
                    Dim extension = pUtilities.GetExtension(oldName).ToLower()

                    ' Skip Solid Edge Configuration files (cfg) because these can not be created
                    If "cfg" = extension Then
                        Continue For
                    End If

                    MUtilities.log(5, $"OldName = {oldName}, NewName = {newName}")

                    If MUtilities.stringEqualsIgnoreCase(oldName, newName) Then
                        ' If old and new names are equal do not replace this reference.
                    Else
                        pFC_Paths.AddField(oldName, newName)
                    End If

                Next

                If pFC_Paths.Count > 0 Then
                    ' Update the parent references
                    xplmSolidEdge.ReplaceReferencedDocument(parentModelFullName, pFC_Paths)
                End If
            End If

            success = True

        Catch ex As Exception
            MUtilities.errorhandler(ex)
        Finally
            MUtilities.logEnd(3)
        End Try
        Return success
    End Function

    ''' <summary>
    ''' When the input names a model, only prepares empty module-level collections, then returns
    ''' True; pOutput is not touched. Unlike the other entry points, this method logs exceptions and
    ''' then rethrows them, so a null pInput surfaces to the caller as an exception.
    ''' </summary>
    Public Function GetRefConfigInfo(pInput As IXPlmDocument, pOutput As IXPlmDocument) As Boolean
        Try
            MUtilities.logStart(MethodBase.GetCurrentMethod, 4)
            Dim modelFullName As String

            modelFullName = pInput.ParameterList.FieldCollection.getItemByName2(g_ParamKeys.ModelFullName)
            If String.IsNullOrEmpty(modelFullName) = False Then
                m_Documents = New CXPlmDocumentCollection()
                m_DocumentMultiMap = New CXPlmMultiMapDocumentCollection()
            End If
            Return True

        Catch ex As Exception
            MUtilities.log(4, ex)
            Throw
        Finally
            MUtilities.logEnd(4)
        End Try
    End Function

#End Region

End Module
