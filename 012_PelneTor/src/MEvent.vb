' Runs the handlers that the transaction XML file lists for a named event, user exit or debug
' function. Each entry point looks up the entry with that name, reads its Methods table and works
' through the rows in table order. HandleEvent calls methods by name on one shared CMainModule
' instance. HandleUserExit and HandleDebugFunction run script macros through RunMacro2, after
' first placing a RETURN structure with TYPE and MESSAGE fields in pOutput. HandleEvent and
' HandleUserExit pass exceptions to errorhandler, while HandleDebugFunction rethrows them to its
' caller.
Imports System.Runtime.InteropServices

Module MEvent
    ''' <summary>
    ''' Created once for the module and reused by every HandleEvent call, so any state the called
    ''' methods keep on this instance carries over from one event to the next.
    ''' </summary>
    Private m_MainModule As CMainModule = New CMainModule()

    ''' <summary>
    ''' action handler for the standard events
    ''' </summary>
    ''' <param name="eventName"></param>
    ''' <param name="pInput"></param>
    ''' <param name="pOutput"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HandleEvent(eventName As String, ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument) As Boolean
        ' Stays False unless an entry for eventName exists and the loop finishes; an exception
        ' leaves it False through the Catch.
        HandleEvent = False

        Try
            logStart()

            ' Methods for the standard events
            ' Remark: if you define your own events, you have to create your method procedures yourself in MEvent.vb
            ' MainAction, Save, Cancel, Open, PostLogin, PreLogin, NewVault, CheckOut, UndoCheckOut, CheckIn, GetLatest,
            ' Relations, ViewFile, Load, Create, NewFile, NewDataCard, SaveAs, ShowHistory, CheckStatus, User Exit1, UserExit2...

            Dim objUtility As SolmeTro.CXPlmUtilities = New SolmeTro.CXPlmUtilities

            ' we have an entry in the PDMPNXTransaction.xml
            Dim pTransactionParam As CalroTec.CParameterList
            ' Nothing here means no handlers are configured for the event, and the function
            ' returns False without doing anything else.
            pTransactionParam = objUtility.GetXmlParameterList(transactionXmlFile, eventName, Nothing)

            If Not pTransactionParam Is Nothing Then
                Dim pTransactionTable As CalroTec.CTable

                ' A missing Methods table is not treated as an error: the entry alone is enough
                ' for HandleEvent to return True.
                pTransactionTable = pTransactionParam.TableCollection.getItemByName("Methods")
                If Not pTransactionTable Is Nothing Then
                    Dim pTransactionField As CalroTec.CFieldCollection
                    ' Rows run in table order; the first call that throws jumps to the Catch, so
                    ' the rows after it are skipped.
                    For Each pTransactionField In pTransactionTable.FieldCollectionTable
                        ' Each row is one handler: methodName names the method, automate selects
                        ' the mode, and question is the prompt text, which only mode 2 uses.
                        Dim methodName As String = pTransactionField.getItemByName2("methodName")
                        Dim methodActionType As String = pTransactionField.getItemByName2("automate")
                        Dim methodQuestion As String = pTransactionField.getItemByName2("question")

                        ' The mode is compared as text, e.g. automate "2" shows the question and
                        ' calls the method only on Yes; any other value than "0", "1" or "2",
                        ' including an empty one, skips the row without notice.
                        Select Case methodActionType
                            Case "0" ' do nothing
                                ' -----------------------------
                            Case "1" ' execute
                                ' -----------------------------
                                CallByName(m_MainModule, methodName, CallType.Method, pInput, pOutput)

                            Case "2" ' ask and execute
                                ' -----------------------------
                                If MsgBox(methodQuestion, MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                                    ' Late-bound call: methodName must match a public method of
                                    ' CMainModule that accepts the two documents, as in mode 1,
                                    ' otherwise CallByName throws and the Catch ends the event.
                                    CallByName(m_MainModule, methodName, CallType.Method, pInput, pOutput)
                                End If
                            Case Else

                        End Select
                    Next
                End If
                HandleEvent = True
            End If
        Catch ex As Exception
            ' error handling
            errorhandler(ex)
        Finally
            ' Runs on every exit path, including exceptions, and pairs with the logStart call at
            ' the top.
            logEnd()
        End Try
    End Function
    ''' <summary>
    ''' HandleUserExit
    ''' 
    ''' </summary>
    ''' <param name="userExitName"></param>
    ''' <param name="pInput"></param>
    ''' <param name="pOutput"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HandleUserExit(userExitName As String, ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument) As Boolean
        ' Returns True only when an entry named userExitName is found; once created, the RETURN
        ' structure stays in pOutput whatever the outcome.
        HandleUserExit = False

        Try
            logStart()
            Dim objUtility As SolmeTro.CXPlmUtilities = New SolmeTro.CXPlmUtilities
            Dim pTransactionParam As CalroTec.CParameterList = Nothing
            Dim pTransactionTable As CalroTec.CTable
            ' return object
            Dim pStructure As CalroTec.CStructure = New CalroTec.CStructure
            pStructure.Name = "RETURN"
            ' Replaces any parameter list that pOutput carried with a fresh one holding only
            ' RETURN, so the macros start from TYPE S and an empty MESSAGE.
            pOutput.ParameterList = New CalroTec.CParameterList
            pOutput.ParameterList.StructureCollection.Add(pStructure)

            Dim pField As CalroTec.CField = New CalroTec.CField
            pField.Name = "TYPE"
            pField.Value = "S"

            pStructure.FieldCollection.Add(pField)

            Dim returnMessage As CalroTec.CField = New CalroTec.CField
            returnMessage.Name = "MESSAGE"
            returnMessage.Value = ""
            pStructure.FieldCollection.Add(returnMessage)

            ' error handling
            Try

                ' A failed lookup does not end the call: TYPE becomes W, MESSAGE takes the
                ' exception text, pTransactionParam stays Nothing, and the function returns False
                ' with that RETURN in pOutput.
                pTransactionParam = objUtility.GetXmlParameterList(MGlobal.transactionXmlFile, userExitName, Nothing)
            Catch exc As Exception
                pField.Value = "W"
                returnMessage.Value = Err.Description
                ' Resets the VB Err object, which was filled when the exception was caught.
                Err.Clear()
            End Try


            If Not pTransactionParam Is Nothing Then

                pTransactionTable = pTransactionParam.TableCollection.getItemByName("Methods")
                If pTransactionTable IsNot Nothing Then
                    ' Every row runs, with no activated check as in HandleDebugFunction; rows are
                    ' typed as Object, so getItemByName2 is resolved at run time.
                    For Each singleTransaction As Object In pTransactionTable.FieldCollectionTable
                        Dim scriptEngine As String = singleTransaction.getItemByName2("scriptengine")
                        Dim transactionName As String = singleTransaction.getItemByName2("methodName")
                        ' pOutput is passed on with RETURN in place; TYPE and MESSAGE are not read
                        ' back here, unlike in HandleDebugFunction.
                        objUtility.RunMacro2(scriptEngine, transactionName, pInput, pOutput)
                    Next
                End If

                HandleUserExit = True
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

    End Function
    ''' <summary>
    ''' HandleDebugFunction
    ''' </summary>
    ''' <param name="debugFunctionName"></param>
    ''' <param name="pInput"></param>
    ''' <param name="pOutput"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HandleDebugFunction(debugFunctionName As String, ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument) As Boolean
        ' Unlike the other two handlers, this one neither logs nor calls errorhandler: any
        ' exception, including a macro that reports E, reaches the caller.
        HandleDebugFunction = False
        Try
            ' To get the the macro name from the XML
            ' Only used in special cases to manipulate variables or documents on a intermediate state im PDMP_NX transaction
            ' if there is an error in the debug function the whole transaction is canceled
            Dim objUtility As SolmeTro.CXPlmUtilities = New SolmeTro.CXPlmUtilities
            Dim pTransactionParam As CalroTec.CParameterList = Nothing
            Dim pTransactionTable As CalroTec.CTable

            Dim pStructure As CalroTec.CStructure = New CalroTec.CStructure
            Dim pField As CalroTec.CField = New CalroTec.CField
            Dim returnMessage As CalroTec.CField = New CalroTec.CField

            ' return object

            pStructure.Name = "RETURN"
            pOutput.ParameterList = New CalroTec.CParameterList
            pOutput.ParameterList.StructureCollection.Add(pStructure)

            pField.Name = "TYPE"
            pField.Value = "S"
            pStructure.FieldCollection.Add(pField)

            returnMessage.Name = "MESSAGE"
            returnMessage.Value = ""
            pStructure.FieldCollection.Add(returnMessage)

            ' error handling

            Try

                pTransactionParam = objUtility.GetXmlParameterList(MGlobal.transactionXmlFile, debugFunctionName, Nothing)
            Catch exc As Exception
                pField.Value = "W"
                ' As in HandleUserExit, a lookup failure is only recorded as TYPE W with the
                ' message, and the function returns False instead of throwing.
                returnMessage.Value = Err.Description
            End Try

            If Not pTransactionParam Is Nothing Then

                pTransactionTable = pTransactionParam.TableCollection.getItemByName("Methods")
                If pTransactionTable IsNot Nothing Then
                    For Each singleTransaction As CalroTec.CFieldCollection In pTransactionTable.FieldCollectionTable
                        Dim scriptEngine As String = singleTransaction.getItemByName2("scriptengine")
                        Dim transactionName As String = singleTransaction.getItemByName2("methodName")
                        Dim methodActivated As String = singleTransaction.getItemByName2("activated").ToUpper

                        ' A row runs only when scriptengine and methodName are not blank and
                        ' activated reads TRUE in any letter case, e.g. "True" passes but "1" or
                        ' "yes" does not.
                        If scriptEngine.Trim.Length <> 0 AndAlso transactionName.Trim.Length <> 0 AndAlso methodActivated = "TRUE" Then
                            objUtility.RunMacro2(scriptEngine, transactionName, pInput, pOutput)

                            ' pField is the TYPE field placed in RETURN above, so a macro that
                            ' sets it to E stops the loop; the later rows do not run, and MESSAGE
                            ' becomes the exception text.
                            If pField.Value = "E" Then
                                Throw New Exception(returnMessage.Value)
                            End If
                        End If
                    Next
                End If

                HandleDebugFunction = True
            End If
        Catch ex As Exception
            ' A bare Throw keeps the original stack trace and leaves handling to the caller.
            Throw
        End Try

    End Function

End Module
