Imports System.Runtime.InteropServices

''' <summary>
''' The engine's start: the framework creates it by its ProgId and calls RunMacro (parameter lists)
''' or RunMacro2 (documents). Both call the CMainModule method of that name with the input and
''' output documents; a False result or an exception adds the field ErrorMessage to the output.
''' </summary>
<ComVisible(True), ProgId("PelneTor.CScriptEngine")>
Public Class CScriptEngine
    Private m_MainModule As New CMainModule

    Public Sub RunMacro(ByVal methodName As String, ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList)
        Dim docIn As New CalroTec.CXPlmDocument, docOut As New CalroTec.CXPlmDocument
        docIn.ParameterList = If(pInput, New CalroTec.CParameterList)
        docOut.ParameterList = If(pOutput, New CalroTec.CParameterList)
        RunMacro2(methodName, docIn, docOut)
        ' A user exit or debug function puts a new parameter list into the output document.
        pOutput = docOut.ParameterList
    End Sub

    Public Sub RunMacro2(ByVal methodName As String, ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
        Try
            MGlobal.errorMessage = Nothing
            Dim result As Object = CallByName(m_MainModule, methodName, CallType.Method, pInput, pOutput)
            If TypeOf result Is Boolean AndAlso Not CBool(result) Then
                addErrorMessageField(pOutput, If(String.IsNullOrEmpty(MGlobal.errorMessage), "Result of function " & methodName & " is false.", MGlobal.errorMessage))
            End If
        Catch exc As Exception
            MUtilities.errorhandler(exc)
            addErrorMessageField(pOutput, "Exception in RunMacro of function " & methodName & ": " & exc.Message)
        End Try
    End Sub

    Public Sub New()
        MUtilities.initApplication()
    End Sub

    ''' <summary>
    ''' The calling side calls this to release the application.
    ''' </summary>
    Public Sub Destroy()
        MUtilities.releaseApplication()
    End Sub

    Private Sub addErrorMessageField(ByVal pOutput As CalroTec.CXPlmDocument, ByVal msg As String)
        If pOutput Is Nothing Then Return
        If pOutput.ParameterList Is Nothing Then pOutput.ParameterList = New CalroTec.CParameterList
        pOutput.ParameterList.FieldCollection.AddField("ErrorMessage", msg)
    End Sub
End Class
