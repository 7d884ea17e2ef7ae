Imports PDMPNXConnector

Module MGlobal
    ''' <summary>
    ''' These are shared by all modules and stay Nothing until assigned. MHistory and MLoad call
    ''' connect before using xplmCAD or xplmPLM.
    ''' </summary>
    Public xplmGlobalService As XPlmComService.CGlobalService
    Public xplmApp As SolmeTro.CXPlmComApplication
    Public xplmPLM As SolmeTro.CXPlmComConnection
    Public xplmCAD As XPlmNXConnector.CNXConnector
    Public comLog As XPlmComLog.LogManager

    Public errorMessage As String
    ' ' Ressource identifier for multi language support 
    Public Const RESOURCE_IDENT As String = "NX"
    Public ParentWindowHandle As Integer

    Public Property LocalVaultDir() As String
        Get
            Return _localVaultDir
        End Get
        Set(ByVal value As String)
            _localVaultDir = value
        End Set
    End Property

    Public CurrentVaultName As String = ""
    Public CurrentUser As String = ""
    Public CurrentSessionName As String = ""


    Private _localVaultDir As String = ""
    Public errorHandlerType As Long = 0
    Public pdmpLoggingTagName As String = "PelneTor"
    ''' <summary>
    ''' Every handler looks up its event, user-exit and transaction names as entries in this file.
    ''' </summary>
    Public transactionXmlFile As String = "PDMPNXTransaction.xml"
    Public MessageBoxCaption = "Acme Software"

    ''' <summary>
    ''' If this value is 1 (true), PDMPPostSave event will trigger automaticly after every save in Solid Edge. 
    ''' So document will synchronize in file storage. If this is 0 (false), you have to call PostSave event by your self.
    ''' </summary>
    Public PostSaveEventEnabled As Boolean = False

    ''' <summary>
    ''' When True, connect sends no "connect" transaction to PDMP and only counts as connected.
    ''' </summary>
    Public PDMPMock As Boolean = False

End Module
