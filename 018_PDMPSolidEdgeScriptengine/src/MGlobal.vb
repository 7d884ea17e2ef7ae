' Holds the process-wide settings, names and enumerations that the other modules share. These
' include the transaction file name passed to GetXmlParameterList, the message box title, and
' runtime flags. String constants serve as field, option and mode keys, so callers do not have to
' spell those names out.
Imports SolmeTro
Imports XPlmComService
Imports CalroTec
Imports XPlmComLog
Imports XPlmSolidEdgeConnector


Partial Module MGlobal

    ' *****************************************************************************
    ' Declare global variables
    ' *****************************************************************************

    ' ***************************************************************************************************
    ' Loghandler variables Begin
    ' ***************************************************************************************************

    ' flag if Single checkout or Multi checkout of associated documents is used
    Public CheckoutAgain As Boolean = True

    ' Define tagfile name for loghandler
    Public pdmpLoggingTagName As String = "PDMPSolidEdgeScriptengine" ' defined also in PDMPLogHandler.def

    ' Define transactionfilename for loghandler
    Public transactionFile As String = "PDMPSolidEdgeTransaction.xml" ' defined also in PDMPCad_DefaultRegistry.xml

    ' ***************************************************************************************************
    ' Loghandler variables End
    ' ***************************************************************************************************

    Public Const PDMP_MSGBOX_TITLE As String = "SOLIDWORKS PDM - CAD connector"

    Public Const SolidEdgeProcessName As String = "Edge"

    ''' <summary>
    ''' loadIntoSolidEdge checks this flag before it starts its stopwatches; while it is False, no
    ''' timing is taken.
    ''' </summary>
    Public doPerformanceMeasurement As Boolean = False

    Public g_internalReload As Boolean = False

    '*****************************************************************************
    ' Context identifiers
    '*****************************************************************************
    Enum g_ContextIdentifierEnum
        ''' <summary>
        ''' The members after noContext take consecutive values, so showHistoryContext is 5 and
        ''' getVersionContext is 6. These values are passed to pdmpConnectorInvoke, so inserting a
        ''' member shifts every value after it.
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
        ''' Reload (1) makes loadIntoSolidEdge pass True as the reload flag to Open2; SimpleLoad
        ''' passes False.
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

    ' Name holders: the field, transaction alias and option names the modules read through MGlobal.
    Friend Class g_ParamKeys
        ''' <summary>
        ''' Each value equals the field name it stands for. The modules in this document read the
        ''' same names as string literals, so changing a value here does not change those lookups.
        ''' </summary>
        Public Const ModelFullName As String = "ModelFullName"
        Public Const FolderID As String = "FolderID"
        Public Const mbsLockComputer As String = "mbsLockComputer"
        Public Const mbsLockUser As String = "mbsLockUser"
        Public Const mbsLockPath As String = "mbsLockPath"
        ' RefSetPath: the reference's current path and the path it is to point to
        Public Const mpbRefId As String = "mpbRefId"
        Public Const mbsPath As String = "mbsPath"
    End Class

    Friend Class Params
        Public Const doTraverse As String = "doTraverse"
    End Class

    Friend Class Mode
        Public Const addFile As String = "addFile"
        Public Const addFiles As String = "addFiles"
        Public Const browseFolder As String = "browseFolder"
        Public Const updateReference As String = "updateReference"
        Public Const updateReferences As String = "updateReferences"
    End Class

    ' access modes of CXPlmUtilities.FileAccess
    Friend Enum g_FileAccess
        ''' <summary>
        ''' W has the value 2, which MHistory passes to pUtilities.FileAccess to decide whether to
        ''' show the overwrite prompt.
        ''' </summary>
        W = 2
    End Enum

    Friend Class g_SeTraverseOptionKeys
        Public Const NotStartSolidEdge As String = "NotStartSolidEdge"
        Public Const SuppressInterPartRelationship As String = "SuppressInterPartRelationship"
    End Class

    ''' <summary>
    ''' Values are explicit and start at 1, so converting an integer maps 1 to PartDocument and 12
    ''' to PartViewerDocument; 0 has no name.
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
