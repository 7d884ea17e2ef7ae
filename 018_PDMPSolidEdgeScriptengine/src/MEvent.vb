' Dispatches a named event to methods of one shared CMainModule instance, as configured in the
' transaction XML file. HandleEvent loads the parameter list for the event and walks the rows of
' its "Methods" table in order. Each row either calls its method late-bound, asks the user first,
' or is skipped. Every call gets the same pInput and pOutput, so a later method sees what an
' earlier one wrote into pOutput.
Imports CalroTec
Imports XPlmComService
Imports SolmeTro


Module MEvent
    Private m_MainModule As New CMainModule
    ''' <summary>
    ''' Set once from MGlobal.transactionFile when the module initialises; a later change to that
    ''' global does not reach this field.
    ''' </summary>
    Private m_TransactionFile As String = transactionFile

    Public Function HandleEvent(eventName As String, ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        Dim aRes As Boolean = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)
            log(3, "eventName=" & eventName)
            log(10, pInput)

            Dim pUtilities As New CXPlmUtilities

            Dim paramList As IParameterList = pUtilities.GetXmlParameterList(m_TransactionFile, eventName, Nothing)

            ' An event with no definition skips aRes = True, so the function returns False without
            ' running anything.
            If (paramList Is Nothing) Then GoTo exit_function

            Dim methodsTable As ITable = paramList.TableCollection.getItemByName("Methods")
            If (Not methodsTable Is Nothing) Then
                For Each fColl As CFieldCollection In methodsTable.FieldCollectionTable
                    Dim methodName As String = fColl.getItemByName2("methodName")
                    Dim automateGet As String = fColl.getItemByName2("automate")
                    Dim question As String = fColl.getItemByName2("question")

                    ' ONLY for Debug: write paramInfos to logfile
                    log(9, "methodName=" & methodName & " automate=" & automateGet & " question=" & question)

                    ' "1" calls the method at once, "2" calls it only after Yes in a question box,
                    ' and "0" or any other value skips the row.
                    If automateGet <> "0" Then
                        If automateGet = "1" Then
                            ' If CallByName throws, for example because methodName is not found,
                            ' the Catch logs it, the remaining rows are skipped and False is
                            ' returned.
                            CallByName(m_MainModule, methodName, CallType.Method, New Object() {pInput, pOutput})
                        End If
                        If automateGet = "2" Then
                            Dim aMsgBoxResult As MsgBoxResult = MsgBox(question, MsgBoxStyle.Question Or MsgBoxStyle.YesNo)
                            If aMsgBoxResult = vbYes Then
                                CallByName(m_MainModule, methodName, CallType.Method, New Object() {pInput, pOutput})
                            End If
                        End If
                    End If
                Next
            End If

            aRes = True

exit_function:
        Catch e As Exception
            errorhandler(e)
        Finally
            logEnd(2)
        End Try
        Return aRes
    End Function

End Module
