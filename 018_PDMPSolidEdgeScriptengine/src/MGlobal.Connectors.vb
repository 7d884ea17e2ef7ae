' Shared state for the engine's connector layer, kept in one module so the helpers in MUtilities
' can reach it without passing it around. initApplication in MUtilities creates the connector,
' application, factory, utilities and CAD-connector objects, and releaseApplication drops them
' again. connect fills the vault, user and session fields and disconnect clears them.
' errorHandlerType decides whether messages pop up or are stored in errorMessage, and
' g_ContextIdentifier holds the context of the connector call in progress.
Partial Friend Module MGlobal

    'define callback types
    Public Enum g_CallBackIdentifierEnum
        setDataTreeListCallBackDelegateIdentifier
        openWithRevisionManagerCallBackDelegateIdentifier
        openWithRevisionManagerAndParameterCallBackDelegateIdentifier
        PDMPCardFractCallBackDelegateIdentifier
    End Enum

    'define command types
    Public Enum g_CommandIdentifierEnum
        OpenModelWithRevisionManagerSpecial
    End Enum

    Friend m_connector As PDMPConnector.CPDMPConnector
    Friend xplmApp As SolmeTro.CXPlmWinApplication
    Friend pUtilities As SolmeTro.CXPlmUtilities
    Friend factory As SolmeTro.CXPlmClassFactory

    Friend xplmSolidEdge As XPlmSolidEdgeConnector.CSolidEdge
    Friend xplmGlobalService As XPlmComService.CGlobalService

    Friend comLog As XPlmComLog.LogManager

    Public errorHandlerType As Long = 0
    Public errorMessage As String
    Public g_sErrorMsg As String

    Public g_ContextIdentifier As g_ContextIdentifierEnum

    Public pdmpConnector As PDMPConnector.CPDMPConnector

    'vault setting object
    Public g_EdgeBarPageIdentifier As CalroTec.IFieldCollection

    'Vault name
    Public CurrentVaultName As String
    'development directory with master location
    Public LocalVaultDir As String

    'default user
    Public CurrentUser As String
    Public CurrentUserFullName As String

    Public CurrentSessionName As String
    Public CurrentSessionNameWithFullName As String


End Module
