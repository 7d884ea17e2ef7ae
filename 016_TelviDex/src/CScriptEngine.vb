''' <summary>
''' Runs a named macro method on a private CMainModule instance and reports failures back to the
''' caller through an "ErrorMessage" field in the output parameter list. Both entry points use late
''' binding (CallByName) with the input and output passed by reference. Each clears the errorMessage
''' variable before the call. Afterwards the method's return value is checked by isFailure, and
''' handleErrorMessages writes a message only when the macro has not left one of its own.
''' Construction calls initApplication; Destroy calls releaseApplication and must be called
''' explicitly, since nothing else here does.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
Public Class CScriptEngine
    Private m_MainModule As CMainModule = New CMainModule()

    Public Sub RunMacro(ByVal methodName As String, ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList)
        Try
            errorMessage = Nothing

            ' The macro is resolved by name at run time, so a misspelled or missing method
            ' surfaces as an exception in the Catch block below rather than at compile time.
            Dim result As Object = CallByName(m_MainModule, methodName, CallType.Method, pInput, pOutput)
            handleErrorMessages(result, pOutput, methodName)
        Catch ex As Exception
            errorhandler(ex)
            ' This path appends a field without checking for an existing ErrorMessage, unlike
            ' handleErrorMessages.
            addErrorMessageField(pOutput, "Exception in RunMacro of function " & methodName & ": " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as RunMacro but for document objects; the error field is written to the output
    ''' document's ParameterList.
    ''' </summary>
    Public Sub RunMacro2(ByVal methodName As String, ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
        Try
            errorMessage = Nothing

            Dim result As Object = CallByName(m_MainModule, methodName, CallType.Method, pInput, pOutput)
            handleErrorMessages(result, pOutput.ParameterList, methodName)
        Catch ex As Exception
            errorhandler(ex)
            addErrorMessageField(CType(pOutput.ParameterList, CalroTec.CParameterList), "Exception in RunMacro of function " & methodName & ": " & ex.ToString())
        End Try
    End Sub

    Public Sub New()
        initApplication()
    End Sub

    Public Sub Destroy()
        releaseApplication()
    End Sub

    ''' <summary>
    ''' Nothing, a String that GetBoolFromStringVal rejects, or Boolean False count as failure; any
    ''' other type, such as an Integer 0, counts as success.
    ''' </summary>
    Private Function isFailure(ByVal result As Object) As Boolean
        If (result Is Nothing) Then
            Return True
        End If

        If (TypeOf result Is String AndAlso Not GetBoolFromStringVal(result.ToString())) Then
            Return True
        ElseIf (TypeOf result Is Boolean AndAlso Not System.Convert.ToBoolean(result)) Then
            Return True
        End If

        Return False
    End Function

    Private Sub addErrorMessageField(ByRef pOutput As CalroTec.CParameterList, ByVal msg As String)

        Dim field As CalroTec.IField = New CalroTec.CField()
        field.Name = "ErrorMessage"
        field.Value = msg
        pOutput.FieldCollection.Add(field)
    End Sub

    Private Sub handleErrorMessages(ByVal result As Object, ByVal pOutput As CalroTec.CParameterList, ByVal methodName As String)
        If (isFailure(result)) Then
            Dim field As CalroTec.IField = pOutput.FieldCollection.getItemByName("ErrorMessage")
            ' A non-empty ErrorMessage set by the macro itself takes precedence; otherwise
            ' errorMessage is used, or a generic text naming the method.
            If (field Is Nothing OrElse String.IsNullOrEmpty(field.StringValue)) Then
                If errorMessage Is Nothing Then
                    addErrorMessageField(pOutput, "Result of function " & methodName & " is false.")
                Else
                    addErrorMessageField(pOutput, errorMessage)
                End If

            End If
        End If
    End Sub

End Class
