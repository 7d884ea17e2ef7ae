Imports SolmeTro
Imports FenraTraComService
Imports CalroTec
Imports FenraTraComLog
Imports FenraTraSolidEdgeConnector


''' <summary>
''' Process-wide state shared by all script engine modules.
''' </summary>
Module MGlobal

    ' *****************************************************************************
    ' Declare global variables
    ' *****************************************************************************

    Public g_ContextIdentifier As g_ContextIdentifierEnum = g_ContextIdentifierEnum.noContext

    Public g_EdgeBarPageIdentifier As IFieldCollection = Nothing

    Public fenratraGlobalService As CGlobalService

    Public factory As CXPlmClassFactory
    Public fenratraApp As CXPlmComApplication
    Public pUtilities As CXPlmUtilities
    Public fenratraSolidEdge As CSolidEdge
    Public errorMessage As String
    Public g_sErrorMsg As String

    ' ***************************************************************************************************
    ' Loghandler variables Begin
    ' ***************************************************************************************************

    ' Flag if Scriptengine logging is used
    Public errorHandlerType As Long = 0

    ' flag if Single checkout or Multi checkout of associated documents is used
    Public CheckoutAgain As Boolean = True

    ' Define tagfile name for loghandler
    Public pdmpLoggingTagName As String = "PDMPSolidEdgeScriptengine" ' defined also in PDMPLogHandler.def

    ' Add FenraTraComLog.LogManager object
    Public comLog As LogManager

    ' Define transactionfilename for loghandler
    Public transactionFile As String = "PDMPSolidEdgeTransaction.xml" ' defined also in PDMPCad_DefaultRegistry.xml

    ' ***************************************************************************************************
    ' Loghandler variables End
    ' ***************************************************************************************************

    Public Const PDMP_MSGBOX_TITLE As String = "SOLIDWORKS PDM - CAD connector"

    Public Const SolidEdgeProcessName As String = "Edge"

    ''' <summary>
    ''' When False, loadIntoSolidEdge starts no stopwatches.
    ''' </summary>
    Public doPerformanceMeasurement As Boolean = False

    Public g_internalReload As Boolean = False

    Public LocalVaultDir As String = String.Empty
    Public CurrentVaultName As String = String.Empty ' in interop.sldpdm.dll this string is surrounded by brackets (can be in a different case too)
    Public CurrentUser As String = String.Empty
    Public CurrentUserFullName As String = String.Empty
    Public CurrentSessionName As String = String.Empty
    Public CurrentSessionNameWithFullName As String = String.Empty

    '*****************************************************************************
    ' Context identifiers
    '*****************************************************************************
    Enum g_ContextIdentifierEnum
        ''' <summary>
        ''' Only noContext has an explicit value and the rest count up from it (showHistoryContext =
        ''' 5, getVersionContext = 6). Inserting a member shifts every value after it.
        ''' </summary>
        noContext = 0
        changeStateContext
        checkoutContext
        checkinContext
        undoCheckoutContext
        showHistoryContext
        getVersionContext
        showFileCardContext
        getFileDetailContext
        getVariableContext
        getLocalVersionContext
        browseFolderContext
        addFilesContext
        updateReferenceContext
        connectContext
        disconnectContext
        getVaultViewsContext
    End Enum

    '*****************************************************************************
    ' Load mode constants
    '*****************************************************************************
    Enum LoadMode
        ''' <summary>
        ''' loadIntoSolidEdge passes isReload = True to Open2 only for Reload.
        ''' </summary>
        SimpleLoad = 0
        Reload
    End Enum

    '*****************************************************************************
    ' Post Action constants
    '*****************************************************************************
    Enum LoadPostAction
        None = 0
        Checkout
    End Enum

    ''' <summary>
    ''' Every value is explicit, so reordering or inserting members does not change the numbers.
    ''' </summary>
    Friend Enum SolidEdgeDocumentTypeConstants
        PartDocument = 1
        DraftDocument = 2
        AssemblyDocument = 3
        SheetMetalDocument = 4
        UnknownDocument = 5
        WeldmentDocument = 6
        WeldmentAssemblyDocument = 7
        SyncPartDocument = 8
        SyncSheetMetalDocument = 9
        SyncAssemblyDocument = 10
        AssemblyViewerDocument = 11
        PartViewerDocument = 12
    End Enum

End Module
