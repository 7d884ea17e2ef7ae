''' <summary>
''' Dispatches a named event to methods of one shared CMainModule object, using the event's entry in
''' the transaction file as the list of methods to run.
''' </summary>
Module MEvent

    ''' <summary>
    ''' A single instance lives as long as the module, so every dispatched method runs on the same
    ''' object across events.
    ''' </summary>
    Private m_MainModule As New CMainModule
    ''' <summary>
    ''' The value is copied from MGlobal.transactionFile when the module's fields are initialized,
    ''' so a later change to the global is not seen here.
    ''' </summary>
    Private m_TransactionFile As String = MGlobal.transactionFile

    ''' <summary>
    ''' Runs the methods that the event's transaction (alias = event name) lists in its table Methods: automate "1" runs
    ''' the CMainModule method, "2" asks the question first, "0" skips it. An event without a transaction returns False.
    ''' </summary>
    Public Function HandleEvent(eventName As String, ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim aRes As Boolean = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)
            log(3, "eventName=" & eventName)
            log(10, "INPUT", pInput)

            ' A fresh CXPlmUtilities is created, so dispatch does not depend on MGlobal.utilities
            ' being set. A missing entry returns False, and Finally still logs the end.
            Dim paramList As CalroTec.IParameterList = New SolmeTro.CXPlmUtilities().GetXmlParameterList(m_TransactionFile, eventName, Nothing)
            If paramList Is Nothing Then Return False

            Dim methodsTable As CalroTec.ITable = paramList.TableCollection.getItemByName("Methods")
            If methodsTable IsNot Nothing Then
                ' Rows run in table order. Any automate value other than 1 or 2 skips the row, and
                ' OrElse and AndAlso show the question only for 2.
                For Each fColl As CalroTec.IFieldCollection In methodsTable.FieldCollectionTable
                    Dim methodName As String = fColl.getItemByName2("methodName")
                    Dim automateGet As String = fColl.getItemByName2("automate")
                    Dim question As String = fColl.getItemByName2("question")
                    log(9, "methodName=" & methodName & " automate=" & automateGet & " question=" & question)
                    If automateGet = "1" OrElse (automateGet = "2" AndAlso MsgBox(question, MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = vbYes) Then
                        ' CallByName resolves methodName at run time. An exception here stops the
                        ' remaining rows and goes to errorhandler, and False is returned.
                        CallByName(m_MainModule, methodName, CallType.Method, pInput, pOutput)
                    End If
                Next
            End If
            aRes = True
        Catch e As Exception
            log(2, e)
            errorhandler(e)
        Finally
            logEnd(2)
        End Try
        Return aRes
    End Function

End Module
