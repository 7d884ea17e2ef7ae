' Runs a state change for one model document through the PDMP connector. The method checks the
' vault and connection, then takes the first model from either the AutoCAD selection or the input
' document's children. It resolves that model's checkout state, asking the user before checking in
' a temporary checkout. It then builds a header document with one child, both filled from the
' transaction file, and sends it in a single connector call.
Option Explicit On
Option Strict On

Imports CalroTec
Imports SolmeTro

Module MState

    Public Function changeState(ByVal pInputData As IXPlmDocument) As Boolean

        Dim isTempCheckedOut As Boolean

        Try
            ' Paired with logEnd in Finally, so every exit closes the level 2 log block, including
            ' early returns and rethrown exceptions.
            logStart(System.Reflection.MethodInfo.GetCurrentMethod(), 2)

            ' Outside the vault nothing is attempted and the function falls through to return
            ' True.
            If isDocumentInVault(Nothing) Then

                Dim selectedModels As IXPlmDocumentCollection = Nothing
                Dim updatedDocs As Dictionary(Of String, IXPlmDocument) = Nothing

                If Not connect("") Then
                    Return False
                End If

                'If input data is nothing, reads the selected models
                If pInputData Is Nothing Then
                    selectedModels = autoCADConnector.GetSelectedModels()
                Else
                    selectedModels = pInputData.Children
                End If

                If selectedModels IsNot Nothing Then
                    ' The collection is indexed from 1, and only this first model is processed.
                    Dim selectedModel As IXPlmDocument = selectedModels(1)

                    ' isTempCheckedOut is filled by reference, which separates a temporary
                    ' checkout from an ordinary one; an ordinary checkout throws below and is
                    ' logged and rethrown.
                    Dim fileCheckedOut As Boolean = isCheckedOut(selectedModel, isTempCheckedOut)
                    If isTempCheckedOut Then
                        'File opened for read with temp check out (if existing)

                        'If temp checked out ask user
                        If MsgBox(utilities.GetMessage("PDMP0094"), MsgBoxStyle.YesNo, utilities.GetMessage("PDMP0023")) = MsgBoxResult.Yes Then
                            If Not checkin(pInputData) Then
                                Return False
                            Else
                                'make sure to act upon the updated version
                                If isCheckedOut(selectedModel, isTempCheckedOut) Then
                                    ' Still checked out after check-in means the current version
                                    ' can't be used, so the change is abandoned.
                                    Return False
                                End If
                            End If
                        Else
                            Return True
                        End If

                    ElseIf fileCheckedOut Then
                        'File opened for read without temp check out (nothing to do)
                        Throw New Exception("changeState: file was checked out from another user")
                    End If

                    Dim headerDoc As IXPlmDocument = New CXPlmDocumentClass
                    ' The header uses the "changeStates" entry with no model, while the child
                    ' below uses "changeState" filled from the selected model; either list missing
                    ' aborts with False.
                    headerDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "changeStates", Nothing)
                    If headerDoc.ParameterList Is Nothing Then
                        Return False
                    End If
                    log(3, "HEADDOCUMENT", headerDoc)

                    selectedModel.ParameterList.FieldCollection.getItemByName2("ModelFullName")

                    Dim childDoc As IXPlmDocument = New CXPlmDocumentClass

                    childDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "changeState", selectedModel)
                    If childDoc.ParameterList Is Nothing Then
                        Return False
                    End If
                    log(3, "CHILDDOCUMENT", childDoc)
                    If headerDoc.Children Is Nothing Then
                        ' Created on demand so the Add below has a collection to hold the single
                        ' child.
                        headerDoc.Children = New CXPlmDocumentCollectionClass
                    End If
                    headerDoc.Children.Add(childDoc)

                    Dim result As IXPlmDocument = pdmpConnector.InvokeMethod(headerDoc)
                    log(3, "OUTPUT", result)

                    If updatedDocs IsNot Nothing Then
                        'Updates the input data structure with data from the output data structure
                        If result.Children IsNot Nothing AndAlso
                            result.Children(1) IsNot Nothing AndAlso
                            result.Children(1).ParameterList IsNot Nothing Then

                            'Updates status
                            If Not updateInputDocuments(result.Children(1).ParameterList.TableCollection.getItemByName("Ecsflf_GetChanged"), updatedDocs) Then
                                Return False
                            End If
                        End If
                    End If

                End If

            End If

            Return True

        Catch ex As Exception
            log(2, ex)
            ' A bare Throw keeps the original stack trace after logging.
            Throw
        Finally
            logEnd(2)
        End Try

    End Function

End Module
