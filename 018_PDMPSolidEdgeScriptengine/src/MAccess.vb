' Runs vault check-out, check-in and undo check-out for the document open in xplmSolidEdge, then
' brings the local session in line with the vault's answer. Each operation builds a request tree
' from transaction templates through pUtilities.GetXmlParameterList: a parent "...Files" list with
' one child for the model and, when MUtilities.makeConfigDoc returns a document, one more child
' for its config file. The tree goes through MUtilities.pdmpConnectorInvoke, and getOutputTables
' reads the named result tables from the output's first child. Their rows decide which files lose
' the read-only flag and whether the active document is reopened through reload. g_sErrorMsg
' carries messages back to callers, and g_internalReload marks a running reload.
Imports PDMPConnector
Imports XPlmComLog
Imports DialogResult = System.Windows.Forms.DialogResult
Imports XPlmSolidEdgeConnector
Imports CalroTec
Imports CalroTec.XPlmEnum
Imports System.Windows.Forms
Imports System.Runtime.InteropServices.Marshal
Imports System.Reflection
Imports System.IO

Module MAccess

    ''' <summary>
    ''' Checks out the model named in pDoc's ModelFullName field. Every locked row is then applied
    ''' locally: the active document is reopened writable, and any other file only has its read-only
    ''' flag cleared.
    ''' </summary>
    Function checkout(ByRef pDoc As IXPlmDocument) As Boolean
        'CheckoutFiles
        checkout = False
        Try
            MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)
            If pDoc Is Nothing Then
                MUtilities.log(2, "Input parameter doc is nothing")
                Exit Function
            End If
            MUtilities.log(10, pDoc.ParameterList)
            Dim sModelfullName As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            ' The active name is read before the connector call, so later rows are compared
            ' against the document that was active on entry.
            Dim sActiveFullName As String = xplmSolidEdge.GetFullName(xplmSolidEdge.GetActiveDocument)
            ' A model outside the vault, or a failed connect, returns False before any request is
            ' built.
            If (Not modelInVault(sModelfullName)) Then
                MUtilities.log(2, "Open of (" + sModelfullName + ") from outside SW PDM")
                Exit Function
            End If
            'The new connector is concerned, don't do connection over phenotype
            If Not MUtilities.connect(sModelfullName) Then
                MUtilities.log(2, "Connect(" + sModelfullName + ") fails")
                Exit Function
            End If
            ' doCheckout returns Nothing when a template is missing or the invoke throws;
            ' getOutputTables then returns False and control goes to the cancel branch.
            Dim pOutput As IXPlmDocument = doCheckout(pDoc)
            'NOTE: Do NOT use Dim olFiles As New IFieldCollectionTable here! Otherwise you have a COMException on pdmpconnector.Disconnect()
            Dim olLockedFiles As IFieldCollectionTable = New CFieldCollectionTable()
            Dim olUnprocessedFiles As IFieldCollectionTable = New CFieldCollectionTable()
            Dim olFailedFiles As IFieldCollectionTable = New CFieldCollectionTable()
            Dim olRetrievedFiles As IFieldCollectionTable = New CFieldCollectionTable()
            ' Only rows in the locked table count as a result. A run that returns no locked rows is
            ' treated as a cancel or failure.
            If getOutputTables(pOutput, "Egflf_GetLocked", olLockedFiles, "Egflf_GetUnprocessed", olUnprocessedFiles, "Egflf_GetFailed", olFailedFiles, "Egflf_GetRetrieved", olRetrievedFiles) AndAlso olLockedFiles.Count > 0 Then 'If pOutput is nothing, nothing selected
                If Not olLockedFiles Is Nothing Then 'Checked out OK; we have a table in Table 2 
                    'Set the ReadonlyState to false to avoid a VBA error
                    Dim bReloadResult As Boolean = False
                    ' Only a row matching the active document calls reload, so bReloadResult
                    ' reflects that row. Rows for other files never touch it.
                    For Each ofLockedFile As IFieldCollection In olLockedFiles
                        Dim sfilename As String = ofLockedFile.getItemByName2("ModelFullName")
                        ' The comparison ignores case, so "C:\Vault\A.par" matches
                        ' "c:\vault\a.par" and takes the reload path.
                        If stringEqualsIgnoreCase(sfilename, sActiveFullName) Then 'checkout an opened doc
                            ' A lock held by another process only sets g_sErrorMsg and logs it;
                            ' the reload is still attempted.
                            If isLocked(sfilename) Then
                                g_sErrorMsg = "The file (" + sModelfullName + ") is locked by another process."
                                MUtilities.log(1, g_sErrorMsg)
                            End If
                            Try
                                ' An exception from reload is logged here, so the loop carries on
                                ' with the remaining locked rows.
                                bReloadResult = reload(sfilename, True)
                            Catch ex As Exception
                                MUtilities.log(1, ex)
                            End Try
                        Else
                            xplmSolidEdge.SetReadOnlyState2(sfilename, False)
                        End If
                    Next
                    ' The data tree view is refreshed here only when the active document was not
                    ' reopened by reload.
                    If Not bReloadResult Then
                        setDataTreeListView(xplmSolidEdge.GetActiveDocument())
                    End If
                End If
            Else 'Checked out not OK (canceled by user)
                MUtilities.log(2, "getOutputTables for checkout failed (Cancel)")
                If Not olFailedFiles Is Nothing Then
                    ' Failed rows set g_sErrorMsg from message PDMP0084, formatted with the model
                    ' name, and return False. Without failed rows a cancel still falls through and
                    ' returns True.
                    If olFailedFiles.Count > 0 Then
                        g_sErrorMsg = (String.Format(xplmApp.GetMessage("PDMP0084"), sModelfullName))
                        Exit Function
                    End If
                End If
            End If
            ' True once the connector call has returned, including a cancel. False only for a
            ' missing document, a model outside the vault, a failed connect, a checkout the vault
            ' reports as failed or an exception.
            checkout = True
        Catch ex As Exception
            MUtilities.errorhandler(ex)
        Finally
            MUtilities.logEnd(2)
        End Try
    End Function

    ''' <summary>
    ''' Closes and reopens the active document when bForceReload is set or sModelFullName names the
    ''' active document. Otherwise it only updates the model links of the active document. Returns
    ''' True only after a reopen.
    ''' </summary>
    Friend Function reload(ByVal sModelFullName As String, Optional ByVal bSetWritable As Boolean = False, Optional ByVal bForceReload As Boolean = False) As Boolean
        Dim bReloadResult As Boolean = False
        MUtilities.logStart(MethodBase.GetCurrentMethod(), 3)
        Try
            ' g_internalReload stays True across the Close and Open calls and is reset in Finally,
            ' even when one of them throws.
            g_internalReload = True
            Dim bForceClose As Boolean = False
            Dim bReadOnlyState As Boolean = False

            MUtilities.log(5, sModelFullName + " set writable: " + bSetWritable.ToString)

            ' Both sides are lower-cased before comparing, so "A.PAR" and "a.par" count as the
            ' active document.
            Dim sActiveDocument As String = xplmSolidEdge.GetFullName(xplmSolidEdge.GetActiveDocument()).ToLower
            If bForceReload OrElse sModelFullName.ToLower = sActiveDocument Then
                ' The lower-cased active name is the one closed and reopened, so with bForceReload
                ' the active document is reloaded even when sModelFullName names another file.
                CType(xplmSolidEdge, ISolidEdge).Close(sActiveDocument, bForceClose)
                If bSetWritable Then
                    Try
                        ' The read-only flag of sModelFullName is changed between Close and Open.
                        ' A failure is logged and the reopen still happens.
                        xplmSolidEdge.SetReadOnlyState2(sModelFullName, bReadOnlyState)
                    Catch ex As Exception
                        MUtilities.log(1, ex.Message)
                    End Try
                End If

                xplmSolidEdge.Open(sActiveDocument)
                bReloadResult = True
            Else
                xplmSolidEdge.UpdateModelLinks(xplmSolidEdge.GetActiveDocument())
            End If
        Catch ex As Exception
            MUtilities.errorhandler(ex)
        Finally
            g_internalReload = False
            MUtilities.logEnd(2)
        End Try
        Return bReloadResult
    End Function

    ''' <summary>
    ''' Builds the check-out request: a "checkoutFiles" parent with a "checkoutFile" child filled
    ''' from doc, plus a second "checkoutFile" child for the config document when one exists.
    ''' Returns Nothing if any template yields no parameter list.
    ''' </summary>
    Friend Function doCheckout(ByVal doc As IXPlmDocument) As IXPlmDocument
        ''' <summary>
        ''' - Checkout acc. to the checkoutstruct <br/> 
        ''' - in PDMP theres no decision about items/parts/...
        ''' </summary>
        ''' <param name="doc">doc = (SolidEdgePart.DocumentIn.Item(i))</param>
        ''' <returns>the result XplmDocument from connector.InvokeMethod!</returns>
        doCheckout = Nothing
        MUtilities.logStart(MethodBase.GetCurrentMethod(), 3)
        Try
            Dim pCheckoutFilesDoc As CalroTec.IXPlmDocument
            Dim pCheckoutFileDoc As CalroTec.IXPlmDocument
            pCheckoutFilesDoc = New CalroTec.CXPlmDocument
            ' transactionFile supplies the templates; passing Nothing fills the parent list
            ' without document values.
            pCheckoutFilesDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "checkoutFiles", Nothing)
            If pCheckoutFilesDoc.ParameterList Is Nothing Then
                Return Nothing
            End If

            pCheckoutFileDoc = New CalroTec.CXPlmDocument
            pCheckoutFileDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "checkoutFile", doc)

            If pCheckoutFileDoc.ParameterList Is Nothing Then
                Return Nothing
            End If

            If pCheckoutFilesDoc.Children Is Nothing Then
                ' Children may be Nothing on a fresh document, so the collection is created before
                ' the first Add.
                pCheckoutFilesDoc.Children = New CXPlmDocumentCollection
            End If
            pCheckoutFilesDoc.Children.Add(pCheckoutFileDoc)

            Dim pConfigDoc As CalroTec.CXPlmDocument = MUtilities.makeConfigDoc(doc)
            If Not pConfigDoc Is Nothing Then
                Dim pConfigCheckoutDoc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
                pConfigCheckoutDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "checkoutFile", pConfigDoc)
                If pConfigCheckoutDoc.ParameterList Is Nothing Then
                    ' A missing template for the config child aborts the whole check-out, leaving
                    ' the return value Nothing, not just the config part.
                    Exit Function
                Else
                    pCheckoutFilesDoc.Children.Add(pConfigCheckoutDoc)
                End If
            End If
            ' The result tree is returned unchanged; checkout reads its tables through
            ' getOutputTables.
            doCheckout = MUtilities.pdmpConnectorInvoke(pCheckoutFilesDoc, g_ContextIdentifierEnum.checkoutContext)

            pCheckoutFilesDoc = Nothing

        Catch ex As Exception
            MUtilities.errorhandler(ex)
        Finally
            MUtilities.logEnd(3)
        End Try
    End Function

    ''' <summary>
    ''' Appends the ModelFullName of the first nine rows to msgString, each indented by four spaces
    ''' and ending in a newline. The tenth row adds one "...." line, and later rows add nothing. For
    ''' example, 12 rows give 9 names plus the "...." line. msgString is ByRef, so the caller's
    ''' string grows.
    ''' </summary>
    Private Sub addFilesToMessageString(ByRef msgString As String, ByVal fct As IFieldCollectionTable)
        MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)
        Dim i As Integer = 0
        For Each file As IFieldCollection In fct
            If i < 9 Then
                msgString = msgString + "    " + file.getItemByName2("ModelFullName") + Environment.NewLine
            ElseIf i = 9 Then
                msgString = msgString + "     ...." + Environment.NewLine
            End If
            i += 1
        Next
        MUtilities.logEnd(10)
    End Sub

    ''' <summary>
    ''' Checks in the first document of pDocColl, plus its config file when makeConfigDoc returns
    ''' one. The whole collection is passed only to SetReadOnlyStateOpenDocs. Returns True once the
    ''' connector answered with result tables, and False on empty input, a missing template, a
    ''' cancel or an exception.
    ''' </summary>
    Friend Function checkin(ByVal pDocColl As IXPlmDocumentCollection) As Boolean
        checkin = False
        Try
            MUtilities.logStart(MethodBase.GetCurrentMethod(), 3)
            If pDocColl Is Nothing OrElse pDocColl.Count <= 0 Then
                Exit Function
            End If
            ' Item is one-based here, so Item(1) is the first document.
            Dim pDoc As IXPlmDocument = pDocColl.Item(1)
            Dim pConfigDoc As CalroTec.CXPlmDocument = MUtilities.makeConfigDoc(pDoc)
            Dim sModelFullName As String = (pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName"))
            Dim sModelCfgFullName As String = (pDoc.ParameterList.FieldCollection.getItemByName2("ModelCfgFullName"))
            ' bReadOnlyState is the value passed to SetReadOnlyState2. It is True
            ' before the request, and False for each checked-in file and on cancel, so the cancel
            ' branch passes the opposite of this first call.
            Dim bReadOnlyState As Boolean = True
            'Set the ReadonlyState to false to avoid a VBA error
            xplmSolidEdge.SetReadOnlyState2(sModelFullName, bReadOnlyState)
            ' A failure here is only logged; check-in goes on with the request.
            If Not SetReadOnlyStateOpenDocs(sModelFullName, pDocColl) Then
                MUtilities.log(2, "Error SetReadOnlyStateOpenDocs()")
            End If

            ' The config lock check only logs, and the config file is still added to the request
            ' below.
            If Not pConfigDoc Is Nothing Then
                'modelConfig is always locked during checkout!!
                If isLocked(sModelCfgFullName) Then
                    MUtilities.log(2, "Config File: (" + sModelCfgFullName + ")is locked by another process.")
                End If
            End If

            ' The request has the same parent/child shape as in doCheckout, built from the
            ' "checkinFiles" and "checkinFile" templates.
            Dim pCheckinFilesDoc As IXPlmDocument = New CXPlmDocument
            pCheckinFilesDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "checkinFiles", Nothing)
            If pCheckinFilesDoc.ParameterList Is Nothing Then
                ' Returning here leaves the read-only state in place as passed above, since only
                ' the cancel branch passes it the other way.
                Exit Function
            End If
            Dim pCheckinFileDoc As IXPlmDocument = New CXPlmDocument
            pCheckinFileDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "checkinFile", pDoc)
            If pCheckinFileDoc.ParameterList Is Nothing Then
                Exit Function
            End If

            If pCheckinFilesDoc.Children Is Nothing Then
                pCheckinFilesDoc.Children = New CXPlmDocumentCollection
            End If
            pCheckinFilesDoc.Children.Add(pCheckinFileDoc)

            'We add also the cfg file
            If Not pConfigDoc Is Nothing Then
                Dim pConfigCheckinDoc As CalroTec.IXPlmDocument = New CXPlmDocument
                pConfigCheckinDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "checkinFile", pConfigDoc)
                If pConfigCheckinDoc.ParameterList Is Nothing Then
                    Exit Function
                End If
                pCheckinFilesDoc.Children.Add(pConfigCheckinDoc)
            End If

            'The new connector is concerned, don't do connection over phenotype
            Dim pOutput As IXPlmDocument = MUtilities.pdmpConnectorInvoke(pCheckinFilesDoc, g_ContextIdentifierEnum.checkinContext)
            'Find the output table and pick up the locked files/or the reason Why checkout is not possible (canceld by user)
            pCheckinFilesDoc = Nothing

            Dim olCheckedInFiles As IFieldCollectionTable = New CFieldCollectionTable() 'checked in
            Dim olUnprocessedFiles As IFieldCollectionTable = New CFieldCollectionTable() 'not processed (aborted)
            Dim olFailedFiles As IFieldCollectionTable = New CFieldCollectionTable() 'failed
            Dim olUndoLockedFiles As IFieldCollectionTable = New CFieldCollectionTable()

            ' The failed-table name is Nothing, so tableGetValues returns Nothing for it and
            ' olFailedFiles stays the empty table created above. getOutputTables returns True when
            ' any of the other three tables has rows.
            If getOutputTables(pOutput, "Euflf_GetUnlocked", olCheckedInFiles, "Euflf_GetUnprocessed", olUnprocessedFiles, Nothing, olFailedFiles, "Euflf_GetUndoLocked", olUndoLockedFiles) Then 'If pOutput is nothing, nothing selected

                If Not olCheckedInFiles Is Nothing Then
                    Dim bReloadResult As Boolean = False
                    Dim pDocCollUnlockedFiles As New CXPlmDocumentCollection
                    'Fill IFieldCollectionTable to PXPlmDocumentCollection
                    For Each ofCheckedInFile As IFieldCollection In olCheckedInFiles
                        Dim sfilename As String = ofCheckedInFile.getItemByName2("ModelFullName")
                        ' The config file's row is compared without case and left out of the
                        ' collection, so it gets no details lookup and no read-only change.
                        If stringEqualsIgnoreCase(sfilename, sModelCfgFullName) Then 'Bug fix checkin of xxx doesn't work; 2 files were checked in
                            'if we set ModelCfgFullName readOnly = true we always get error 
                            'Method »SetReadOnly« of Object »IPropertySets« failed
                            'A configuration file is NOT checked out / locked in the vault 
                            'unless changes has been made through the »Design Tables« dialog in SE.
                            MUtilities.log(4, "Ignore the Config File: " & sfilename)
                        Else
                            MUtilities.log(4, "CheckedIn: " & sfilename)
                            ' Each other checked-in row becomes a document whose field collection
                            ' is updated from the row. This builds the collection for
                            ' getFileDetailsBulk.
                            Dim pCheckedInDoc As New CXPlmDocument
                            pCheckedInDoc.ParameterList = New CParameterList
                            pCheckedInDoc.ParameterList.FieldCollection.Update(ofCheckedInFile)
                            pDocCollUnlockedFiles.Add(pCheckedInDoc)
                        End If
                    Next
                    ' When getFileDetailsBulk returns False, no read-only state is changed, but
                    ' the tree view below is still refreshed.
                    If getFileDetailsBulk(pDocCollUnlockedFiles) Then
                        For Each pUnlockedDoc As IXPlmDocument In pDocCollUnlockedFiles
                            'bugfix: Error SetReadOnlyStateOpenDocs()	"Type mismatch"
                            If isReservedInCurrentVault(pUnlockedDoc) Then
                                bReadOnlyState = False
                                Dim filename As String = pUnlockedDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                                ' A file missing locally is only logged; the reload or flag change
                                ' below is still tried.
                                If Not System.IO.File.Exists(filename) Then
                                    MUtilities.log(1, "Missing file in local vault: " & filename)
                                End If
                                Try

                                    ' The model itself is reopened writable through reload, while
                                    ' every other file only gets SetReadOnlyState2.
                                    If stringEqualsIgnoreCase(filename, sModelFullName) Then 'IsDirty "on Demand"; no Save question
                                        If isLocked(sModelFullName) Then
                                            g_sErrorMsg = "The file (" + sModelFullName + ") is locked by another process."
                                            MUtilities.log(1, g_sErrorMsg)
                                        End If
                                        bReloadResult = reload(sModelFullName, True)
                                    Else
                                        xplmSolidEdge.SetReadOnlyState2(filename, bReadOnlyState)
                                    End If
                                Catch ex As Exception
                                    ' A failure for one file is logged with its name, and the loop
                                    ' moves on to the next document.
                                    MUtilities.log(1, filename & ControlChars.NewLine & ex.Message)
                                End Try
                            End If
                        Next
                    End If
                    If Not bReloadResult Then
                        setDataTreeListView(xplmSolidEdge.GetActiveDocument())
                    End If
                Else
                    MUtilities.log(1, "nothing selected for checkin")
                End If
            Else 'canceled by user
                MUtilities.log(1, "checkin not successfully returned (Cancel)")
                'Set the ReadonlyState to true again for the pDoc document
                bReadOnlyState = False
                Try
                    ' Any exception from restoring the flag is swallowed, and the function returns
                    ' False.
                    xplmSolidEdge.SetReadOnlyState2(sModelFullName, bReadOnlyState)
                Catch ex As Exception
                End Try
                Exit Function
            End If
            checkin = True
        Catch ex As Exception
            MUtilities.errorhandler(ex)
        Finally
            MUtilities.logEnd(3)
        End Try
    End Function

    ''' <summary>
    ''' Undoes the check-out of pDoc's model. It re-fetches the files the vault reports back into
    ''' the local cache, then reloads or refreshes the active document. Returns False for Nothing
    ''' input, a model outside the vault, a failed connect, a missing template, a cancel or an
    ''' exception.
    ''' </summary>
    Friend Function undoCheckOut(ByVal pDoc As IXPlmDocument) As Boolean
        undoCheckOut = False
        Try
            Dim sModelFullName As String = String.Empty
            MUtilities.logStart(MethodBase.GetCurrentMethod(), 2)
            If Not pDoc Is Nothing Then
                sModelFullName = pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                If Not modelInVault(sModelFullName) Then
                    MUtilities.log(2, "Open of (" + sModelFullName + ") from outside SW PDM")
                    Exit Function
                End If
                'The new connector is concerned, don't do mapping over phenotype
                If Not MUtilities.connect(sModelFullName) Then
                    MUtilities.log(2, "Connect(" + sModelFullName + ") fails")
                    Exit Function
                End If
                'Set the ReadonlyState to false to avoid a VBA error
                'Each write action in VBA applicated to the document will spring back with the COMException in VBA-Code
                Dim bReadOnlyState As Boolean = True
                Try
                    ' Exceptions from setting the flag are ignored, so the undo request is still
                    ' sent.
                    xplmSolidEdge.SetReadOnlyState2(sModelFullName, bReadOnlyState)
                Catch ex As Exception
                End Try

                Dim pUndoCheckoutFilesDoc As CalroTec.IXPlmDocument
                pUndoCheckoutFilesDoc = New CalroTec.CXPlmDocument
                ' The request has the same parent/child shape as the other operations, built from
                ' the "undoCheckoutFiles" and "undoCheckoutFile" templates.
                pUndoCheckoutFilesDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "undoCheckoutFiles", Nothing)
                If pUndoCheckoutFilesDoc.ParameterList Is Nothing Then
                    undoCheckOut = False
                    Exit Function
                End If

                Dim pUndoCheckoutDoc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
                pUndoCheckoutDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "undoCheckoutFile", pDoc)
                If pUndoCheckoutDoc.ParameterList Is Nothing Then
                    MUtilities.log(2, "undoCheckoutFile is not available")
                    undoCheckOut = False
                    Exit Function
                End If

                If pUndoCheckoutFilesDoc.Children Is Nothing Then
                    pUndoCheckoutFilesDoc.Children = New CXPlmDocumentCollection
                End If
                pUndoCheckoutFilesDoc.Children.Add(pUndoCheckoutDoc)

                Dim pOutput As CalroTec.IXPlmDocument
                pOutput = MUtilities.pdmpConnectorInvoke(pUndoCheckoutFilesDoc, g_ContextIdentifierEnum.undoCheckoutContext)
                pUndoCheckoutFilesDoc = Nothing
                ' The first child's parameter list is logged at level 5 only when the output has
                ' at least one child.
                If Not pOutput Is Nothing AndAlso Not pOutput.Children Is Nothing AndAlso pOutput.Children.Count > 0 Then
                    MUtilities.log(5, "undoCheckoutFile result:", pOutput.Children(1).ParameterList, True)
                End If
                Dim olLockedFiles As IFieldCollectionTable = New CFieldCollectionTable()
                Dim olUnprocessedFiles As IFieldCollectionTable = New CFieldCollectionTable()
                Dim olFailedFiles As IFieldCollectionTable = New CFieldCollectionTable()
                Dim olUnLockedFiles As IFieldCollectionTable = New CFieldCollectionTable()
                ' Here the primary table is Euflf_GetUndoLocked and the alternate is
                ' Euflf_GetUnLocked. Failed rows are never read because their table name is
                ' Nothing.
                If getOutputTables(pOutput, "Euflf_GetUndoLocked", olLockedFiles, "Euflf_GetUnprocessed", olUnprocessedFiles, Nothing, olFailedFiles, "Euflf_GetUnLocked", olUnLockedFiles) Then 'If pOutput is nothing, nothing selected
                    Dim bNeedReload As Boolean = False
                    Dim dicLocalMissingFiles As Dictionary(Of String, IXPlmDocument) = Nothing
                    ' Every undo-locked row goes into the dictionary whether or not its file
                    ' exists; existence only decides bNeedReload.
                    For Each ofFile As IFieldCollection In olLockedFiles
                        Dim sFilePath As String = ofFile.getItemByName2("ModelFullName")
                        If File.Exists(sFilePath) = False Then
                            bNeedReload = True
                        End If
                        'files might possibly be dependent
                        MUtilities.log(5, "Missing file:" & sFilePath)
                        If dicLocalMissingFiles Is Nothing Then
                            dicLocalMissingFiles = New Dictionary(Of String, IXPlmDocument)
                        End If
                        Dim pDocument As CalroTec.IXPlmDocument = New CXPlmDocument
                        pDocument.ParameterList = New CParameterList
                        pDocument.ParameterList.FieldCollection = ofFile
                        ' The key is the path as returned, with the dictionary's default
                        ' case-sensitive comparison. "A.par" and "a.par" are both kept, while an
                        ' exact repeat keeps only its first row.
                        If Not dicLocalMissingFiles.ContainsKey(sFilePath) Then
                            dicLocalMissingFiles.Add(sFilePath, pDocument)
                        End If
                    Next
                    If Not dicLocalMissingFiles Is Nothing AndAlso dicLocalMissingFiles.Count > 0 Then
                        Dim pLocalCacheDoc As CalroTec.IXPlmDocument = New CXPlmDocument
                        pLocalCacheDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getFilesInLocalCache", Nothing)
                        ' When every returned file already exists locally, ShowDlg is set to
                        ' "false"; otherwise the template's own ShowDlg value is used.
                        If Not bNeedReload Then
                            pLocalCacheDoc.ParameterList.FieldCollection.getItemByName("ShowDlg").Value = "false"
                        End If
                        For Each kvp As KeyValuePair(Of String, IXPlmDocument) In dicLocalMissingFiles
                            Dim pChildDoc As CalroTec.IXPlmDocument = New CXPlmDocument
                            ' Each child is filled from one stored row through the
                            ' "getFileInLocalCache" template.
                            pChildDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getFileInLocalCache", kvp.Value)
                            If pLocalCacheDoc.Children Is Nothing Then
                                pLocalCacheDoc.Children = New CXPlmDocumentCollection
                            End If
                            pLocalCacheDoc.Children.Add(pChildDoc)
                        Next
                        ' This call goes straight to pdmpConnector.InvokeMethod, and its result is
                        ' not checked.
                        pdmpConnector.InvokeMethod(pLocalCacheDoc)
                    End If
                    ' When the undone model is the active document, it is reopened without making
                    ' it writable.
                    If stringEqualsIgnoreCase(sModelFullName, xplmSolidEdge.GetFullName(xplmSolidEdge.GetActiveDocument())) Then
                        reload(sModelFullName, False)
                    Else
                        If xplmSolidEdge.IsDirty(xplmSolidEdge.GetActiveDocument()) Then
                            ' A dirty active document that is not the undone model is closed and
                            ' reopened through bForceReload. The tree view is refreshed in either
                            ' case.
                            reload(sModelFullName, False, True)
                        End If
                        setDataTreeListView(xplmSolidEdge.GetActiveDocument())
                    End If
                Else
                    MUtilities.log(1, "undo checkout not successfully returned (Cancel)")
                    'Set the ReadonlyState to true again for the pDoc document
                    bReadOnlyState = False
                    ' Unlike the check-in cancel path, this call has no own Try, so a failure
                    ' reaches the outer errorhandler and the function still returns False.
                    xplmSolidEdge.SetReadOnlyState2(sModelFullName, bReadOnlyState)
                    Exit Function
                End If

                undoCheckOut = True
            Else
                MUtilities.log(2, "Active doc is nothing")
            End If
        Catch ex As Exception
            MUtilities.errorhandler(ex)
        Finally
            MUtilities.logEnd(2)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when a row of Egflf_GetLocked in pOutput's first child matches modelFullName,
    ''' ignoring case. pOutput must have a first child with a parameter list, since nothing here
    ''' checks for Nothing.
    ''' </summary>
    Public Function objectWasCheckedOut(ByVal pOutput As IXPlmDocument, ByVal modelFullName As String) As Boolean
        MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)
        Dim resultLockedFiles As IFieldCollectionTable
        resultLockedFiles = tableGetValues("Egflf_GetLocked", pOutput.Children(1).ParameterList)
        ' tableGetValues returns Nothing for a missing or empty table, which yields False.
        If Not resultLockedFiles Is Nothing Then 'success 
            Dim rowModelFullName As String
            For Each ofFile As IFieldCollection In resultLockedFiles
                rowModelFullName = ofFile.getItemByName2("ModelFullName")
                If stringEqualsIgnoreCase(modelFullName, rowModelFullName) Then
                    MUtilities.log(10, "Object was checked out")
                    MUtilities.logEnd(10)
                    Return True
                End If
            Next
        End If
        MUtilities.log(10, "Object NOT checked out")
        MUtilities.logEnd(10)
        Return False
    End Function

    ''' <summary>
    ''' Treats a file as locked when it cannot be opened for read/write with no sharing. A file that
    ''' does not exist returns False.
    ''' </summary>
    Friend Function isLocked(ByRef filename As String) As Boolean
        isLocked = False
        Try
            If System.IO.File.Exists(filename) Then
                ' The stream is opened and closed at once. Any failure, such as another process
                ' holding the file or a read-only attribute that makes ReadWrite access fail,
                ' lands in the Catch and returns True.
                Using fs As New FileStream(filename, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                End Using
            End If
        Catch e As Exception
            MUtilities.log(10, e)
            isLocked = True
        End Try
    End Function

    ''' <summary>
    ''' Copies up to four named result tables from pOutput's first child into the caller's tables.
    ''' It returns True when at least one named table has rows, and False when pOutput or its first
    ''' child's parameter list is Nothing.
    ''' </summary>
    Private Function getOutputTables(ByVal pOutput As IXPlmDocument, ByVal tableNameOK As String, ByRef fieldCollectionTableOK As IFieldCollectionTable, ByVal tableNameUnprocessed As String, ByRef fieldCollectionTableUnprocessed As IFieldCollectionTable, ByVal tableNameFailed As String, ByRef fieldCollectionTableFailed As IFieldCollectionTable, ByVal tableNameAlternate As String, ByRef fieldCollectionTableAlternate As IFieldCollectionTable) As Boolean
        'only one vault in SolidEdge
        'See XPLMSE.txt
        'Out put list (here directly the ParameterList without Document!)
        '<rowAllowGetFiles> 
        '<rowAllowGetVersionedFiles>
        '<rowGetCheckedInFiles>
        '<rowGetFailedCheckedInFiles>
        ' "RetrievedFiles" 
        'Case UndoCheckOut if in the file system for example NewModel.par is canceled; the new model is already in the file system and so retrieved
        MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 7)
        Dim bOutputOK As Boolean = False
        If Not pOutput Is Nothing AndAlso _
            Not pOutput.Children Is Nothing AndAlso _
            Not pOutput.Children(1) Is Nothing AndAlso _
            Not pOutput.Children(1).ParameterList Is Nothing Then

            If doPerformanceMeasurement Then
                Dim watchOutputTables As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew
            End If

            ' The OK table is merged into the caller's object with Update, so that reference is
            ' kept. The other three are replaced by clones only when their table has rows.
            Dim resultOK As IFieldCollectionTable = tableGetValues(tableNameOK, _
                pOutput.Children(1).ParameterList)
            If Not resultOK Is Nothing Then
                MUtilities.log(7, "Result: " & tableNameOK & " # = " & (resultOK.Count))
                fieldCollectionTableOK.Update(resultOK)
            End If
            Dim resultUnprocessed As IFieldCollectionTable = tableGetValues(tableNameUnprocessed, _
                       pOutput.Children(1).ParameterList)
            If Not resultUnprocessed Is Nothing Then
                MUtilities.log(7, "Result: " & tableNameUnprocessed & " # = " & (resultUnprocessed.Count))
                fieldCollectionTableUnprocessed = resultUnprocessed.clone()
            End If
            Dim resultFailed As IFieldCollectionTable = tableGetValues(tableNameFailed, _
                pOutput.Children(1).ParameterList)
            If Not resultFailed Is Nothing Then
                MUtilities.log(7, "Result: " & tableNameFailed & " # = " & (resultFailed.Count))
                fieldCollectionTableFailed = resultFailed.clone()
            End If
            Dim resultAlternate As IFieldCollectionTable = tableGetValues(tableNameAlternate, _
                pOutput.Children(1).ParameterList)
            If Not resultAlternate Is Nothing Then
                MUtilities.log(7, "Result:" & tableNameAlternate & " # = " & (resultAlternate.Count))
                fieldCollectionTableAlternate = resultAlternate.clone()
            End If
            ' Any non-empty table makes the result True. For example, a run with only unprocessed
            ' rows returns True with an empty OK table, which is why checkout also tests the
            ' locked count.
            bOutputOK = (Not resultOK Is Nothing) Or (Not resultUnprocessed Is Nothing) Or (Not resultFailed Is Nothing) Or (Not resultAlternate Is Nothing)
        End If
        MUtilities.logEnd(7)

        Return bOutputOK
    End Function

    ''' <summary>
    ''' Returns the rows of the named table, or Nothing for an empty or Nothing name, a missing
    ''' table, or a table with zero rows. Callers therefore treat an empty table the same as an
    ''' absent one.
    ''' </summary>
    Private Function tableGetValues(ByVal tableName As String, _
            ByVal pParameterList As IParameterList) As IFieldCollectionTable
        MUtilities.logStart(MethodBase.GetCurrentMethod(), 10)
        'classify the result [Egflf_GetUnlockedFiles ]
        If Not String.IsNullOrEmpty(tableName) Then
            Dim tbl As ITable = pParameterList.getTable(tableName)
            If Not tbl Is Nothing AndAlso _
                Not tbl.FieldCollectionTable Is Nothing AndAlso _
                tbl.FieldCollectionTable.Count > 0 Then
                MUtilities.logEnd(10)
                Return tbl.FieldCollectionTable
            End If
        End If
        MUtilities.logEnd(10)
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps each row by its upper-cased ModelFullName. Two rows whose paths differ only in case
    ''' share one key, so Dictionary.Add throws ArgumentException on the second.
    ''' </summary>
    Private Function fillProcessedDictionary(ByVal fct As IFieldCollectionTable) As Dictionary(Of String, IFieldCollection)
        fillProcessedDictionary = New Dictionary(Of String, IFieldCollection)
        For Each rowFields As IFieldCollection In fct
            Dim upperModelFullName As String = rowFields.getItemByName2("ModelFullName").ToUpper
            fillProcessedDictionary.Add(upperModelFullName, rowFields)
        Next
    End Function

    ''' <summary>
    ''' Wraps iRoot in a one-item collection so getFileDetails can fill its details, then asks
    ''' MUtilities.isCheckedOut about the same root. A failed lookup or an exception returns False.
    ''' </summary>
    Friend Function isCheckedOut(iRoot As IXPlmDocument) As Boolean
        isCheckedOut = False
        Try
            Dim pDocColl As New CXPlmDocumentCollection
            pDocColl.Add(iRoot)
            If Not getFileDetails(pDocColl) Then
                MUtilities.log(2, "getFileDetails() failed")
                Exit Function
            Else
                isCheckedOut = MUtilities.isCheckedOut(iRoot)
            End If
        Catch ex As Exception
            MUtilities.errorhandler(ex)
        End Try
    End Function

End Module
