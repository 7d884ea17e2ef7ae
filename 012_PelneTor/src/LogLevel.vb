''' <summary>
''' Levels of the engine's log entries, as passed to log(level, ...): errors at 1, debug output at
''' 2 and the full document dumps at 3.
''' </summary>
Public Enum LogLevel As Integer
    [Error] = 1
    Debug = 2
    Trace = 3
End Enum
