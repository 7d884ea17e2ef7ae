' Performs checkout, checkin and undo checkout by sending a two-level request document through
' pdmpConnectorInvoke and reading the named result tables from the response. Each request is a top
' document whose parameter list comes from the transaction file, plus one child filled from a
' single input document. The connector's answer is read from the first child of the response
' (Children.Item(1)), where tableGetValues picks out tables such as locked, unprocessed, failed
' and undone rows. successfullyPerformedAccessOperation copies those tables into caller-supplied
' collections. setReadStatusForProcessedObjects then updates read status through sde for the
' listed models, and an optional message box lists the files that were not handled.
Imports System.Reflection

Module MAccess
    ''' <summary>
    ''' Returns the connector's response document, or Nothing when the collection is Nothing, the
    ''' request could not be built, or an exception occurred.
    ''' </summary>
    Public Function checkout(ByVal xplmDocumentColl As CalroTec.IXPlmDocumentCollection) As CalroTec.IXPlmDocument
        checkout = Nothing
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)
            If Not xplmDocumentColl Is Nothing Then
                ' Only the object that getTopmostObject selects from the collection is sent, but
                ' read status is later applied across the whole collection.
                Dim doc As CalroTec.IXPlmDocument = doCheckout(getTopmostObject(xplmDocumentColl))
                ' The tables are created here so that the Count checks below work even when the
                ' response lacks a table; successfullyPerformedAccessOperation only replaces a
                ' table that exists and has rows.
                Dim ok As CalroTec.IFieldCollectionTable = New CalroTec.CFieldCollectionTable()
                Dim notRetrieved As CalroTec.IFieldCollectionTable = New CalroTec.CFieldCollectionTable()
                Dim failed As CalroTec.IFieldCollectionTable = New CalroTec.CFieldCollectionTable()
                Dim retrieved As CalroTec.IFieldCollectionTable = New CalroTec.CFieldCollectionTable()

                If (successfullyPerformedAccessOperation(doc, "Egflf_GetLocked", ok, "Egflf_GetUnprocessed", notRetrieved, "Egflf_GetFailed", failed, "Egflf_GetRetrieved", retrieved)) Then
                    ' False is passed, so every locked non-drawing model gets read status False,
                    ' with no vault-reservation check.
                    setReadStatusForProcessedObjects(doc, xplmDocumentColl, False, "Egflf_GetLocked")

                    If (Not ok Is Nothing) Then
                        For Each fc As CalroTec.IFieldCollection In ok
                            Dim fn As String = fc.getItemByName2("ModelFullName")
                            ' The extension test is case-insensitive through ToUpper, so "part.mi"
                            ' and "PART.MI" both match; all four conditions must hold before the
                            ' annotation flag command is sent.
                            If (Not String.IsNullOrEmpty(fn) AndAlso fn.ToUpper().EndsWith(".MI") AndAlso isCurrentDrawing(fn) AndAlso isDrawingReservedInCurrentVault()) Then
                                sde.SendCommand("(xplm::set-anno-readonly-flag nil)")
                            End If
                        Next
                    End If

                    If getDisplayMessageTransactionValue("OnCheckout") Then
                        ' The message box appears only when the transaction setting allows it and
                        ' at least one of the three tables has rows; locked files alone produce no
                        ' message.
                        If (notRetrieved.Count > 0 Or failed.Count > 0 Or retrieved.Count > 0) Then
                            Dim msg As String = ""
                            If notRetrieved.Count > 0 Then
                                msg = msg & app.GetMessage("SDE0720") & ":" & Environment.NewLine
                                addFilesToMessageString(msg, notRetrieved)
                            End If
                            If failed.Count > 0 Then
                                msg = msg & app.GetMessage("SDE0721") & ":" & Environment.NewLine
                                addFilesToMessageString(msg, failed)
                            End If
                            If retrieved.Count > 0 Then
                                msg = msg & app.GetMessage("SDE0722") & ":" & Environment.NewLine
                                addFilesToMessageString(msg, retrieved)
                            End If

                            ' Message texts and the title are looked up by key through
                            ' app.GetMessage, so wording changes belong in the message resources,
                            ' not here.
                            messageboxhandler(msg, app.GetMessage("SDE0216") & " " & app.GetMessage("SDE0516"), MsgBoxStyle.Information)
                        End If
                    End If
                Else
                    log(System.Reflection.MethodBase.GetCurrentMethod(), 2, "successfullyPerformedAccessOperation ended unsuccessfully")
                End If
                ' The response is returned even when successfullyPerformedAccessOperation reported
                ' no usable tables; only the log records that case.
                checkout = doc
            End If
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 2)
        End Try
    End Function

    ''' <summary>
    ''' Builds the request from the "checkoutFiles" list (no source document) and a single child
    ''' from the "checkoutFile" list filled from doc. It returns Nothing if either list cannot be
    ''' built. There is no Try here, so logEnd is repeated before each return.
    ''' </summary>
    Public Function doCheckout(ByVal doc As CalroTec.IXPlmDocument) As CalroTec.IXPlmDocument
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)
        Dim topDocument As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument()
        topDocument.ParameterList = utilities.GetXmlParameterList(transactionFile, "checkoutFiles", Nothing)
        If topDocument.ParameterList Is Nothing Then
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 3)
            Return Nothing
        Else
            Dim childDocument As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
            childDocument.ParameterList = utilities.GetXmlParameterList(transactionFile, "checkoutFile", doc)
            If childDocument.ParameterList Is Nothing Then
                logEnd(System.Reflection.MethodBase.GetCurrentMethod, 3)
                Return Nothing
            Else
                If (topDocument.Children Is Nothing) Then
                    topDocument.Children = New CalroTec.CXPlmDocumentCollection()
                End If
                ' Exactly one child is attached, so the connector's results are always expected
                ' under Children.Item(1) of the response.
                topDocument.Children.Add(childDocument)
                Dim outputTop As CalroTec.IXPlmDocument = pdmpConnectorInvoke(topDocument)
                topDocument = Nothing
                logEnd(System.Reflection.MethodBase.GetCurrentMethod, 3)
                Return outputTop
            End If
        End If
    End Function

    ''' <summary>
    ''' Appends to the caller's string through ByRef, one indented ModelFullName per line.
    ''' </summary>
    Private Sub addFilesToMessageString(ByRef msgString As String, ByVal fct As CalroTec.IFieldCollectionTable)
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)
        Dim i As Integer = 0
        For Each fc As CalroTec.IFieldCollection In fct
            ' At most nine names are listed and the tenth row becomes a "...." line; with 12 rows,
            ' rows 1–9 appear, row 10 prints "....", and rows 11–12 add nothing.
            If (i < 9) Then
                msgString = msgString & "    " & fc.getItemByName2("ModelFullName") & Environment.NewLine
            ElseIf (i = 9) Then
                msgString = msgString & "     ...." & Environment.NewLine
            End If
            i = i + 1
        Next
        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)
    End Sub

    ''' <summary>
    ''' Returns True only when the connector answered with at least one non-empty result table; a
    ''' Nothing collection, an unbuildable request or an exception gives False.
    ''' </summary>
    Public Function checkin(ByVal xplmDocumentColl As CalroTec.IXPlmDocumentCollection) As Boolean
        checkin = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)
            If Not xplmDocumentColl Is Nothing Then
                ' Only the first document of the collection is used to fill the request child.
                Dim firstDocument As CalroTec.IXPlmDocument = xplmDocumentColl.Item(1)
                Dim topDocument As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument()
                topDocument.ParameterList = utilities.GetXmlParameterList(transactionFile, "checkinFiles", Nothing)
                If topDocument.ParameterList Is Nothing Then
                    ' This Return is inside Try, so the Finally block still writes logEnd.
                    Return False
                End If
                Dim childDocument As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
                childDocument.ParameterList = utilities.GetXmlParameterList(transactionFile, "checkinFile", firstDocument)
                If childDocument.ParameterList Is Nothing Then
                    Return False
                End If
                If (topDocument.Children Is Nothing) Then
                    topDocument.Children = New CalroTec.CXPlmDocumentCollection()
                End If
                topDocument.Children.Add(childDocument)
                Dim outputTop As CalroTec.IXPlmDocument = pdmpConnectorInvoke(topDocument)
                topDocument = Nothing

                Dim ok As CalroTec.IFieldCollectionTable = New CalroTec.CFieldCollectionTable()
                Dim notRetrieved As CalroTec.IFieldCollectionTable = New CalroTec.CFieldCollectionTable()
                Dim failed As CalroTec.IFieldCollectionTable = New CalroTec.CFieldCollectionTable()
                Dim undoLocked As CalroTec.IFieldCollectionTable = New CalroTec.CFieldCollectionTable()
                ' The failed table name is Nothing, so tableGetValues yields Nothing and failed
                ' stays the empty table created above; its Count in the condition below is
                ' therefore always zero.
                Dim retval As Boolean = successfullyPerformedAccessOperation(outputTop, "Euflf_GetUnlocked", ok, "Euflf_GetUnprocessed", notRetrieved, Nothing, failed, "Euflf_GetUndoLocked", undoLocked)
                If (retval) Then
                    ' True is passed, so getFileDetailsBulk runs first, and documents reserved in
                    ' the current vault keep their read status.
                    setReadStatusForProcessedObjects(outputTop, xplmDocumentColl, True, "Euflf_GetUnlocked")
                    If getDisplayMessageTransactionValue("OnCheckin") Then
                        ' Unlocked rows (ok) trigger no message; only unprocessed and undo-locked
                        ' files are listed.
                        If (notRetrieved.Count > 0 Or failed.Count > 0 Or undoLocked.Count > 0) Then
                            Dim msg As String = ""
                            If notRetrieved.Count > 0 Then
                                msg = msg & app.GetMessage("SDE0720") & ":" & Environment.NewLine
                                addFilesToMessageString(msg, notRetrieved)
                            End If
                            If undoLocked.Count > 0 Then
                                msg = msg & app.GetMessage("SDE0707") & ":" & Environment.NewLine
                                addFilesToMessageString(msg, undoLocked)
                            End If
                            messageboxhandler(msg, app.GetMessage("SDE0205") & " " & app.GetMessage("SDE0516"), MsgBoxStyle.Information)
                        End If
                    End If
                Else
                    log(System.Reflection.MethodBase.GetCurrentMethod, 3, "successfullyPerformedAccessOperation ended unsuccessfully")
                End If
                Return retval
            End If
        Catch ex As Exception
            errorhandler(ex)
            Return False
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 3)
        End Try
    End Function

    ''' <summary>
    ''' Mirrors checkin with the "undoCheckoutFiles"/"undoCheckoutFile" lists. It then asks
    ''' getFilesInLocalCache to fetch files whose lock was undone, and returns the response on
    ''' success or Nothing otherwise.
    ''' </summary>
    Public Function undoCheckOut(ByVal xplmDocumentColl As CalroTec.IXPlmDocumentCollection) As CalroTec.IXPlmDocument
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)
            If Not xplmDocumentColl Is Nothing Then
                Dim firstDocument As CalroTec.IXPlmDocument = xplmDocumentColl.Item(1)
                Dim topDocument As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument()
                topDocument.ParameterList = utilities.GetXmlParameterList(transactionFile, "undoCheckoutFiles", Nothing)
                If topDocument.ParameterList Is Nothing Then
                    Return Nothing
                End If
                Dim childDocument As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
                childDocument.ParameterList = utilities.GetXmlParameterList(transactionFile, "undoCheckoutFile", firstDocument)
                If childDocument.ParameterList Is Nothing Then
                    Return Nothing
                End If
                If (topDocument.Children Is Nothing) Then
                    topDocument.Children = New CalroTec.CXPlmDocumentCollection()
                End If
                topDocument.Children.Add(childDocument)
                Dim outputTop As CalroTec.IXPlmDocument = pdmpConnectorInvoke(topDocument)
                topDocument = Nothing

                Dim undoLocked As CalroTec.IFieldCollectionTable = New CalroTec.CFieldCollectionTable()
                Dim notRetrieved As CalroTec.IFieldCollectionTable = New CalroTec.CFieldCollectionTable()
                Dim failed As CalroTec.IFieldCollectionTable = New CalroTec.CFieldCollectionTable()
                Dim ok As CalroTec.IFieldCollectionTable = New CalroTec.CFieldCollectionTable()

                ' Here the undo-locked table is the primary one, and "Euflf_GetUnLocked" rows land
                ' in ok as the alternate table.
                If (successfullyPerformedAccessOperation(outputTop, "Euflf_GetUndoLocked", undoLocked, "Euflf_GetUnprocessed", notRetrieved, Nothing, failed, "Euflf_GetUnLocked", ok)) Then
                    If (Not undoLocked Is Nothing AndAlso undoLocked.Count > 0) Then
                        ' retrieve latest version for all files where undo lock was successfully
                        Dim undoneDocuments As CalroTec.IXPlmDocumentCollection = New CalroTec.CXPlmDocumentCollection()
                        ' Each request document carries only ModelFullName. Rows with an empty
                        ' name are skipped, so undoneDocuments can end up empty.
                        For Each fc As CalroTec.IFieldCollection In undoLocked
                            Dim modelFullName As String = fc.getItemByName2("ModelFullName")
                            If Not String.IsNullOrEmpty(modelFullName) Then
                                Dim retrievedObject As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
                                retrievedObject.ParameterList = New CalroTec.CParameterList
                                retrievedObject.ParameterList.FieldCollection.AddField("ModelFullName", modelFullName)
                                undoneDocuments.Add(retrievedObject)
                            End If
                        Next
                        ' The outcome of fetching is only logged; it does not change the return
                        ' value.
                        If (getFilesInLocalCache(undoneDocuments)) Then
                            log(System.Reflection.MethodBase.GetCurrentMethod, 3, "Retrieving latest version was successful!")

                        Else
                            log(System.Reflection.MethodBase.GetCurrentMethod, 3, "No files have been retrieved!")
                        End If
                    End If

                    ' The display switch is the "OnCheckin" setting, shared with checkin.
                    If getDisplayMessageTransactionValue("OnCheckin") Then
                        If (notRetrieved.Count > 0 Or failed.Count > 0 Or ok.Count > 0) Then
                            Dim msg As String = ""
                            If notRetrieved.Count > 0 Then
                                msg = msg & app.GetMessage("SDE0720") & ":" & Environment.NewLine
                                addFilesToMessageString(msg, notRetrieved)
                            End If
                            If ok.Count > 0 Then
                                ' Rows reported as unlocked are listed under the SDE0205 heading,
                                ' while SDE0707 forms the title.
                                msg = msg & app.GetMessage("SDE0205") & ":" & Environment.NewLine
                                addFilesToMessageString(msg, ok)
                            End If

                            messageboxhandler(msg, app.GetMessage("SDE0707") & " " & app.GetMessage("SDE0516"), MsgBoxStyle.Information)
                        End If
                    End If

                    Return outputTop ' should not be used!!!
                Else
                    log(System.Reflection.MethodBase.GetCurrentMethod, 2, "successfullyPerformedAccessOperation ended unsuccessfully")
                End If
            End If
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 2)
        End Try
        ' Reached when the collection is Nothing, the access operation found no tables, or an
        ' exception was handled.
        Return Nothing
    End Function

    ''' <summary>
    ''' Scans the "Egflf_GetLocked" table of a checkout response for modelFullName, compared with
    ''' stringEqualsIgnoreCase.
    ''' </summary>
    Public Function objectWasCheckedOut(ByVal pOutput As CalroTec.IXPlmDocument, ByVal modelFullName As String) As Boolean
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)
        ' pOutput and its first child are used without the Nothing checks that
        ' successfullyPerformedAccessOperation applies, so callers must pass a complete response.
        Dim tableOK As CalroTec.IFieldCollectionTable = tableGetValues("Egflf_GetLocked", pOutput.Children.Item(1).ParameterList)
        If Not tableOK Is Nothing Then
            For Each fc As CalroTec.IFieldCollection In tableOK
                Dim fn As String = fc.getItemByName2("ModelFullName")
                If stringEqualsIgnoreCase(modelFullName, fn) Then
                    log(System.Reflection.MethodBase.GetCurrentMethod, 10, "Object was checked out")
                    logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)
                    Return True
                End If
            Next
        End If
        log(System.Reflection.MethodBase.GetCurrentMethod, 10, "Object NOT checked out")
        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)
        Return False
    End Function

    ''' <summary>
    ''' Reads up to four named tables from the response's first child and hands each non-empty one
    ''' to the caller as a clone. It returns True if at least one was found. A Nothing or empty
    ''' table name skips that slot, and an untouched ByRef table keeps whatever the caller passed
    ''' in.
    ''' </summary>
    Private Function successfullyPerformedAccessOperation(ByVal pOutput As CalroTec.IXPlmDocument,
                                                          ByVal tableNameOK As String,
                    ByRef fieldCollectionTableOK As CalroTec.IFieldCollectionTable,
                                                          ByVal tableNameUnprocessed As String,
                    ByRef fieldCollectionTableUnprocessed As CalroTec.IFieldCollectionTable,
                                                          ByVal tableNameFailed As String,
                    ByRef fieldCollectionTableFailed As CalroTec.IFieldCollectionTable,
                                                          ByVal tableNameAlternate As String,
                    ByRef fieldCollectionTableAlternate As CalroTec.IFieldCollectionTable) As Boolean

        logStart(System.Reflection.MethodBase.GetCurrentMethod, 7)
        Dim retVal As Boolean = False
        ' If the response or its first child's parameter list is missing, the result is False and
        ' no output table is changed.
        If Not pOutput Is Nothing AndAlso Not pOutput.Children Is Nothing AndAlso Not pOutput.Children.Item(1) Is Nothing AndAlso Not pOutput.Children.Item(1).ParameterList Is Nothing Then
            Dim stopwatch As Stopwatch = Nothing
            If (doPerformanceMeasurement) Then
                stopwatch = Stopwatch.StartNew()
            End If
            Dim tableOK As CalroTec.IFieldCollectionTable = tableGetValues(tableNameOK, pOutput.Children.Item(1).ParameterList)
            If Not tableOK Is Nothing Then
                log(System.Reflection.MethodBase.GetCurrentMethod, 7, "Result: OK? " & tableOK.Count)
                ' A clone is handed out rather than the response's own table.
                fieldCollectionTableOK = tableOK.clone()
            End If
            Dim tableUnprocessed As CalroTec.IFieldCollectionTable = tableGetValues(tableNameUnprocessed, pOutput.Children.Item(1).ParameterList)
            If Not tableUnprocessed Is Nothing Then
                log(System.Reflection.MethodBase.GetCurrentMethod, 7, "Result: Unprocessed? " & tableUnprocessed.Count)
                fieldCollectionTableUnprocessed = tableUnprocessed.clone()
            End If
            Dim tableFailed As CalroTec.IFieldCollectionTable = tableGetValues(tableNameFailed, pOutput.Children.Item(1).ParameterList)
            If Not tableFailed Is Nothing Then
                log(System.Reflection.MethodBase.GetCurrentMethod, 7, "Result: Failed? " & tableFailed.Count)
                fieldCollectionTableFailed = tableFailed.clone()
            End If
            Dim tableAlternate As CalroTec.IFieldCollectionTable = tableGetValues(tableNameAlternate, pOutput.Children.Item(1).ParameterList)
            If Not tableAlternate Is Nothing Then
                log(System.Reflection.MethodBase.GetCurrentMethod, 7, "Result: Alternate? " & tableAlternate.Count)
                fieldCollectionTableAlternate = tableAlternate.clone()
            End If
            ' Any single non-empty table is enough for True; e.g. only two unprocessed rows still
            ' returns True even though nothing was locked.
            retVal = Not tableOK Is Nothing Or Not tableUnprocessed Is Nothing Or Not tableFailed Is Nothing Or Not tableAlternate Is Nothing
            If (doPerformanceMeasurement) Then
                doPerformanceOutput(stopwatch, "successfullyPerformedAccessOperation", "Execute VB code")
            End If
        End If
        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 7)
        Return retVal
    End Function

    ''' <summary>
    ''' Returns Nothing for a Nothing or empty name, a missing table, or a table with zero rows, so
    ''' an empty table is treated the same as an absent one.
    ''' </summary>
    Private Function tableGetValues(ByVal tableName As String, ByVal pl As CalroTec.IParameterList) As CalroTec.IFieldCollectionTable
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)
        If (Not String.IsNullOrEmpty(tableName)) Then
            Dim table As CalroTec.ITable = pl.getTable(tableName)
            If (Not table Is Nothing AndAlso Not table.FieldCollectionTable Is Nothing AndAlso table.FieldCollectionTable.Count > 0) Then
                logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)
                Return table.FieldCollectionTable
            End If
        End If
        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the named result table as a filter. A document in xplmDocumentColl is updated only if
    ''' its ModelFullName appears there, compared upper-cased. Drawings are skipped. When readStatus
    ''' is True, documents reserved in the current vault are skipped too.
    ''' </summary>
    Private Sub setReadStatusForProcessedObjects(ByVal pOutput As CalroTec.IXPlmDocument, ByVal xplmDocumentColl As CalroTec.IXPlmDocumentCollection, ByVal readStatus As Boolean, ByVal tableName As String)
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 4)
        If Not pOutput Is Nothing AndAlso Not pOutput.Children Is Nothing AndAlso Not pOutput.Children.Item(1) Is Nothing AndAlso Not pOutput.Children.Item(1).ParameterList Is Nothing Then
            ' The table is read directly here rather than through tableGetValues, so an empty
            ' table still passes and simply matches nothing.
            Dim table As CalroTec.ITable = pOutput.Children.Item(1).ParameterList.getTable(tableName)
            If Not table Is Nothing AndAlso Not table.FieldCollectionTable Is Nothing Then
                If (readStatus) Then
                    ' File details for the whole collection are fetched in bulk before the loop,
                    ' which then checks each document's vault reservation.
                    getFileDetailsBulk(xplmDocumentColl)
                End If
                Dim stopwatch As Stopwatch = Nothing
                If (doPerformanceMeasurement) Then
                    stopwatch = Stopwatch.StartNew()
                End If
                ' Building the lookup once makes the loop over the collection one dictionary check
                ' per document instead of a scan of the table.
                Dim fcDict As Dictionary(Of String, CalroTec.IFieldCollection) = fillProcessedDictionary(table.FieldCollectionTable)
                For Each singleDocument As CalroTec.IXPlmDocument In xplmDocumentColl
                    If Not singleDocument Is Nothing AndAlso Not singleDocument.ParameterList Is Nothing AndAlso Not singleDocument.ParameterList.FieldCollection Is Nothing Then
                        Dim modelType As String = singleDocument.ParameterList.FieldCollection.getItemByName2("ModelType")
                        ' The comparison is case-sensitive, so only a ModelType of exactly
                        ' "DRAWING" is excluded.
                        If (Not "DRAWING".Equals(modelType)) Then   ' do not change read status of drawings to false -> avoid recursion!
                            Dim modelFullName As String = singleDocument.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                            ' Keys were upper-cased in fillProcessedDictionary, so the name is
                            ' upper-cased here to match; "Part.MI" matches a row "PART.mi".
                            If Not String.IsNullOrEmpty(modelFullName) AndAlso fcDict.ContainsKey(modelFullName.ToUpper()) Then
                                ' With readStatus False the call is always made; with True it is
                                ' made only when the document is not reserved in the current
                                ' vault.
                                If Not (readStatus AndAlso isReserverdInCurrentVault(singleDocument.ParameterList.FieldCollection)) Then
                                    Dim parcelPath As String = singleDocument.ParameterList.FieldCollection.getItemByName2("ParcelPath")
                                    log(System.Reflection.MethodBase.GetCurrentMethod, 5, "SD: Calling SetReadStatus for " & parcelPath & " with status " & readStatus.ToString())
                                    ' The document's ParcelPath, not its ModelFullName, identifies
                                    ' the object to sde.
                                    sde.SetReadStatus(parcelPath, readStatus)
                                End If
                            End If
                        End If
                    End If
                Next
                If (doPerformanceMeasurement) Then
                    doPerformanceOutput(stopwatch, "SetReadStatus ", "Execute SD call")
                End If
            End If
        End If
        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 4)
    End Sub

    ''' <summary>
    ''' Maps each row's upper-cased ModelFullName to its row for case-insensitive lookup.
    ''' </summary>
    Private Function fillProcessedDictionary(ByVal fct As CalroTec.IFieldCollectionTable) As System.Collections.Generic.Dictionary(Of String, CalroTec.IFieldCollection)
        Dim smModelFullName As String
        Dim fcDict As Dictionary(Of String, CalroTec.IFieldCollection) = New Dictionary(Of String, CalroTec.IFieldCollection)()
        For Each fc As CalroTec.IFieldCollection In fct
            smModelFullName = fc.getItemByName2("ModelFullName").ToUpper()
            ' Dictionary.Add throws ArgumentException on a repeated key, e.g. rows "a.mi" and
            ' "A.MI", which would end setReadStatusForProcessedObjects early.
            fcDict.Add(smModelFullName, fc)
        Next
        Return fcDict
    End Function

End Module
