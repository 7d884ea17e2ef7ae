''' <summary>
''' Changes the lifecycle state of one CAD document through the connector, returning True only when
''' every step succeeds. It reads the model path from the document's parameters, checks that the
''' path is in the vault, that the file exists and that a connection opens, then offers to check in
''' a checked-out document first. It builds a request from two transaction-file parameter lists,
''' with the document as the single child, and passes it to the connector. Any failure leaves
''' through Exit Try with the result still False, and some paths first record a message in
''' g_sErrorMsg.
''' </summary>
Module MState
    '''<summary>
    ''' Changing lifecycle state
    '''</summary>
    Public Function changeState(ByRef pDoc As CalroTec.IXPlmDocument) As Boolean
        ' Starts as False so that each Exit Try below reports failure; only the final step sets
        ' True.
        changeState = False
        Try

            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 2)

            ' A missing document is logged, not raised, and the function returns False.
            If Not pDoc Is Nothing Then
                log(2, pDoc.ParameterList)
                ' Every later check works on this path, so an empty value stops processing
                ' straight away.
                Dim sFilePath As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                If String.IsNullOrEmpty(sFilePath) Then
                    log(1, "ModelFullName is empty")
                    g_sErrorMsg = "ModelFullName not set"
                    Exit Try
                End If

                ' A model opened from outside the vault is skipped quietly, with no error message
                ' set.
                If Not modelInVault(sFilePath) Then
                    log(2, "Open of (" & sFilePath & ") from outside SW PDM")
                    Exit Try
                End If

                If Not IO.File.Exists(sFilePath) Then
                    log(1, sFilePath & " does not exists")
                    g_sErrorMsg = sFilePath & " does not exists"
                    Exit Try
                End If

                If Not connect(sFilePath) Then
                    log(2, "connect failed")
                    Exit Try
                End If
                ' A checked-out document must be checked in before its state can change, and the
                ' user may decline.
                If MAccess.isCheckedOut(pDoc) Then

                    Dim sMessage As String = String.Format(xplmApp.GetMessage("PDMP0095"), sFilePath)

                    If MsgBox(sMessage, MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, xplmApp.GetMessage("R0091")) = MsgBoxResult.Cancel Then
                        log(2, sMessage & " ==> user cancelled")
                        Exit Try
                    Else


                        ' Builds a save request for this document alone, with traversal off so
                        ' related documents are not included.
                        Dim pDocCol As CalroTec.IXPlmDocumentCollection = New CalroTec.CXPlmDocumentCollection
                        Dim pParameterList As New CalroTec.CParameterList
                        Dim pFldCol As CalroTec.IFieldCollection = New CalroTec.CFieldCollection

                        pFldCol.AddField("doTraverse", "false")

                        pFldCol.AddField("RootDocument", pDoc)
                        pDocCol.Add(pDoc)

                        pFldCol.AddField("Documents", pDocCol)
                        pParameterList.FieldCollection.Update(pFldCol)

                        Dim sCheckinMessage As String = xplmApp.GetMessage("PDMP0029")
                        ' On failure, shows the global error if one was set and a generic check-in
                        ' message otherwise.
                        If Not save(pParameterList, 0) Then
                            If String.IsNullOrEmpty(g_sErrorMsg) Then
                                messageboxhandler(sCheckinMessage, "SOLIDWORKS PDM - CAD connector", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground)
                            Else
                                messageboxhandler(g_sErrorMsg, "SOLIDWORKS PDM - CAD connector", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground)
                            End If
                            Exit Try
                        Else
                            ' If the document is still checked out after a save reported success,
                            ' the state change is abandoned.
                            If MAccess.isCheckedOut(pDoc) Then
                                Exit Try
                            End If

                        End If


                    End If
                End If

                ' The parent's parameters come from the changeStates section; the child's come
                ' from the changeState section and are tied to pDoc.
                Dim pTopDoc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
                pTopDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "changeStates", Nothing)
                If pTopDoc.ParameterList Is Nothing Then
                    Exit Try
                End If
                Dim pChildDoc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
                pChildDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "changeState", pDoc)
                If pChildDoc.ParameterList Is Nothing Then
                    Exit Try
                End If
                pTopDoc.Children = New CalroTec.CXPlmDocumentCollection
                pTopDoc.Children.Add(pChildDoc)

                ' The connector call runs in the change-state context and returns a tree shaped
                ' like the request.
                Dim pResult As CalroTec.IXPlmDocument = pdmpConnectorInvoke(pTopDoc, g_ContextIdentifierEnum.changeStateContext)

                pTopDoc = Nothing

                ' Success requires the child at index 1 to hold a non-empty table collection; any
                ' missing link counts as no response.
                If pResult IsNot Nothing AndAlso
                                pResult.Children IsNot Nothing AndAlso
                                pResult.Children.Item(1) IsNot Nothing AndAlso
                                pResult.Children.Item(1).ParameterList IsNot Nothing AndAlso
                                pResult.Children.Item(1).ParameterList.TableCollection IsNot Nothing AndAlso
                                pResult.Children.Item(1).ParameterList.TableCollection.Count <> 0 Then
                    'no action we have a response
                    ' continue
                Else
                    ' Keeps an error that was already recorded and falls back to a generic message
                    ' only when none exists.
                    If String.IsNullOrEmpty(g_sErrorMsg) Then
                        g_sErrorMsg = xplmApp.GetMessage("PDMP0037")
                    End If
                    Exit Try

                End If
            Else
                log(2, "Input is Nothing")
                Exit Try
            End If

            changeState = True
            Exit Try
        Catch ex As Exception
            errorhandler(ex)
        Finally
            ' Runs on every exit path, including exceptions, so each logStart has a matching end.
            logEnd(2)
        End Try
    End Function
End Module
