' Shared state used by all engine classes: the application object, the error-handler settings, the
' log levels and the logger with its tag.
Imports SolmeTro
Imports CalroTec
Imports XPlmComLog

Module MGlobal

    Public Enum xplmLogLevels
        ''' <summary>
        ''' Levels run upward from ErrorLevel = 1 to DebugLevel = 5, each one higher than the last.
        ''' </summary>
        ErrorLevel = 1
        WarningLevel
        EnterLeaveLevel
        InfoLevel
        DebugLevel
    End Enum

    Public xplmApp As CXPlmComApplication
    Public errorMessage As String
    Public errorHandlerType As Long
    Public xplmLogger As ILogManager = Nothing
    Public xplmLoggerTag As String = "XPlmProECSE"

End Module
