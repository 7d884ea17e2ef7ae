' Appends one formatted line per call to a debug log file, falling back to
' XPlmNXCustomerScriptEngine.log in the TEMP folder when no file name is set.
Imports System.IO

Module MLogging
    Public DebugFileName As String
    Public isDebugMode As Boolean = False
    Public Enum LogLevel As Integer
        InfoLevel = 1
        WarningLevel = 2
        DebugLevel = 3
        ErrorLevel = 4
        CriticalLevel = 5
    End Enum

    Public Sub WriteDebugLog(ByVal logLevel As LogLevel, ByVal logMessage As String, Optional ByVal modul As String = "")
        Try
            ' {0} receives the enum member name, such as ErrorLevel, not its number. {2} receives
            ' the module name, which becomes Global when the caller passes an empty string.
            Dim DateTimeLevelSeverityModulMessage As String = "Level: {0} - DateTime: {1} - Modul: XPlmNXCustomerScriptEngine - {2} - Message: {3}"
            If modul.Length = 0 Then
                modul = "Global"
            End If
            If DebugFileName Is Nothing Then
                DebugFileName = Path.Combine(Environment.GetEnvironmentVariable("TEMP"), "XPlmNXCustomerScriptEngine.log")
            End If
            If DebugFileName.Trim.Length = 0 Then
                DebugFileName = Path.Combine(Environment.GetEnvironmentVariable("TEMP"), "XPlmNXCustomerScriptEngine.log")
            End If
            ' True opens the file in append mode. The file is reopened and closed on every call,
            ' and the empty Catch discards any failure so callers never see a logging error.
            Using sw As StreamWriter = New StreamWriter(DebugFileName, True)
                sw.WriteLine(String.Format(DateTimeLevelSeverityModulMessage, logLevel.ToString(), Now.ToString(), modul, logMessage))
                sw.Flush()
                sw.Close()
            End Using
        Catch ex As Exception

        End Try
    End Sub
End Module
