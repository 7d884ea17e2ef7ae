' Replaces the local copy of a vaulted document with another version. replaceByVersion lets the
' user pick a version through a show-history transaction, and replaceByLatestVersion takes the
' latest version from the file details. Both write the chosen number into the document's "Version"
' field and call getVersion to retrieve that version. They then either reload the model or refresh
' the data tree. The two private helpers build a parent document from one transaction, add the
' per-document list as its only child, and pass the result to pdmpConnectorInvoke with a context
' identifier.
Imports CalroTec
Imports XPlmComService
Imports SolmeTro
Imports System.Windows.Forms


Module MHistory

#Region "Replace by Version"
    ''' <summary>
    ''' Replace by version
    ''' </summary>
    Friend Function replaceByVersion(pDoc As IXPlmDocument) As Boolean
        ' retVal becomes True only on the No answer or at the end of the sequence; every earlier
        ' GoTo leaves it False.
        Dim retVal As Boolean = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)

            ' Set only when MAccess.reload runs; it decides at the end whether the data tree still
            ' needs refreshing.
            Dim isReloaded As Boolean = False
            If pDoc Is Nothing Then
                log(2, "Error: Input Doc is nothing")
                GoTo exit_function
            End If

            ' This path drives every later step: the vault check, the connection, the access test,
            ' the overwrite prompt and the reload.
            Dim DocumentPath As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")

            ' Connect to the vault if needed
            If Not modelInVault(DocumentPath) Then
                log(2, "Open of (" & DocumentPath & ") from outside SW PDM")
                GoTo exit_function
            End If

            If Not connect(DocumentPath) Then
                log(2, "Connect(" & DocumentPath & ") fails")
                GoTo exit_function
            End If

            ' The prompt appears only when FileAccess with mode W reports True. Yes marks the file
            ' read-only through xplmSolidEdge and continues. No ends the function early with True,
            ' so the caller sees no failure although nothing was replaced.
            If pUtilities.FileAccess(DocumentPath, g_FileAccess.W) Then
                Dim isCheckedOutLocallyBySelf = MAccess.isCheckedOut(pDoc)
                'Msgbox, German suported
                Dim aOverwriteQuestion As String = String.Format(xplmApp.GetMessage("PDMP0085"), DocumentPath) & vbNewLine & xplmApp.GetMessage("PDMP0086")
                Dim aMsgBoxResult As System.Windows.Forms.DialogResult = MessageBox.Show(aOverwriteQuestion, PDMP_MSGBOX_TITLE, MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

                If aMsgBoxResult = Windows.Forms.DialogResult.Yes Then
                    xplmSolidEdge.SetReadOnlyState2(DocumentPath, True)
                    g_sErrorMsg = String.Empty
                Else
                    If aMsgBoxResult = Windows.Forms.DialogResult.No Then
                        log(2, g_sErrorMsg)
                        retVal = True
                        GoTo exit_function
                    End If
                End If
            End If

            ' Call getVersionFromShowHistoryUI to get the version number of the Referenced document (as selected in the Add Referenced Document dialog)
            Dim pDocResult As IXPlmDocument = getVersionFromShowHistoryUI(pDoc)
            ' The code below indexes Children from 1, so a result without at least one child
            ' counts as failure and returns False.
            If pDocResult Is Nothing OrElse
                pDocResult.Children Is Nothing OrElse
                pDocResult.Children.Count = 0 Then
                log(2, "Error: getVersionFromShowHistoryUI() failed")
                GoTo exit_function
            End If
            ' Parameterliste wo die Werte des Historyausgabefeldes bereitstehen
            Dim pParamResult As IParameterList = pDocResult.Children(1).ParameterList

            ' A missing Version field only logs an error; the function still refreshes the tree
            ' and returns True.
            Dim pField = pParamResult.FieldCollection.getItemByName("Version")

            If (pField IsNot Nothing) Then
                log(4, "Info: getVersion=" & pField.StringValue)
                'Add version number to document name
                addFieldToFieldColl("Version", pField.Value, pDoc.ParameterList.FieldCollection)

                ' restore version of the original document in order to restore properties in the next step
                Dim result as IXPlmDocument = getVersion(pDoc)

                ' Each level is tested before Item(1) is used. getVersion returns Nothing both
                ' when a transaction definition is missing and after an exception it has already
                ' logged.
                If (result IsNot Nothing AndAlso
                    result.Children IsNot Nothing AndAlso
                    result.Children.Item(1) IsNot Nothing AndAlso
                    result.Children.Item(1).ParameterList IsNot Nothing) Then

                    ' A reload happens only if Egflf_GetRetrieved has at least one row. With zero
                    ' rows, isReloaded stays False and the tree is refreshed instead.
                    Dim retrievedTable As ITable = result.Children.Item(1).ParameterList.getTable("Egflf_GetRetrieved")

                    If (retrievedTable IsNot Nothing AndAlso
                        retrievedTable.FieldCollectionTable IsNot Nothing) Then

                        If (retrievedTable.FieldCollectionTable.Count > 0) Then
	                        isReloaded = MAccess.reload(DocumentPath, False, True)
                        End If
                    Else
                        log(2, "Error: table(Egflf_GetRetrieved) is nothing")
                    End If
                Else
                    log(2, "Error: getVersion() returns nothing")
                End If
            Else
                log(2, "Error: Version-Field is not set (Cancel)")
            End If

            ' The tree is refreshed whenever no reload took place: when the field is missing,
            ' getVersion failed, the table was empty, or reload returned False.
            If Not isReloaded Then
                ' Update tree.
                setDataTreeListView(xplmSolidEdge.GetActiveDocument)
            End If

            ' This line is also reached after the errors logged above, so True means the flow ran
            ' to its end, not that a version was restored.
            retVal = True
exit_function:
        Catch e As Exception
            errorhandler(e)
        Finally
            logEnd(2)
        End Try

        Return retVal
    End Function

#End Region

    ''' <summary>
    ''' Replace by latest version
    ''' </summary>
    Friend Function replaceByLatestVersion(pDoc As IXPlmDocument) As Boolean
        Dim retVal As Boolean = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)

            Dim isReloaded As Boolean = False
            If pDoc Is Nothing Then
                log(2, "Input Doc is nothing")
                GoTo exit_function
            End If

            Dim DocumentPath As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")

            'Connect to the vault if needed
            If Not modelInVault(DocumentPath) Then
                log(2, "Open of (" & DocumentPath & ") from outside SW PDM")
                GoTo exit_function
            End If

            If Not connect(DocumentPath) Then
                log(2, "Connect(" & DocumentPath & ") fails")
                GoTo exit_function
            End If

            ' Same overwrite prompt as in replaceByVersion. Here the No branch logs the question
            ' text, clears g_sErrorMsg and returns True.
            If pUtilities.FileAccess(DocumentPath, g_FileAccess.W) Then
                Dim isCheckedOutLocallyBySelf = MAccess.isCheckedOut(pDoc)
                'Msgbox, German suitable
                Dim aOverwriteQuestion As String = String.Format(xplmApp.GetMessage("PDMP0085"), DocumentPath) & vbNewLine & xplmApp.GetMessage("PDMP0086")
                Dim aMsgBoxResult As System.Windows.Forms.DialogResult = MessageBox.Show(aOverwriteQuestion, PDMP_MSGBOX_TITLE, MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

                If aMsgBoxResult = Windows.Forms.DialogResult.Yes Then
                    xplmSolidEdge.SetReadOnlyState2(DocumentPath, True)
                Else
                    If aMsgBoxResult = Windows.Forms.DialogResult.No Then
                        log(2, aOverwriteQuestion)
                        g_sErrorMsg = String.Empty
                        retVal = True
                        GoTo exit_function
                    End If
                End If
            End If

            'get document collection
            Dim docColl As IXPlmDocumentCollection = _
                New CXPlmDocumentCollection

            ' Add main document
            docColl.Add(pDoc)

            ' get File Details for start actual Version
            'fill respective parameters for all objects in the document collection
            If Not getFileDetails(docColl) Then
                log(2, "getFileDetails() failed")
                GoTo exit_function
            End If

            ' Latest version is now the local version
            Dim pFieldLocalVersion As IField = docColl(1).ParameterList.FieldCollection.getItemByName("GetLocalVersionNo")
            ' docColl holds only pDoc, reached as index 1. Its local version number feeds only the
            ' log and the null check below.
            If pFieldLocalVersion IsNot Nothing Then log(2, "LocalVersion=" & pFieldLocalVersion.StringValue)

            ' get File Details for latest version
            If Not getFileDetailsBulk(docColl) Then
                log(2, "getFileDetailsBulk() failed")
                GoTo exit_function
            End If

            ' Latest version is the "last version" 
            Dim pFieldLatestVersion As IField = docColl(1).ParameterList.FieldCollection.getItemByName("mlLatestVersion")
            ' mlLatestVersion is read from the same field collection after getFileDetailsBulk has
            ' run on it.
            If pFieldLatestVersion IsNot Nothing Then log(2, "LatestVersion=" & pFieldLatestVersion.StringValue)

            ' Equal numbers are only logged, and the restore and reload below still run. The test
            ' is a plain string compare, so "5" and "05" count as different.
            If (pFieldLocalVersion IsNot Nothing) AndAlso (pFieldLatestVersion IsNot Nothing) AndAlso (String.Compare(pFieldLocalVersion.StringValue, pFieldLatestVersion.StringValue) = 0) Then
	            log(2, "LocalVersion (" & pFieldLocalVersion.StringValue & ") equal to LatestVersion (" & pFieldLatestVersion.StringValue & ")")
            End If

            ' Both fields must exist. The latest number is copied into pDoc's Version field before
            ' pDoc is passed to getVersion, whose transaction list is built from pDoc.
            If (pFieldLocalVersion IsNot Nothing) AndAlso (pFieldLatestVersion IsNot Nothing) Then
                 addFieldToFieldColl("Version", pFieldLatestVersion.Value, pDoc.ParameterList.FieldCollection)

                ' restore newer version
                Dim result as IXPlmDocument = getVersion(pDoc)
                If result IsNot Nothing Then log(2, "PDMP getLatestVersion: ", result.ParameterList, True)

                ' Unlike replaceByVersion, this reload does not depend on a retrieved table and
                ' runs even when getVersion returned Nothing.
                isReloaded = MAccess.reload(DocumentPath, False, True)
            End If

            If Not isReloaded Then
                ' otherwise update variable table (Edge bar)
                setDataTreeListView(xplmSolidEdge.GetActiveDocument)
            End If

            docColl = Nothing

            retVal = True
exit_function:
        Catch e As Exception
            errorhandler(e)
        Finally
            logEnd(2)
        End Try

        Return retVal
    End Function

#Region "doget"
    ''' <summary>
    ''' Get the selected version number by means of the Show History in Add Referenced Documents dialog
    ''' </summary>
    Private Function getVersionFromShowHistoryUI(pDoc As IXPlmDocument) As IXPlmDocument

        ' Nothing is the result on every failure path, including an exception, so the caller tests
        ' only for Nothing.
        getVersionFromShowHistoryUI = Nothing
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)

            ' Versionsnr bei "FLF referenzierten Dokumenten": Anderes Dokument mittels History anzeigen lassen
            Dim pShowHistoriesDoc As IXPlmDocument = New CXPlmDocument()
            ' The outer list comes from the "showHistories" entry with no document as input. The
            ' inner list comes from "showHistory" with pDoc as input and is then nested as the
            ' single child.
            pShowHistoriesDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "showHistories", Nothing)
            If pShowHistoriesDoc.ParameterList Is Nothing Then
                getVersionFromShowHistoryUI = Nothing
                GoTo exit_function
            End If

            Dim pShowHistoryDoc As IXPlmDocument = New CXPlmDocument()
            pShowHistoryDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "showHistory", pDoc)
            If pShowHistoryDoc.ParameterList Is Nothing Then
                getVersionFromShowHistoryUI = Nothing
                GoTo exit_function
            End If

            If (pShowHistoriesDoc.Children Is Nothing) Then
                pShowHistoriesDoc.Children = New CXPlmDocumentCollection
            End If
            pShowHistoriesDoc.Children.Add(pShowHistoryDoc)

            ' The connector result is returned unchanged; replaceByVersion reads the Version field
            ' of its first child.
            getVersionFromShowHistoryUI = pdmpConnectorInvoke(pShowHistoriesDoc, g_ContextIdentifierEnum.showHistoryContext)

            'reset the document
            pShowHistoriesDoc = Nothing

exit_function:
        Catch e As Exception
            errorhandler(e)
        Finally
            logEnd(3)
        End Try
    End Function
    ''' <summary>
    ''' Connector Implementation PDMP_CONNECTOR_EV_GET_VERSION
    ''' returns the selected version number in the show history interface
    ''' </summary>
    Friend Function getVersion(doc As IXPlmDocument) As IXPlmDocument
        ' Returns Nothing when either transaction definition is missing or an exception occurs;
        ' otherwise it returns whatever pdmpConnectorInvoke gives back for getVersionContext.
        Dim retVal As IXPlmDocument
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)

            Dim pGetVersionsDoc As IXPlmDocument = New CXPlmDocument()
            ' get input parameters
            pGetVersionsDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getVersions", Nothing)
            If pGetVersionsDoc.ParameterList Is Nothing Then
                ' A Return inside Try still runs the Finally block, so logStart and logEnd stay
                ' paired.
                Return Nothing
            End If

            Dim pGetVersionDoc As CXPlmDocument = New CXPlmDocument()
            ' get input parameters
            pGetVersionDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getVersion", doc)
            If pGetVersionDoc.ParameterList Is Nothing Then
                Return Nothing
            End If

            'create Data structure
            If (pGetVersionsDoc.Children Is Nothing) Then
                pGetVersionsDoc.Children = New CXPlmDocumentCollection
            End If
            ' Same parent and child layout as getVersionFromShowHistoryUI. The callers then read
            ' the first child of the result, for example its Egflf_GetRetrieved table.
            pGetVersionsDoc.Children.Add(pGetVersionDoc)

            ' call command plugin 
            retVal = pdmpConnectorInvoke(pGetVersionsDoc, g_ContextIdentifierEnum.getVersionContext)

            'reset the document
            pGetVersionsDoc = Nothing
        Catch e As Exception
            errorhandler(e)
            retVal = Nothing
        Finally
            logEnd(3)
        End Try
        Return retVal
    End Function
#End Region

End Module
