Imports SolmeTro
Imports XPlmComLog

''' <summary>
''' Process-wide state of the file-format plug-in engine.
''' </summary>
Module MGlobal
    Public utilities As CXPlmUtilities
    Public comLog As LogManager
    ' the transaction file in the framework's xml folder that names the engine and method per extension
    Public transactionFile As String = "FileFormatPluginTransaction.xml"
    Public pdmpLoggingTagName As String = "FileFormatPluginScriptengine"
    ' text of the last error, written to the caller's ErrorMessage field
    Public errorMessage As String
End Module
