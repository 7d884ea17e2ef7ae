' Creates and releases the shared objects held in MGlobal. initApplication creates xplmApp and the
' logger only when they are missing, and counts each caller in appUserCount. releaseApplication
' counts down and, at zero, destroys the application through the class factory. Both report errors
' through errorhandler.
Imports SolmeTro
Imports CalroTec
Imports XPlmComLog

Module MUtilities
    Private appUserCount As Integer

    ''' <summary>
    ''' This reads the classic Err object, so it sees only errors caught by On Error.
    ''' errorHandlerType 0 shows a message box and 1 stores the text in errorMessage. Any other
    ''' value drops the message, but Err is still cleared.
    ''' </summary>
    Public Sub errorhandler()
        Dim errmsg As String

        If Err.Number Then
            errmsg = Err.Description
            If errorHandlerType = 0 Then MsgBox(errmsg, vbInformation, "Exception message")
            If errorHandlerType = 1 Then errorMessage = errmsg
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' initialize the application
    ''' </summary>
    ''' <returns>true of false</returns>
    ''' <remarks>needed</remarks>
    Public Function initApplication() As Boolean
        Dim returnValue As Boolean = False

        ' Any error jumps to ErrorHandling and the function returns False, without incrementing
        ' appUserCount.
        On Error GoTo ErrorHandling

        Dim factoryClass As New CXPlmClassFactory
        If xplmApp Is Nothing Then
            xplmApp = factoryClass.Create()
        End If

        If xplmLogger Is Nothing Then
            initComLog()
        End If

        appUserCount += 1
        Return True

ErrorHandling:

        errorhandler()

        Return returnValue
    End Function

    ''' <summary>
    ''' release the application
    ''' </summary>
    ''' <returns>true of false</returns>
    ''' <remarks>needed</remarks>
    Public Function releaseApplication() As Boolean
        Dim returnValue As Boolean = False

        On Error GoTo ErrorHandling

        ' The guard keeps the count from going negative. When the count is already 0, the
        ' application is still destroyed and xplmApp is cleared.
        If appUserCount > 0 Then appUserCount -= 1
        If appUserCount = 0 Then
            Dim factoryClass As New CXPlmClassFactory
            factoryClass.Destroy()
            xplmApp = Nothing
        End If

        Return True

ErrorHandling:

        errorhandler()

        Return returnValue
    End Function

    Public Function initComLog() As Boolean

        ' The logger is created only once and registered under xplmLoggerTag. It is then created
        ' with an empty field collection.
        If xplmLogger Is Nothing Then
            xplmLogger = New LogManager
            xplmLogger?.RegisterName(xplmLoggerTag, "XPlmProECustomerScriptEngine")
            Dim fieldCollection As New CFieldCollection
            xplmLogger?.Create(fieldCollection)
        End If

        Return True

    End Function


End Module
