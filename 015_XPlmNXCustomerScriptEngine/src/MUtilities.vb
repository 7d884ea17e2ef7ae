' Manages the shared xplmApp object and error reporting for the script engine. initApplication
' creates xplmApp through the factory only if it is not already set, reads the log file and
' logging-flag properties, and increments a usage count. releaseApplication decrements that count
' and destroys the application when it reaches zero, so each init should be paired with one
' release. Both errorhandler overloads branch on errorHandlerType and write to the log only in
' debug mode. SetArasConnector copies a connector value from an input document's parameter list
' into the shared xplmAras.
Imports System.IO
Imports SolmeTro
Imports CalroTec

Module MUtilities
    Private appUserCount As Integer


    ''' <summary>
    ''' Works on the VB Err object. When Err.Number is 0 it only clears Err. Otherwise errorMessage
    ''' receives the description for every errorHandlerType value, not only 1.
    ''' </summary>
    Public Sub errorhandler()
        Dim strError As String = ""
        'auswerten aktuelle Meldung
        If Err().Number <> 0 Then
            strError = Err().Description
            'auswerten Err Object
            If errorHandlerType = 0 Then 'Handler wird aktiviert
                If Not Err.GetException Is Nothing Then
                    If isDebugMode Then
                        WriteDebugLog(LogLevel.ErrorLevel, Err.GetException().ToString(), "ErrorHandler")
                    End If
                End If
                'Meldung ausgeben
                MsgBox(strError, vbInformation, "Exception message")
            End If
            If errorHandlerType = 1 Then 'Einschalten des Auswertens
                If Not Err.GetException Is Nothing Then
                    If isDebugMode Then
                        WriteDebugLog(LogLevel.ErrorLevel, Err.GetException().ToString(), "ErrorHandler")
                    End If
                End If
            End If

            'Fehlertext übergeben
            errorMessage = strError

        End If
        'Meldung löschen
        Err().Clear()
    End Sub

    ''' <summary>
    ''' Only type 1 stores ex.Message in errorMessage, and type 0 shows a message box instead. Any
    ''' other value just clears Err.
    ''' </summary>
    Public Sub errorhandler(ByRef ex As Exception)
        If errorHandlerType = 0 Then
            If isDebugMode Then
                WriteDebugLog(LogLevel.ErrorLevel, ex.ToString(), "ErrorHandler")
            End If
            MsgBox(ex.Message, vbInformation, "Exception message")
        End If
        If errorHandlerType = 1 Then
            If isDebugMode Then
                WriteDebugLog(LogLevel.ErrorLevel, ex.ToString(), "ErrorHandler")
            End If
            errorMessage = ex.Message
        End If
        'Meldung löschen
        Err().Clear()
    End Sub


    Public Function initApplication() As Boolean
        Dim xPlmFactory As CXPlmClassFactory
        Dim strEnableLogging As String

        Try
            initApplication = False
            ' Create application object
            xPlmFactory = New CXPlmClassFactoryClass()
            strEnableLogging = ""


            ' An existing xplmApp is reused, but appUserCount still increments below, so every
            ' successful call needs a matching release.
            If xplmApp Is Nothing Then
                xplmApp = xPlmFactory.Create
            End If

            DebugFileName = xplmApp.GetProperty("NXScriptEngineLogFile")

            ' A property value of Nothing and a whitespace-only value both fall back to the TEMP
            ' log path.
            If DebugFileName Is Nothing Then
                DebugFileName = Path.Combine(Environment.GetEnvironmentVariable("TEMP"), "XPlmNXCustomerScriptEngine.log")
            End If
            If DebugFileName.Trim.Length = 0 Then
                DebugFileName = Path.Combine(Environment.GetEnvironmentVariable("TEMP"), "XPlmNXCustomerScriptEngine.log")
            End If

            ' Any failure while checking or creating the folder resets the log to the TEMP default
            ' instead of failing initialization.
            Try
                If Not Directory.Exists(Path.GetDirectoryName(DebugFileName)) Then
                    Directory.CreateDirectory(Path.GetDirectoryName(DebugFileName))
                End If

            Catch ex As Exception
                DebugFileName = Path.Combine(Environment.GetEnvironmentVariable("TEMP"), "XPlmNXCustomerScriptEngine.log")
            End Try

            strEnableLogging = xplmApp.GetProperty("EnableNXLogging")

            If Not strEnableLogging Is Nothing Then
                ' The comparison ignores case, so "true" also enables logging. Other values leave
                ' isDebugMode unchanged, so this code never switches it off.
                If strEnableLogging.ToUpper = "TRUE" Then
                    isDebugMode = True
                End If
            End If
            appUserCount += 1
            initApplication = True

        Catch ex As Exception
            errorhandler(ex)
        End Try
    End Function

    Public Function releaseApplication() As Boolean
        Dim xPlmFactory As CXPlmClassFactory

        Try
            releaseApplication = False
            ' Destroy application
            If appUserCount > 0 Then appUserCount -= 1
            If appUserCount = 0 Then
                xPlmFactory = New CXPlmClassFactoryClass()

                xPlmFactory.Destroy()
                ' Release references
                xplmApp = Nothing
            End If

            releaseApplication = True

        Catch ex As Exception
            errorhandler(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the XPlmArasConnector field exists; otherwise the result stays at its
    ''' default False.
    ''' </summary>
    Public Function SetArasConnector(ByRef pInput As CXPlmDocument,
                                        ByRef pOutput As CXPlmDocument) As Boolean
        Try
            If isDebugMode Then
                WriteDebugLog(LogLevel.DebugLevel, "--> " + System.Reflection.MethodBase.GetCurrentMethod().Name, "MUtilities")
            End If

            If pInput.ParameterList IsNot Nothing Then
                If pInput.ParameterList.FieldCollection IsNot Nothing Then
                    If pInput.ParameterList.FieldCollection.getItemByName("XPlmArasConnector") IsNot Nothing Then
                        xplmAras = pInput.ParameterList.FieldCollection.getItemByName("XPlmArasConnector").Value
                        SetArasConnector = True
                    End If
                End If
            End If

            If isDebugMode Then
                WriteDebugLog(LogLevel.DebugLevel, "<-- " + System.Reflection.MethodBase.GetCurrentMethod().Name, "MUtilities")
            End If

        Catch ex As Exception
            ' This is logged even when isDebugMode is off, and errorhandler is not called, so
            ' errorMessage is left untouched.
            WriteDebugLog(LogLevel.ErrorLevel, ex.ToString(), "MUtilities")
        End Try
    End Function

End Module
