' Lets the user fetch a chosen or the latest version of vault documents through the PDMP
' connector, then reloads the Inventor documents from disk. Both public functions make the same
' round trip. They take documents from the add-in selection or the Inventor selection and wrap XML
' parameter lists in a head document with one child. InvokeMethod then reads the version's items,
' and the user is asked about items that have no local version. The edited item table goes back in
' a second call, and the reload happens only if that call was not canceled. showCustomMessageBox
' supplies the per-item prompt and its 'for all' choice.
Imports System.Reflection
Imports CalroTec
Imports com.fenratra.BelteDor.UserControls
Imports PDMPInventorScriptengine.MUtilities

Module MHistory

    ''' <summary>
    ''' get specific versions of documents
    ''' </summary>
    ''' <returns></returns>
    Function getVersion() As Boolean
        ' The Finally block pairs logStart with logEnd, so logEnd also runs on each early Return
        ' False and when an exception is rethrown.
        Try
            ' Stays False unless the whole sequence, including the final write-back, completes;
            ' every bail-out path before that leaves it False.
            Dim Result As Boolean = False

            logStart(MethodBase.GetCurrentMethod, LOGLEVELS.LOGPROC) 'save active method


            ' When the vault check fails nothing else is done and the method falls through to
            ' return False.
            If isDocumentInVault1(Nothing) = True Then

                Dim pSelectedDocs As IXPlmDocumentCollection
                Dim selDoc As IXPlmDocument = getSelection(inventorConnector.GetAddInObject("XPlmInventorAddin.CXPlmAddin"))

                ' A failed connection ends the method with False before any document work is done.
                If connect("") = False Then
                    Return False
                End If


                Dim headDocument As IXPlmDocument
                Dim childDocument As IXPlmDocument

                ' The add-in selection takes priority: when it has child documents those are used,
                ' otherwise the models selected in Inventor are taken.
                If (Not selDoc Is Nothing AndAlso
                    Not selDoc.Children Is Nothing AndAlso
                    selDoc.Children.Count > 0) Then
                    pSelectedDocs = selDoc.Children
                Else
                    pSelectedDocs = getSelectedModels_Inventor()
                End If

                If (Not pSelectedDocs Is Nothing AndAlso
                    pSelectedDocs.Count > 0) Then

                    Dim boolApplyForAll As Boolean = False  ' because when the canceled-CheckBox is set the history will stop
                    Dim boolGetAgain As Boolean = False

                    ' The head carries the 'showHistories' parameters with no source document; its
                    ' single child carries 'showHistory' built from the selected document, and
                    ' InvokeMethod returns the version the user picked.
                    headDocument = New CXPlmDocument

                    headDocument.ParameterList = getXMLParameterList("showHistories", Nothing)

                    If (headDocument.ParameterList Is Nothing) Then
                        Return False
                    End If

                    log(LOGLEVELS.LOGMEDIUM, "HEADDOCUMENT", headDocument)

                    ' Collections are indexed from 1, so this is the first selected document;
                    ' further selected documents are not handled by this function.
                    Dim pDocToGetHistory As IXPlmDocument = pSelectedDocs.Item(1)
                    Dim fieldFullName As String = pDocToGetHistory.ParameterList.FieldCollection.getItemByName2("ModelFullName")

                    childDocument = New CXPlmDocument
                    childDocument.ParameterList = getXMLParameterList("showHistory", pDocToGetHistory)

                    If (childDocument.ParameterList Is Nothing) Then
                        Return False
                    End If

                    log(LOGLEVELS.LOGMEDIUM, "CHILDDOCUMENT", childDocument)

                    headDocument.Children = New CXPlmDocumentCollection
                    headDocument.Children.Add(childDocument)

                    Dim returnDoc As IXPlmDocument = pdmpConnector.InvokeMethod(headDocument)

                    log(LOGLEVELS.LOGMEDIUM, "OUTPUT", returnDoc)


                    Dim fieldVersion As IField
                    ' The chosen version is read from the reply's first child; when that child has
                    ' no 'Version' field nothing is fetched and the method returns False.
                    fieldVersion = returnDoc.Children.Item(1).ParameterList.FieldCollection.getItemByName("Version")
                    If fieldVersion IsNot Nothing Then

                        log(LOGLEVELS.LOGMEDIUM, "Version (" & fieldVersion.toString & ") was selected")

                        Dim hWndParent As IXPlmDocument
                        ' The parent window document is obtained once and reused as the source for
                        ' both the get and the set request heads.
                        hWndParent = getParentWindowHandleDoc()

                        ' The chosen version is written into the selected document before the
                        ' 'getVersion' parameter lists are built from that document, both for this
                        ' request and for the later write-back.
                        pDocToGetHistory.ParameterList.FieldCollection.Update2(fieldVersion)

                        ' First round trip: 'getVersionsContent' returns one child per item, each
                        ' described by its Edmrip_ fields.
                        Dim getContentHead As IXPlmDocument = New CXPlmDocument
                        getContentHead.ParameterList = getXMLParameterList("getVersionsContent", hWndParent)

                        If (getContentHead.ParameterList Is Nothing) Then
                            Return False
                        End If

                        log(LOGLEVELS.LOGMEDIUM, "HEADDOCUMENT for 'getVersionsContent'", getContentHead)

                        childDocument = New CXPlmDocument
                        childDocument.ParameterList = getXMLParameterList("getVersion", pDocToGetHistory)

                        If (childDocument.ParameterList Is Nothing) Then
                            Return False
                        End If

                        ' Children is created only when absent, so the child is added to whatever
                        ' collection the head already has.
                        If getContentHead.Children Is Nothing Then
                            getContentHead.Children = New CXPlmDocumentCollection
                        End If

                        getContentHead.Children.Add(childDocument)

                        log(LOGLEVELS.LOGMEDIUM, "CHILDDOCUMENT for 'getVersionsContent'", childDocument)

                        Dim getContentResult As IXPlmDocument = pdmpConnector.InvokeMethod(getContentHead)

                        ' A missing or empty reply skips the write-back and leaves Result False.
                        If Not getContentResult Is Nothing AndAlso
                            Not getContentResult.Children Is Nothing AndAlso
                                getContentResult.Children.Count > 0 Then

                            ' versions are known
                            Dim pTable As ITable = Nothing

                            ' Every returned item goes into the outgoing table, whether or not the
                            ' user was prompted for it.
                            For Each child As IXPlmDocument In getContentResult.Children

                                Dim strFileName As String = child.ParameterList.FieldCollection.getItemByName2("Edmrip_FileName")
                                Dim strFoundPath As String = child.ParameterList.FieldCollection.getItemByName2("Edmrip_FoundPath")
                                ' For example a FoundPath of folder A and a FileName of b.ipt give
                                ' A\b.ipt, which is inserted into the prompt text.
                                Dim pathName As String = $"{strFoundPath}\{strFileName}"
                                Dim versionLocal As String = child.ParameterList.FieldCollection.getItemByName2("Edmrip_VersionLocal")
                                Dim versionAttached As String = child.ParameterList.FieldCollection.getItemByName2("Edmrip_VersionAttached")


                                ' Only items flagged for getting whose local version is '-1'
                                ' prompt the user; because of ToLower, 'True' and 'TRUE' also
                                ' match the flag, but the version must be exactly '-1'.
                                If child.ParameterList.FieldCollection.getItemByName2("Edmrip_CheckGet").ToLower() = "true" AndAlso
                                    versionLocal = "-1" Then

                                    Dim msg As String = String.Format(app.GetMessage("PDMP0122"), pathName)
                                    ' Once the user ticks 'for all', boolApplyForAll turns True
                                    ' and later items reuse the last boolGetAgain without a
                                    ' prompt; e.g. answering No with the box ticked clears
                                    ' CheckGet on every later matching item.
                                    If boolApplyForAll = False Then
                                        boolGetAgain = showCustomMessageBox(msg, boolApplyForAll)
                                    End If

                                    ' Declining sets the item's Edmrip_CheckGet to False in the
                                    ' field collection that is about to be added to the table, so
                                    ' the write-back carries the refusal; accepting leaves the
                                    ' field as received.
                                    If boolGetAgain = False Then
                                        child.ParameterList.FieldCollection.getItemByName("Edmrip_CheckGet").Value = boolGetAgain
                                    End If

                                End If


                                ' The table is created lazily under the name IEdmRefItems; since
                                ' the loop only runs with at least one child, it is set by the
                                ' time it is attached below.
                                If pTable Is Nothing Then
                                    pTable = New CTable
                                    pTable.Name = "IEdmRefItems"
                                End If

                                pTable.FieldCollectionTable.Add(child.ParameterList.FieldCollection)

                            Next

                            ' Second round trip: 'setVersionsContent' sends a new 'getVersion'
                            ' child that carries the edited item table.
                            Dim setContentHead As IXPlmDocument = New CXPlmDocument
                            setContentHead.ParameterList = getXMLParameterList("setVersionsContent", hWndParent)

                            If (setContentHead.ParameterList Is Nothing) Then
                                Return False
                            End If

                            log(LOGLEVELS.LOGMEDIUM, "HEADDOCUMENT for 'setVersionsContent'", setContentHead)

                            childDocument = New CXPlmDocument
                            childDocument.ParameterList = getXMLParameterList("getVersion", pDocToGetHistory)

                            If (childDocument.ParameterList Is Nothing) Then
                                Return False
                            End If
                            If Not pTable Is Nothing Then
                                childDocument.ParameterList.TableCollection.Add(pTable)
                            End If

                            log(LOGLEVELS.LOGMEDIUM, "CHILDDOCUMENT for 'setVersionsContent'", childDocument)

                            setContentHead.Children = New CXPlmDocumentCollection
                            setContentHead.Children.Add(childDocument)
                            Dim setContentResult As IXPlmDocument = pdmpConnector.InvokeMethod(setContentHead)

                            ' Success needs a reply with a parameter list whose first child's
                            ' Egflf_GetRetrieved table isInvokeCanceled does not report as
                            ' canceled; only then is the model reloaded and Result set.
                            If Not setContentResult Is Nothing AndAlso
                                Not setContentResult.ParameterList Is Nothing AndAlso
                                Not isInvokeCanceled(setContentResult.Children.Item(1).ParameterList.TableCollection.getItemByName("Egflf_GetRetrieved")) Then

                                log(LOGLEVELS.LOGMEDIUM, "OUTPUT", getContentResult)

                                ' getContentResult was already checked to have children, so
                                ' the reload runs whenever its first child has a parameter list.
                                If Not getContentResult.Children Is Nothing AndAlso
                                        Not getContentResult.Children.Item(1) Is Nothing AndAlso
                                        Not getContentResult.Children.Item(1).ParameterList Is Nothing Then

                                    'All Dokuemnts updaten
                                    ReloadDocumentsFromDisk()
                                    log(LOGLEVELS.LOGMEDIUM, "model was complete reloaded and workspace was updated")

                                End If


                                Result = True

                            End If

                        End If

                    End If

                End If


            End If

            Return Result

        Catch ex As Exception
            log(LOGLEVELS.LOGPROC, ex)
            ' Exceptions are logged at procedure level and rethrown unchanged, so callers see the
            ' original error.
            Throw
        Finally
            logEnd(LOGLEVELS.LOGPROC)
        End Try
    End Function


    ''' <summary>
    '''get Latest Version of a document and store it to pdmp index
    ''' </summary>
    ''' <returns></returns>
    Function getLatestVersion() As Boolean
        Try
            Dim Result As Boolean = False

            logStart(MethodBase.GetCurrentMethod, LOGLEVELS.LOGPROC) 'save active method

            ' Same entry checks as getVersion: vault check, connection, then add-in children
            ' before the models selected in Inventor.
            If isDocumentInVault1(Nothing) = True Then


                Dim pSelectedDocs As IXPlmDocumentCollection
                Dim selDoc As IXPlmDocument = getSelection(inventorConnector.GetAddInObject("XPlmInventorAddin.CXPlmAddin"))

                If connect("") = False Then
                    Return False
                End If

                Dim childDocument As IXPlmDocument

                If (Not selDoc Is Nothing AndAlso
                    Not selDoc.Children Is Nothing AndAlso
                    selDoc.Children.Count > 0) Then
                    pSelectedDocs = selDoc.Children
                Else
                    pSelectedDocs = getSelectedModels_Inventor()
                End If

                If (Not pSelectedDocs Is Nothing AndAlso
                     pSelectedDocs.Count > 0) Then


                    ' Declared outside the document loop, so a 'for all' answer given for one
                    ' document also applies to items of the documents that follow.
                    Dim boolApplyForAll As Boolean = False  ' because when the canceled-CheckBox is set the history will stop
                    Dim boolGetAgain As Boolean = False

                    ' The bulk details supply the mlLocalVersion and mlLatestVersion fields
                    ' compared below; a Nothing result ends the method with False.
                    Dim pDocs As IXPlmDocumentCollection = getFileDetails_Bulk(pSelectedDocs)
                    If pDocs Is Nothing Then Return Result


                    For Each pDocToGetHistory As IXPlmDocument In pDocs

                        Dim fieldLocalVersion As IField = pDocToGetHistory.ParameterList.FieldCollection.getItemByName("mlLocalVersion")
                        Dim fieldLatestVersion As IField = pDocToGetHistory.ParameterList.FieldCollection.getItemByName("mlLatestVersion")

                        log(LOGLEVELS.LOGMEDIUM, "locale version :" & fieldLocalVersion?.toString)
                        log(LOGLEVELS.LOGMEDIUM, "latest version :" & fieldLatestVersion?.toString)

                        ' Documents lacking either version field are skipped without a log entry
                        ' beyond the two lines above.
                        If (Not fieldLocalVersion Is Nothing AndAlso
                            Not fieldLatestVersion Is Nothing) Then

                            ' Example: local 3 and latest 5 differ, so version 5 is requested;
                            ' equal values only log that the latest version is loaded and nothing
                            ' is fetched for that document.
                            If (Not fieldLocalVersion.Value = fieldLatestVersion.Value) Then

                                Dim hWndParent As IXPlmDocument
                                hWndParent = getParentWindowHandleDoc()

                                Dim fieldVersion As IField
                                ' A new 'Version' field holding the latest version is written into
                                ' the document, taking the place of the pick that getVersion
                                ' obtains from the history dialog.
                                fieldVersion = New CField
                                fieldVersion.Name = "Version"
                                fieldVersion.Value = fieldLatestVersion.Value
                                pDocToGetHistory.ParameterList.FieldCollection.Update2(fieldVersion)

                                ' Unlike getVersion, head and child documents are rebuilt for each
                                ' outdated document, so each one gets its own get and set round
                                ' trips.
                                Dim getContentHead As IXPlmDocument = New CXPlmDocument
                                getContentHead.ParameterList = getXMLParameterList("getLatestVersionsContent", hWndParent)

                                ' Any Return False inside the loop ends the whole method, leaving
                                ' the remaining documents unprocessed even if earlier ones already
                                ' succeeded.
                                If (getContentHead.ParameterList Is Nothing) Then
                                    Return False
                                End If

                                log(LOGLEVELS.LOGMEDIUM, "HEADDOCUMENT for 'getLatestVersionsContent'", getContentHead)

                                childDocument = New CXPlmDocument
                                childDocument.ParameterList = getXMLParameterList("getVersion", pDocToGetHistory)

                                If (childDocument.ParameterList Is Nothing) Then
                                    Return False
                                End If
                                If getContentHead.Children Is Nothing Then
                                    getContentHead.Children = New CXPlmDocumentCollection
                                End If

                                getContentHead.Children.Add(childDocument)

                                log(LOGLEVELS.LOGMEDIUM, "CHILDDOCUMENT3 for 'getLatestVersionsContent'", childDocument)

                                Dim getContentResult As IXPlmDocument = pdmpConnector.InvokeMethod(getContentHead)

                                log(LOGLEVELS.LOGMEDIUM, "OUTPUT1", getContentResult)

                                If Not getContentResult Is Nothing AndAlso
                                    Not getContentResult.Children Is Nothing AndAlso
                                        getContentResult.Children.Count > 0 Then

                                    ' versions are known
                                    Dim pTable As ITable = Nothing

                                    ' Same item handling as in getVersion: each returned item is
                                    ' added to the table, and items without a prompt keep CheckGet
                                    ' as received.
                                    For Each child As IXPlmDocument In getContentResult.Children

                                        Dim strFileName As String = child.ParameterList.FieldCollection.getItemByName2("Edmrip_FileName")
                                        Dim strFoundPath As String = child.ParameterList.FieldCollection.getItemByName2("Edmrip_FoundPath")
                                        Dim pathName As String = $"{strFoundPath}\{strFileName}"
                                        Dim versionLocal As String = child.ParameterList.FieldCollection.getItemByName2("Edmrip_VersionLocal")

                                        If child.ParameterList.FieldCollection.getItemByName2("Edmrip_CheckGet").ToLower() = "true" AndAlso
                                            versionLocal = "-1" Then

                                            Dim msg As String = String.Format(app.GetMessage("PDMP0122"), pathName)
                                            log(LOGLEVELS.LOGMEDIUM, $"changes for {pathName} necessary")

                                            If boolApplyForAll = False Then
                                                boolGetAgain = showCustomMessageBox(msg, boolApplyForAll)
                                                log(LOGLEVELS.LOGMEDIUM, $"user confirmation for decision = {boolGetAgain} and applyForAll = {boolApplyForAll}")
                                            End If

                                            If boolGetAgain = False Then
                                                child.ParameterList.FieldCollection.getItemByName("Edmrip_CheckGet").Value = boolGetAgain
                                            End If

                                        End If


                                        If pTable Is Nothing Then
                                            pTable = New CTable
                                            pTable.Name = "IEdmRefItems"
                                        End If

                                        pTable.FieldCollectionTable.Add(child.ParameterList.FieldCollection)

                                    Next

                                    Dim setContentHead As IXPlmDocument = New CXPlmDocument
                                    setContentHead.ParameterList = getXMLParameterList("setLatestVersionsContent", hWndParent)

                                    If (setContentHead.ParameterList Is Nothing) Then
                                        Return False
                                    End If

                                    log(LOGLEVELS.LOGMEDIUM, "HEADDOCUMENT for 'setLatestVersionsContent'", setContentHead)

                                    childDocument = New CXPlmDocument
                                    childDocument.ParameterList = getXMLParameterList("getVersion", pDocToGetHistory)

                                    If (childDocument.ParameterList Is Nothing) Then
                                        Return False
                                    End If
                                    If Not pTable Is Nothing Then
                                        childDocument.ParameterList.TableCollection.Add(pTable)
                                    End If

                                    log(LOGLEVELS.LOGMEDIUM, "CHILDDOCUMENT for 'setLatestVersionsContent' was set")

                                    setContentHead.Children = New CXPlmDocumentCollection
                                    setContentHead.Children.Add(childDocument)
                                    Dim setContentResult As IXPlmDocument = pdmpConnector.InvokeMethod(setContentHead)

                                    ' Result turns True once any document's write-back passes the
                                    ' cancel check; a later document that fails does not reset it.
                                    If Not setContentResult Is Nothing AndAlso
                                        Not setContentResult.ParameterList Is Nothing AndAlso
                                        Not isInvokeCanceled(setContentResult.Children.Item(1).ParameterList.TableCollection.getItemByName("Egflf_GetRetrieved")) Then

                                        log(LOGLEVELS.LOGMEDIUM, "OUTPUT", getContentResult)

                                        ' The reload runs after each successful document, so
                                        ' several outdated documents lead to several reloads.
                                        If Not getContentResult.Children Is Nothing AndAlso
                                                Not getContentResult.Children.Item(1) Is Nothing AndAlso
                                                Not getContentResult.Children.Item(1).ParameterList Is Nothing Then

                                            'All Dokuemnts updaten
                                            ReloadDocumentsFromDisk()
                                            log(LOGLEVELS.LOGMEDIUM, "model was complete reloaded and workspace was updated")

                                        End If


                                        Result = True

                                    End If

                                End If


                            Else
                                log(LOGLEVELS.LOGMEDIUM, "latest version loaded is :" & fieldLatestVersion.toString)
                            End If

                        End If

                    Next

                End If

            End If

            Return Result

        Catch ex As Exception
            log(LOGLEVELS.LOGPROC, ex)
            Throw
        Finally
            logEnd(LOGLEVELS.LOGPROC)
        End Try
    End Function

    ''' <summary>
    ''' Shows a message box titled by message PDMP0023 with an 'ApplyForAll' check box labelled 'for
    ''' all'; the tick state comes back through the ByRef argument and the function result is the
    ''' dictionary's IsOK entry. Item throws if either key is missing from the returned dictionary.
    ''' </summary>
    Private Function showCustomMessageBox(ByRef strMessage As String, ByRef boolApplyForAll As Boolean) As Boolean
        Try

            Dim strTitle As String = utilities.GetMessage("PDMP0023")

            Dim lstOptionalCheckBox As Dictionary(Of String, String) = New Dictionary(Of String, String)
            lstOptionalCheckBox.Add("ApplyForAll", "for all")

            Dim result As Dictionary(Of String, Boolean) = XPlmMessageBox.Show(strMessage, strTitle, True, lstOptionalCheckBox, 0, IntPtr.Zero)

            Dim boolAnswer As Boolean = result.Item("IsOK")
            boolApplyForAll = result.Item("ApplyForAll")

            Return boolAnswer
        Catch ex As Exception
            Throw
        End Try
    End Function

End Module
