Imports System.Runtime.InteropServices
Imports CalroTec

''' <summary>
''' The engine's start: the framework and 005's ribbon and events create it by its ProgId and call RunMacro or RunMacro2,
''' which run the CMainModule method of that name. An error ends as the field ErrorMessage of the output.
''' </summary>
<ComVisible(True), ProgId("PDMPAutoCADScriptEngine.CScriptEngine")>
Public Class CScriptEngine
    Private m_MainModule As New CMainModule

    Public Sub New()
        initLogging()
    End Sub

    Public Sub RunMacro(ByVal methodName As String, ByRef pInput As CParameterList, ByRef pOutput As CParameterList)
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            log(1, "methodName = " & methodName, pInput)
            ' PDMPErrorSilent 1 keeps errors out of message boxes: they come back as ErrorMessage.
            errorHandlerType = Val(New SolmeTro.CXPlmUtilities().GetProperty("PDMPErrorSilent"))
            CallByName(m_MainModule, methodName, CallType.Method, pInput, pOutput)
        Catch ex As Exception
            log(1, ex)
            errorhandler(ex)
        Finally
            If Not String.IsNullOrEmpty(errorMessage) Then pOutput.FieldCollection.AddField("ErrorMessage", errorMessage)
            errorMessage = Nothing
            logEnd(1)
        End Try
    End Sub

    Public Sub RunMacro2(ByVal methodName As String, ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Dim pIn As CParameterList = pInput.ParameterList
        Dim pOut As CParameterList = pOutput.ParameterList
        RunMacro(methodName, pIn, pOut)
    End Sub

    Public Sub Destroy()
        releaseApplication()
    End Sub

End Class
