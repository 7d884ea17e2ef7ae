Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' The CScriptEngine class represents a special wrapper for the CMainModule class. Only that public functions may be used as macro functions, that are listed in the common forms dialog when selecting a script file.
''' <para>Make sure to avoid the MsgBox function within the method bodies of CScriptEngine and CMainModule. Using the MessageBox class works and shows up a messagebox dialog for interactive handling.</para>
''' </summary>
<ComVisible(True)>
Public Class CScriptEngine
    Private m_MainModule As New CMainModule

    ''' <summary>
    ''' The method represents the most used macroFunctions calling macros from CScriptEngine.  
    ''' </summary>
    ''' <param name="methodName">the name of the method within the CMainModule to be called</param>
    ''' <param name="pInput">the parameterlist object of the input transfer document</param>
    ''' <param name="pOutput">the parameterlist object of the output transfer document</param>
    ''' <remarks>The methods'body holds communication with calling side. Please avoid useless changes if you are unsure about the reactions from calling side.</remarks>
    Public Sub RunMacro(ByVal methodName As String, ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.IParameterList)
        Try
            ' Reset before every call, so that a message or handler type left by an earlier macro
            ' cannot turn up as this call's error text. The handler type goes back to the
            ' configured one (PDMPErrorSilent).
            MGlobal.errorMessage = Nothing
            MGlobal.errorHandlerType = MUtilities.getErrorHandlerType()
            ' methodName must name a public method of CMainModule that takes the input and output
            ' lists as its two arguments.
            Dim result As Object = SolmeTro.CXPlmUtilitiesClass.CallMacro(m_MainModule, methodName, New Object() {pInput, pOutput})
            handleErrorMessages(result, pOutput, methodName)
            ' The revision tool is only closed when there is no calling context (and none after
            ' SolidEdge_Exit released the connector). When the macro throws, this step is skipped.
            If MGlobal.g_ContextIdentifier = MGlobal.g_ContextIdentifierEnum.noContext Then
                MGlobal.xplmSolidEdge?.QuitRevManager()
            End If
        Catch exc As Exception
            MUtilities.errorhandler(exc)
            If Not pOutput Is Nothing Then addErrorMessageField(pOutput, "Exception in RunMacro of function " & methodName & ": " & exc.ToString())
        End Try
    End Sub

    Public Sub RunMacro2(ByVal methodName As String, ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
        Try
            MGlobal.errorMessage = Nothing
            MGlobal.errorHandlerType = MUtilities.getErrorHandlerType()
            Dim result As Object = SolmeTro.CXPlmUtilitiesClass.CallMacro(m_MainModule, methodName, New Object() {pInput, pOutput})
            If Not pOutput Is Nothing AndAlso Not pOutput.ParameterList Is Nothing Then handleErrorMessages(result, pOutput.ParameterList, methodName)
            If MGlobal.g_ContextIdentifier = MGlobal.g_ContextIdentifierEnum.noContext Then
                MGlobal.xplmSolidEdge.QuitRevManager()
            End If
        Catch exc As Exception
            MUtilities.errorhandler(exc)
            If Not pOutput Is Nothing AndAlso Not pOutput.ParameterList Is Nothing Then addErrorMessageField(pOutput.ParameterList, "Exception in RunMacro of function " & methodName & ": " & exc.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Init errors are shown in a box instead of being thrown, so the object is still created.
    ''' </summary>
    Public Sub New()
        Try
            MUtilities.initApplication()
        Catch exc As Exception
            Dim errMsg As String = "Error occured: {0} - {1}"
            If Not exc.InnerException Is Nothing Then
                errMsg = String.Format(errMsg, exc.Message, exc.InnerException.Message)
            Else
                errMsg = String.Format(errMsg, exc.Message, "")
            End If
            MessageBox.Show(errMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The calling side must call this to release the application.
    ''' </summary>
    Public Sub Destroy()
        MUtilities.releaseApplication()
    End Sub

#Region " private methods "
    ''' <summary>
    ''' A result of Nothing counts as failure, as does a String that GetBoolFromStringVal rejects or
    ''' a Boolean False. Any other type, such as an Integer 0, counts as success.
    ''' </summary>
    Private Function isFailure(ByVal result As Object) As Boolean
        If result Is Nothing Then
            Return True
        ElseIf TypeOf result Is String AndAlso Not MUtilities.GetBoolFromStringVal(result.ToString()) Then
            Return True
        ElseIf TypeOf result Is Boolean AndAlso Not System.Convert.ToBoolean(result) Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Sub addErrorMessageField(ByRef pOutput As CalroTec.IParameterList, ByVal msg As String)
        Dim errField As CalroTec.CField = New CalroTec.CField
        errField.Name = "ErrorMessage"
        errField.Value = msg
        pOutput.FieldCollection.Add(errField)
    End Sub
    Private Sub handleErrorMessages(ByVal result As Object, ByVal pOutput As CalroTec.IParameterList, ByVal methodName As String)
        If isFailure(result) Then
            Dim msgField As CalroTec.IField = pOutput.FieldCollection.getItemByName("ErrorMessage")
            ' An ErrorMessage the macro wrote itself is kept. The generic or global message is
            ' only added when that field is missing or empty.
            If msgField Is Nothing OrElse String.IsNullOrEmpty(msgField.StringValue) Then
                If String.IsNullOrEmpty(MGlobal.errorMessage) Then
                    addErrorMessageField(pOutput, "Result of function " & methodName & " is false.")
                Else
                    addErrorMessageField(pOutput, MGlobal.errorMessage)
                End If
            End If
        End If
    End Sub
#End Region

End Class
