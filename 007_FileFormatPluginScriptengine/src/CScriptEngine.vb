Imports System.Runtime.InteropServices

''' <summary>
''' The engine the vault calls for its file-format requests (ProgId
''' FileFormatPluginScriptengine.CScriptEngine): RunMacro2 runs the CMainModule method of that name.
''' </summary>
<ComVisible(True)>
Public Class CScriptEngine
    ''' <summary>
    ''' Each engine instance has its own CMainModule, and RunMacro2 reaches its methods by name
    ''' through CallByName.
    ''' </summary>
    Private m_MainModule As New CMainModule

    Public Sub New()
        MUtilities.initApplication()
    End Sub

    Public Sub RunMacro2(ByVal methodName As String, ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
        Try
            ' Cleared first so that a message left over from an earlier macro is not reported for
            ' this one.
            MGlobal.errorMessage = Nothing
            Dim result As Object = CallByName(m_MainModule, methodName, CallType.Method, New Object() {pInput, pOutput})
            ' Anything but a Boolean True counts as failure: a False from AttribSet with no
            ' errorMessage set gives "Result of function AttribSet is false."
            If Not (TypeOf result Is Boolean AndAlso CBool(result)) Then
                addErrorMessageField(pOutput, If(MGlobal.errorMessage, "Result of function " & methodName & " is false."))
            End If
        Catch exc As Exception
            MUtilities.errorhandler(exc)
            addErrorMessageField(pOutput, "Exception in RunMacro2 of function " & methodName & ": " & exc.Message)
        End Try
    End Sub

    Private Sub addErrorMessageField(ByVal pOutput As CalroTec.CXPlmDocument, ByVal msg As String)
        ' The field is added only when an output document exists; a missing parameter list is
        ' created first.
        If pOutput Is Nothing Then Return
        If pOutput.ParameterList Is Nothing Then pOutput.ParameterList = New CalroTec.CParameterList
        pOutput.ParameterList.FieldCollection.AddField("ErrorMessage", msg)
    End Sub

End Class
