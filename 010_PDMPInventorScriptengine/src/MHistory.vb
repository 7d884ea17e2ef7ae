Imports System.Reflection
Imports CalroTec
Imports com.fenratra.BelteDor.UserControls
Imports PDMPInventorScriptengine.MUtilities

''' <summary>
''' Each command here sends a head document with one child through pdmpConnector.InvokeMethod, edits
''' the rows that come back, sends them again, and reloads the models from disk only after that
''' second round trip succeeds.
''' </summary>
Module MHistory

    ''' <summary>
    ''' get specific versions of documents
    ''' </summary>
    ''' <returns></returns>
    Function getVersion() As Boolean
        Try
            Dim Result As Boolean = False

            logStart(MethodBase.GetCurrentMethod, 2) 'save active method


            ' Outside the vault nothing is done and the result stays False.
            If isDocumentInVault1(Nothing) = True Then

                Dim pSelectedDocs As IXPlmDocumentCollection
                Dim pDocInvActive As IXPlmDocument = getSelection(inventorConnector.GetAddInObject("XPlmInventorAddin.CXPlmAddin"))

                If connect("") = False Then
                    Return False
                End If


                Dim headDocument As IXPlmDocument
                Dim childDocument As IXPlmDocument

                ' A selected item with children stands for its children. Otherwise the models
                ' selected in Inventor are used.
                If (Not pDocInvActive Is Nothing AndAlso
                    Not pDocInvActive.Children Is Nothing AndAlso
                    pDocInvActive.Children.Count > 0) Then
                    pSelectedDocs = pDocInvActive.Children
                Else
                    pSelectedDocs = getSelectedModels_Inventor()
                End If

                If (Not pSelectedDocs Is Nothing AndAlso
                    pSelectedDocs.Count > 0) Then

                    Dim boolApplyForAll As Boolean = False  ' because when the canceled-CheckBox is set the history will stop
                    Dim boolGetAgain As Boolean = False

                    headDocument = New CXPlmDocument

                    headDocument.ParameterList = getXMLParameterList("showHistories", Nothing)

                    If (headDocument.ParameterList Is Nothing) Then
                        Return False
                    End If

                    log(3, "HEADDOCUMENT", headDocument)

                    ' The collection is 1-based, and only the first selected document gets a
                    ' version chosen. Any others are ignored.
                    Dim pDocToGetHistory As IXPlmDocument = pSelectedDocs.Item(1)
                    Dim fieldFullName As String = pDocToGetHistory.ParameterList.FieldCollection.getItemByName2("ModelFullName")

                    childDocument = New CXPlmDocument
                    childDocument.ParameterList = getXMLParameterList("showHistory", pDocToGetHistory)

                    If (childDocument.ParameterList Is Nothing) Then
                        Return False
                    End If

                    log(3, "CHILDDOCUMENT", childDocument)

                    headDocument.Children = New CXPlmDocumentCollection
                    headDocument.Children.Add(childDocument)

                    ' This first call shows the history dialog. If the first returned child has no
                    ' "Version" field, nothing further is sent and False is returned.
                    Dim returnDoc As IXPlmDocument = pdmpConnector.InvokeMethod(headDocument)

                    log(3, "OUTPUT", returnDoc)


                    Dim fieldVersion As IField
                    fieldVersion = returnDoc.Children.Item(1).ParameterList.FieldCollection.getItemByName("Version")
                    If fieldVersion IsNot Nothing Then

                        log(3, "Version (" & fieldVersion.toString & ") was selected")

                        Dim hWndParent As IXPlmDocument
                        hWndParent = getParentWindowHandleDoc()

                        ' The chosen version goes into the document before the 'getVersion' lists
                        ' below are built from it.
                        pDocToGetHistory.ParameterList.FieldCollection.Update2(fieldVersion)

                        Dim parentDocument As IXPlmDocument = New CXPlmDocument
                        parentDocument.ParameterList = getXMLParameterList("getVersionsContent", hWndParent)

                        If (parentDocument.ParameterList Is Nothing) Then
                            Return False
                        End If

                        log(3, "HEADDOCUMENT for 'getVersionsContent'", parentDocument)

                        childDocument = New CXPlmDocument
                        childDocument.ParameterList = getXMLParameterList("getVersion", pDocToGetHistory)

                        If (childDocument.ParameterList Is Nothing) Then
                            Return False
                        End If

                        If parentDocument.Children Is Nothing Then
                            parentDocument.Children = New CXPlmDocumentCollection
                        End If

                        parentDocument.Children.Add(childDocument)

                        log(3, "CHILDDOCUMENT for 'getVersionsContent'", childDocument)

                        ' The answer holds one child per referenced file row.
                        Dim returnParentDocument As IXPlmDocument = pdmpConnector.InvokeMethod(parentDocument)

                        If Not returnParentDocument Is Nothing AndAlso
                            Not returnParentDocument.Children Is Nothing AndAlso
                                returnParentDocument.Children.Count > 0 Then

                            ' versions are known
                            Dim pTable As ITable = Nothing

                            ' A row with Edmrip_CheckGet "true" (any case) and Edmrip_VersionLocal
                            ' "-1" needs a decision from the user. A "no" sets its CheckGet to
                            ' False before it goes back.
                            For Each child As IXPlmDocument In returnParentDocument.Children

                                Dim strFileName As String = child.ParameterList.FieldCollection.getItemByName2("Edmrip_FileName")
                                Dim strFoundPath As String = child.ParameterList.FieldCollection.getItemByName2("Edmrip_FoundPath")
                                Dim pathName As String = $"{strFoundPath}\{strFileName}"
                                Dim versionLocal As String = child.ParameterList.FieldCollection.getItemByName2("Edmrip_VersionLocal")
                                Dim versionAttached As String = child.ParameterList.FieldCollection.getItemByName2("Edmrip_VersionAttached")


                                If child.ParameterList.FieldCollection.getItemByName2("Edmrip_CheckGet").ToLower() = "true" AndAlso
                                    versionLocal = "-1" Then

                                    Dim msg As String = String.Format(app.GetMessage("PDMP0122"), pathName)
                                    ' Once "for all" is ticked, no more dialogs appear, and
                                    ' boolGetAgain keeps the last answer for the remaining rows.
                                    If boolApplyForAll = False Then
                                        boolGetAgain = showCustomMessageBox(msg, boolApplyForAll)
                                    End If

                                    ' Only a "no" is written back. A "yes" leaves CheckGet as the
                                    ' vault returned it.
                                    If boolGetAgain = False Then
                                        child.ParameterList.FieldCollection.getItemByName("Edmrip_CheckGet").Value = boolGetAgain
                                    End If

                                End If


                                ' The table is created on the first row, so it is never Nothing
                                ' after a non-empty loop. Every row is added, whether it was
                                ' prompted or not.
                                If pTable Is Nothing Then
                                    pTable = New CTable
                                    pTable.Name = "IEdmRefItems"
                                End If

                                ' CheckGet is changed before the row is added, so the table
                                ' carries the user's decision.
                                pTable.FieldCollectionTable.Add(child.ParameterList.FieldCollection)

                            Next

                            ' The edited rows go back under a fresh 'getVersion' child built from
                            ' the same document.
                            Dim parentDocument2 As IXPlmDocument = New CXPlmDocument
                            parentDocument2.ParameterList = getXMLParameterList("setVersionsContent", hWndParent)

                            If (parentDocument2.ParameterList Is Nothing) Then
                                Return False
                            End If

                            log(3, "HEADDOCUMENT for 'setVersionsContent'", parentDocument2)

                            childDocument = New CXPlmDocument
                            childDocument.ParameterList = getXMLParameterList("getVersion", pDocToGetHistory)

                            If (childDocument.ParameterList Is Nothing) Then
                                Return False
                            End If
                            If Not pTable Is Nothing Then
                                childDocument.ParameterList.TableCollection.Add(pTable)
                            End If

                            log(3, "CHILDDOCUMENT for 'setVersionsContent'", childDocument)

                            parentDocument2.Children = New CXPlmDocumentCollection
                            parentDocument2.Children.Add(childDocument)
                            Dim returnDocVersion2 As IXPlmDocument = pdmpConnector.InvokeMethod(parentDocument2)

                            ' Success also requires that the first child's "Egflf_GetRetrieved"
                            ' table does not report a cancel. Only then is True returned.
                            If Not returnDocVersion2 Is Nothing AndAlso
                                Not returnDocVersion2.ParameterList Is Nothing AndAlso
                                Not isInvokeCanceled(returnDocVersion2.Children.Item(1).ParameterList.TableCollection.getItemByName("Egflf_GetRetrieved")) Then

                                log(3, "OUTPUT", returnParentDocument)

                                ' returnParentDocument was already checked to have children, so
                                ' the reload runs whenever its first child has a parameter list.
                                If Not returnParentDocument.Children Is Nothing AndAlso
                                        Not returnParentDocument.Children.Item(1) Is Nothing AndAlso
                                        Not returnParentDocument.Children.Item(1).ParameterList Is Nothing Then

                                    'All Dokuemnts updaten
                                    ReloadDocumentsFromDisk()
                                    log(3, "model was complete reloaded and workspace was updated")

                                End If


                                Result = True

                            End If

                        End If

                    End If

                End If


            End If

            Return Result

        Catch ex As Exception
            log(2, ex)
            Throw
        Finally
            logEnd(2)
        End Try
    End Function


    ''' <summary>
    '''get Latest Version of a document and store it to pdmp index
    ''' </summary>
    ''' <returns></returns>
    Function getLatestVersion() As Boolean
        Try
            Dim Result As Boolean = False

            logStart(MethodBase.GetCurrentMethod, 2) 'save active method

            If isDocumentInVault1(Nothing) = True Then


                Dim pSelectedDocs As IXPlmDocumentCollection
                Dim pDocInvActive As IXPlmDocument = getSelection(inventorConnector.GetAddInObject("XPlmInventorAddin.CXPlmAddin"))

                If connect("") = False Then
                    Return False
                End If

                Dim childDocument As IXPlmDocument

                If (Not pDocInvActive Is Nothing AndAlso
                    Not pDocInvActive.Children Is Nothing AndAlso
                    pDocInvActive.Children.Count > 0) Then
                    pSelectedDocs = pDocInvActive.Children
                Else
                    pSelectedDocs = getSelectedModels_Inventor()
                End If

                If (Not pSelectedDocs Is Nothing AndAlso
                     pSelectedDocs.Count > 0) Then


                    ' Declared outside the document loop, so a "for all" answer also carries over
                    ' to the following documents.
                    Dim boolApplyForAll As Boolean = False  ' because when the canceled-CheckBox is set the history will stop
                    Dim boolGetAgain As Boolean = False

                    ' Version details come from one bulk call, and the loop runs over its result
                    ' rather than over the selection.
                    Dim pDocs As IXPlmDocumentCollection = getFileDetails_Bulk(pSelectedDocs)
                    If pDocs Is Nothing Then Return Result


                    For Each pDocToGetHistory As IXPlmDocument In pDocs

                        Dim fieldFullName As String = pDocToGetHistory.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                        Dim fieldLocaleVersion As IField = pDocToGetHistory.ParameterList.FieldCollection.getItemByName("mlLocalVersion")
                        Dim fieldLatestVersion As IField = pDocToGetHistory.ParameterList.FieldCollection.getItemByName("mlLatestVersion")

                        log(3, "locale version :" & fieldLocaleVersion?.toString)
                        log(3, "latest version :" & fieldLatestVersion?.toString)

                        If (Not fieldLocaleVersion Is Nothing AndAlso
                            Not fieldLatestVersion Is Nothing) Then

                            ' Example: mlLocalVersion 3 and mlLatestVersion 5 fetch version 5.
                            ' Equal values only log.
                            If (Not fieldLocaleVersion.Value = fieldLatestVersion.Value) Then

                                Dim hWndParent As IXPlmDocument
                                hWndParent = getParentWindowHandleDoc()

                                Dim fieldVersion As IField
                                ' A new "Version" field takes the latest value and goes into the
                                ' document before the 'getVersion' lists are built from it.
                                fieldVersion = New CField
                                fieldVersion.Name = "Version"
                                fieldVersion.Value = fieldLatestVersion.Value
                                pDocToGetHistory.ParameterList.FieldCollection.Update2(fieldVersion)

                                Dim headDocument1 As IXPlmDocument = New CXPlmDocument
                                headDocument1.ParameterList = getXMLParameterList("getLatestVersionsContent", hWndParent)

                                If (headDocument1.ParameterList Is Nothing) Then
                                    Return False
                                End If

                                log(3, "HEADDOCUMENT for 'getLatestVersionsContent'", headDocument1)

                                childDocument = New CXPlmDocument
                                childDocument.ParameterList = getXMLParameterList("getVersion", pDocToGetHistory)

                                If (childDocument.ParameterList Is Nothing) Then
                                    Return False
                                End If
                                If headDocument1.Children Is Nothing Then
                                    headDocument1.Children = New CXPlmDocumentCollection
                                End If

                                headDocument1.Children.Add(childDocument)

                                log(3, "CHILDDOCUMENT3 for 'getLatestVersionsContent'", childDocument)

                                Dim returnDocVersion As IXPlmDocument = pdmpConnector.InvokeMethod(headDocument1)

                                log(3, "OUTPUT1", returnDocVersion)

                                If Not returnDocVersion Is Nothing AndAlso
                                    Not returnDocVersion.Children Is Nothing AndAlso
                                        returnDocVersion.Children.Count > 0 Then

                                    ' versions are known
                                    Dim pTable As ITable = Nothing

                                    ' Rows are handled as in getVersion. A "no" clears
                                    ' Edmrip_CheckGet for that row.
                                    For Each child As IXPlmDocument In returnDocVersion.Children

                                        Dim strFileName As String = child.ParameterList.FieldCollection.getItemByName2("Edmrip_FileName")
                                        Dim strFoundPath As String = child.ParameterList.FieldCollection.getItemByName2("Edmrip_FoundPath")
                                        Dim pathName As String = $"{strFoundPath}\{strFileName}"
                                        Dim versionLocal As String = child.ParameterList.FieldCollection.getItemByName2("Edmrip_VersionLocal")

                                        If child.ParameterList.FieldCollection.getItemByName2("Edmrip_CheckGet").ToLower() = "true" AndAlso
                                            versionLocal = "-1" Then

                                            Dim msg As String = String.Format(app.GetMessage("PDMP0122"), pathName)
                                            log(3, $"changes for {pathName} necessary")

                                            If boolApplyForAll = False Then
                                                boolGetAgain = showCustomMessageBox(msg, boolApplyForAll)
                                                log(3, $"user confirmation for decision = {boolGetAgain} and applyForAll = {boolApplyForAll}")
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

                                    ' The edited table is sent back under a new 'getVersion' child
                                    ' of the same document.
                                    Dim headDocument2 As IXPlmDocument = New CXPlmDocument
                                    headDocument2.ParameterList = getXMLParameterList("setLatestVersionsContent", hWndParent)

                                    If (headDocument2.ParameterList Is Nothing) Then
                                        Return False
                                    End If

                                    log(3, "HEADDOCUMENT for 'setLatestVersionsContent'", headDocument2)

                                    childDocument = New CXPlmDocument
                                    childDocument.ParameterList = getXMLParameterList("getVersion", pDocToGetHistory)

                                    If (childDocument.ParameterList Is Nothing) Then
                                        Return False
                                    End If
                                    If Not pTable Is Nothing Then
                                        childDocument.ParameterList.TableCollection.Add(pTable)
                                    End If

                                    log(3, "CHILDDOCUMENT for 'setLatestVersionsContent' was set")

                                    headDocument2.Children = New CXPlmDocumentCollection
                                    headDocument2.Children.Add(childDocument)
                                    Dim returnDocVersion2 As IXPlmDocument = pdmpConnector.InvokeMethod(headDocument2)

                                    ' The cancel check reads the "Egflf_GetRetrieved" table of the
                                    ' first returned child.
                                    If Not returnDocVersion2 Is Nothing AndAlso
                                        Not returnDocVersion2.ParameterList Is Nothing AndAlso
                                        Not isInvokeCanceled(returnDocVersion2.Children.Item(1).ParameterList.TableCollection.getItemByName("Egflf_GetRetrieved")) Then

                                        log(3, "OUTPUT", returnDocVersion)

                                        If Not returnDocVersion.Children Is Nothing AndAlso
                                                Not returnDocVersion.Children.Item(1) Is Nothing AndAlso
                                                Not returnDocVersion.Children.Item(1).ParameterList Is Nothing Then

                                            'All Dokuemnts updaten
                                            ReloadDocumentsFromDisk()
                                            log(3, "model was complete reloaded and workspace was updated")

                                        End If


                                        ' Once set, Result stays True for the later documents
                                        ' unless an early exit returns False.
                                        Result = True

                                    End If

                                End If


                            Else
                                log(3, "latest version loaded is :" & fieldLatestVersion.toString)
                            End If

                        End If

                    Next

                End If

            End If

            Return Result

        Catch ex As Exception
            log(2, ex)
            Throw
        Finally
            logEnd(2)
        End Try
    End Function

    ''' <summary>
    ''' Returns the "IsOK" answer. The second argument receives the "ApplyForAll" checkbox state,
    ''' and callers pass their boolApplyForAll here.
    ''' </summary>
    Private Function showCustomMessageBox(ByRef strMessage As String, ByRef boolGetAgain As Boolean) As Boolean
        Try

            Dim lstResultKey As String = "IsOK"
            Dim strTitle As String = utilities.GetMessage("PDMP0023")

            Dim lstOptionalCheckBox As Dictionary(Of String, String) = New Dictionary(Of String, String)
            ' The key must match the one read back below. A missing key in the result makes Item
            ' throw.
            lstOptionalCheckBox.Add("ApplyForAll", "for all")

            Dim result As Dictionary(Of String, Boolean) = XPlmMessageBox.Show(strMessage, strTitle, True, lstOptionalCheckBox, 0, IntPtr.Zero)

            Dim boolAnswer As Boolean = result.Item(lstResultKey)
            boolGetAgain = result.Item("ApplyForAll")

            Return boolAnswer
        Catch ex As Exception
            Throw
        End Try
    End Function

End Module
