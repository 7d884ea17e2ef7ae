' Requests a state change for the current selection through the PDMP connector and reports whether
' the request was sent. It checks the vault and the connection, then takes the selection's
' children or else the selected models. Only the document at index 1 is checked for check-out and
' sent. It is wrapped in a head document built from the "changeStates" parameters of the parent
' window document, and the call is logged between logStart and logEnd.
Imports System.Reflection
Imports SolmeTro
Imports CalroTec
Imports XPlmInventorConnector
Imports XPlmInventorApprenticeConnector


Module MState
    Public Function changeState() As Boolean
        Try
            Dim success As Boolean = False

            logStart(MethodBase.GetCurrentMethod, 2)
            If Not isDocumentInVault1(Nothing) Then
                Return success
            End If
            If Not connect("") Then
                Return False
            End If
            Dim modelDoc As IXPlmDocument
            Dim docs As IXPlmDocumentCollection
            Dim selDoc As IXPlmDocument = getSelection(inventorConnector.GetAddInObject("XPlmInventorAddin.CXPlmAddin"))
            ' A selection with children sends its children; otherwise the selected models are
            ' used.
            If Not selDoc Is Nothing AndAlso Not selDoc.Children Is Nothing AndAlso selDoc.Children.Count > 0 Then
                docs = selDoc.Children
            Else
                docs = getSelectedModels_Inventor()
            End If
            If Not docs Is Nothing AndAlso docs.Count > 0 Then
                Dim parentDoc As IXPlmDocument = getParentWindowHandleDoc()

                Dim doc As IXPlmDocument = New CXPlmDocument()
                doc.ParameterList = getXMLParameterList("changeStates", parentDoc)
                If doc.ParameterList Is Nothing Then
                    Return False
                End If
                log(3, "HEADDOCUMENT", doc)

                modelDoc = docs(1)
                Dim checkedOutByMe As Boolean = False
                Dim docCheckedOut As Boolean = isCheckedOut(modelDoc, checkedOutByMe)
                ' If the current user holds the check-out, they are asked to check in first;
                ' answering No ends with True and nothing is sent.
                If checkedOutByMe Then
                    If MsgBox(utilities.GetMessage("PDMP0094"), vbQuestion Or vbYesNo, utilities.GetMessage("PDMP0023")) = MsgBoxResult.Yes Then
                        If Not checkin(True) Then
                            Return False
                        End If
                        ' Stops if the document is still checked out after check-in.
                        If isCheckedOut(modelDoc, checkedOutByMe) Then
                            Return False
                        End If
                    Else
                        Return True
                    End If
                ElseIf docCheckedOut Then
                    Throw New Exception("changeState: file was checked out from another user")
                End If

                Dim childDoc As IXPlmDocument = New CXPlmDocument()
                childDoc.ParameterList = getXMLParameterList("changeState", modelDoc)
                If childDoc.ParameterList Is Nothing Then
                    Return False
                End If
                log(3, "CHILDDOCUMENT", childDoc)

                doc.Children = New CXPlmDocumentCollection()
                doc.Children.Add(childDoc)

                ' The result document is only logged, not inspected.
                Dim resultDoc As IXPlmDocument = pdmpConnector.InvokeMethod(doc)
                log(3, "OUTPUT", resultDoc)
                success = True
            End If
            ' Stays False when no documents were found.
            Return success
        Catch ex As Exception
            log(2, ex)
            Throw
        Finally
            logEnd(2)
        End Try
    End Function
End Module
