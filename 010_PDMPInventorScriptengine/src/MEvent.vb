Imports System.Reflection
Imports CalroTec
Imports XPlmInventorConnector
Imports PDMPConnector
Imports Microsoft.Win32

''' <summary>
''' These are the hooks called for vault events. Every On* body is empty: each returns at once and
''' leaves pOutput unchanged. HandleEvent runs the methods listed for an Inventor event.
''' </summary>
Module MEvent

    ''' <summary>
    ''' This is the mainmodule for handling events 
    ''' </summary>
    Dim m_MainModule As CMainModule = New CMainModule

    ''' <summary>
    ''' This is copied from transactionFile when the module is first used. Reassigning
    ''' transactionFile later does not change this field.
    ''' </summary>
    Dim m_TransactionFile As String = transactionFile

    ''' <summary>
    ''' On Error routes any runtime error in the body to errorhandler. That is the only error path
    ''' these hooks have, and all of them follow the same pattern.
    ''' </summary>
    Public Sub OnPostAdd(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        ' Exit Sub keeps the normal path from falling through into the handler label below.
        Exit Sub

' Reached only by a jump from On Error. After errorhandler returns, End Sub ends the hook
' normally, so the caller sees no exception unless errorhandler itself raises one.
ErrorHandler:
        errorhandler()
    End Sub


    ''' <summary>
    ''' pOutput is passed ByVal, but it is an interface reference. Setting items on it would change
    ''' the caller's list object, while assigning a new list to pOutput would not reach the caller.
    ''' </summary>
    Public Sub OnPreAdd(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        ' Code added to a hook has to go between On Error and this Exit Sub. Anything placed after
        ' Exit Sub runs only on the error path, and only if it comes after the label.
        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnMenu(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnSerialNo(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreLock(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPostLock(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreUnlock(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPostUnlock(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub


    Public Sub OnPreUndoLock(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPostUndoLock(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler

        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreState(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreDelete(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub


    Public Sub OnPostDelete(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreRename(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPostRename(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreShare(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPostShare(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreCopy(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPostCopy(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreMove(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPostMove(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnInstallAddin(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnUninstallAddin(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreGet(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler

        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub


    Public Sub OnPostGet(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler

        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreAddFolder(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler

        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPostAddFolder(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreDeleteFolder(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub


    Public Sub OnPostDeleteFolder(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreRenameFolder(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPostRenameFolder(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreMoveFolder(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPostMoveFolder(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreCopyFolder(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub


    Public Sub OnPostCopyFolder(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnCardButton(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub


    Public Sub OnCardInput(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    ''' <summary>
    ''' Like every hook above, this one neither calls HandleEvent nor uses m_MainModule. In the
    ''' shown code, m_MainModule is touched only by HandleEvent.
    ''' </summary>
    Public Sub OnCardListSrc(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    ''' <summary>
    ''' Runs the methods that the Methods table of the event's transaction lists (columns methodName, automate,
    ''' question): automate "1" runs the CMainModule method with the event's lists, "2" runs it when the user
    ''' answers Yes to the question, "0" skips it. An event without a transaction returns False.
    ''' </summary>
    Public Function HandleEvent(eventName As String, ByRef pInput As IParameterList, ByRef pOutput As IParameterList) As Boolean
        ' aRes becomes True only once every row has been handled. Any exception leaves it False.
        Dim aRes As Boolean = False
        Try
            ' The level-2 logStart is paired with logEnd(2) in Finally. Every exit therefore
            ' closes the log scope, including the early Return False and a caught exception.
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)
            log(3, "eventName=" & eventName)
            log(10, pInput)

            Dim pUtilities As New SolmeTro.CXPlmUtilities
            ' The section named eventName is read from m_TransactionFile, the path captured when
            ' the module was first used. A Nothing result is how the code recognises an event with
            ' no transaction.
            Dim paramList As IParameterList = pUtilities.GetXmlParameterList(m_TransactionFile, eventName, Nothing)
            ' Return inside Try still runs Finally, so logEnd(2) happens here too.
            If (paramList Is Nothing) Then Return False

            ' A missing Methods table is not an error. The loop is skipped and HandleEvent still
            ' returns True.
            Dim methodsTable As ITable = paramList.TableCollection.getItemByName("Methods")
            If (Not methodsTable Is Nothing) Then
                ' Rows run in table order against the same pInput and pOutput. A later macro sees
                ' whatever earlier macros left in those lists. For example, with rows whose
                ' automate values are "1", "0" and "2": the first runs, the second is skipped, and
                ' the third asks its question first.
                For Each fColl As IFieldCollection In methodsTable.FieldCollectionTable
                    Dim methodName As String = fColl.getItemByName2("methodName")
                    Dim automateGet As String = fColl.getItemByName2("automate")
                    Dim question As String = fColl.getItemByName2("question")
                    log(9, "methodName=" & methodName & " automate=" & automateGet & " question=" & question)

                    ' The check is an exact string comparison. Any value other than "1" or "2"
                    ' falls through and skips the row, including " 1", "true" or an empty value,
                    ' not just "0".
                    If automateGet = "1" Then
                        ' Every call uses the single module-level m_MainModule instance. Any state
                        ' that object keeps carries over between rows and between events.
                        CScriptEngine.CallMacro(m_MainModule, methodName, pInput, pOutput)
                    ElseIf automateGet = "2" Then
                        ' MsgBox is modal and blocks until the user answers. No skips only this
                        ' row, and the loop continues with the next one.
                        If MsgBox(question, MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            CScriptEngine.CallMacro(m_MainModule, methodName, pInput, pOutput)
                        End If
                    End If
                Next
            End If
            ' Reached only if no row threw.
            aRes = True
        Catch e As Exception
            ' An exception from any row, or from reading the tables, stops the remaining rows.
            ' Macros that already ran keep whatever changes they made to pInput and pOutput.
            errorhandler(e)
        Finally
            ' Runs on success, on the early return and after the catch, which keeps the log levels
            ' balanced.
            logEnd(2)
        End Try
        ' False means either that there was no transaction for the event or that an exception
        ' occurred. True means the Methods rows, if any, were processed without an exception.
        Return aRes
    End Function
End Module
