Module MGlobal

    ''' <summary>
    ''' These are shared by all command modules. They are Nothing until assigned, so any call
    ''' through them needs them set first.
    ''' </summary>
    Public factory As SolmeTro.CXPlmClassFactory
    Public app As SolmeTro.CXPlmComApplication
    Public utilities As SolmeTro.CXPlmUtilities

    Public errorMessage As String
    Public errorHandlerType As Long

    Public pdmpConnector As PDMPConnector.IPDMPConnector

    Public autoCADConnector As XPlmAutoCADConnector.IAutoCAD

    'the log manager
    Public xplmComLogging As XPlmComLog.LogManager

    'constants
    Public transactionFile As String = "PDMPAutoCADTransaction.xml"

    ''' <summary>
    ''' The session and vault values below start as empty strings, not Nothing.
    ''' </summary>
    Public pdmpLoggingTagName As String = "PDMPAutoCADScriptEngine"

    Public VaultName As String = ""

    Public VaultFullPath As String = ""

    Public User As String = ""

    Public UserFullName As String = ""

    Public UserID As String = ""

    Public LastSaveDirectoryName As String = ""

    Public CurrentSessionName As String = ""

    Public CurrentSessionNameWithFullName As String = ""

    ''' <summary>
    ''' hold inif the function has to create a datastore or if the data store was crated
    ''' </summary>
    Public OpenEvent_Available As Boolean

    ''' <summary>
    ''' hold the parameter list inif the function has to create a datastore and contains 
    ''' the project name and the datastore name 
    ''' </summary>
    Public TransactionParam As CalroTec.IParameterList

End Module
