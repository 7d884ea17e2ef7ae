' Dispatches a named event to methods of one shared CMainModule instance, taking the method list
' from the event's transaction in the transaction file. The listed methods run in table order, and
' each receives the same caller's input and output lists.
Imports SolmeTro

Module MEvent

    ''' <summary>
    ''' One instance serves every event, so any state it holds carries over between calls.
    ''' </summary>
    Private m_MainModule As New CMainModule
    ''' <summary>
    ''' This value is copied once when the module initializes, so later changes to transactionFile
    ''' are not seen here.
    ''' </summary>
    Private m_TransactionFile As String = transactionFile

    ''' <summary>
    ''' Runs the methods that the Methods table of the event's transaction lists (written after 018's HandleEvent).
    ''' </summary>
    Public Function HandleEvent(eventName As String, ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim aRes As Boolean = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)
            log(System.Reflection.MethodBase.GetCurrentMethod, 3, "eventName=" & eventName)
            log(System.Reflection.MethodBase.GetCurrentMethod, 10, pInput)

            Dim pUtilities As New CXPlmUtilities
            Dim paramList As CalroTec.IParameterList = pUtilities.GetXmlParameterList(m_TransactionFile, eventName, Nothing)
            ' An event with no transaction returns False, while an event without a Methods table
            ' still returns True.
            If (paramList Is Nothing) Then Return False

            Dim methodsTable As CalroTec.ITable = paramList.TableCollection.getItemByName("Methods")
            If (Not methodsTable Is Nothing) Then
                For Each fColl As CalroTec.IFieldCollection In methodsTable.FieldCollectionTable
                    Dim methodName As String = fColl.getItemByName2("methodName")
                    Dim automateGet As String = fColl.getItemByName2("automate")
                    Dim question As String = fColl.getItemByName2("question")
                    log(System.Reflection.MethodBase.GetCurrentMethod, 9, "methodName=" & methodName & " automate=" & automateGet & " question=" & question)

                    ' "1" runs the method, "2" runs it only if the user answers Yes, any other value skips it.
                    If automateGet = "1" OrElse (automateGet = "2" AndAlso MsgBox(question, MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes) Then
                        ' The method is called late-bound by its name. An exception from any
                        ' listed method stops the remaining rows and makes HandleEvent return
                        ' False.
                        CallByName(m_MainModule, methodName, CallType.Method, pInput, pOutput)
                    End If
                Next
            End If

            aRes = True
        Catch e As Exception
            errorhandler(e)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 2)
        End Try
        Return aRes
    End Function

End Module
