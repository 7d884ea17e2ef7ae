' Shared process-wide state: host objects, the lazily created wave handler, and the logging
' settings.
Imports SolmeTro
Imports CalroTec

Module MGlobal
    Public Utilities As CXPlmUtilities = Nothing
    Public Application As CXPlmComApplication = Nothing
    Public WaveHandler As CNXWaveHandler = Nothing

    Public isDebugMode As Boolean = False
    Public LogFileName As String = "C:\AlnoDor.log"
End Module
