''' <summary>
''' The entry the framework creates by ProgId (XPlmNXCustomerScriptEngine.CScriptEngine); it calls the hooks of
''' CMainModule by name.
''' </summary>
<ComClass()>
Public Class CScriptEngine

    Private m_MainModule As New CMainModule

    Public Sub RunMacro(methodName As String, ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList)
        CallByName(m_MainModule, methodName, CallType.Method, pInput, pOutput)
    End Sub

    Public Sub RunMacro2(methodName As String, ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
        CallByName(m_MainModule, methodName, CallType.Method, pInput, pOutput)
    End Sub

    Public Sub New()
        initApplication()
    End Sub

    Public Sub Destroy()
        releaseApplication()
    End Sub

End Class
