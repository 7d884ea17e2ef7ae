Imports SolmeTro
Imports XPlmInventorConnector
Imports XPlmComLog
Imports CalroTec
Imports PDMPConnector
Imports System.Reflection
Module MGlobal

    ''' <summary>
    ''' This Global module stored information that can be accessed in all modules
    ''' </summary>
    Public transactionFile As String = "PDMPInventorTransaction.xml"



    '   PDMPConnector
    Public factory As CXPlmClassFactory
    Public app As CXPlmComApplication
    Public utilities As CXPlmUtilities
    Public errorMessage As String

    ''' <summary>
    ''' Global variables that will be accessed in all scripts
    ''' </summary>
    Public pdmpConnector As IPDMPConnector
    ''' <summary>
    ''' MBom and MConfiguration use this without a Nothing check, so it must be set before they run.
    ''' </summary>
    Public inventorConnector As CInventor
    Public comLog As LogManager
    Public errorHandlerType As Long = 0

    ' XPlmVaultscriptengine 
    Public ParentWindowHandle As Integer
    Public VaultName As String = ""
    Public VaultFullPath As String = ""
    Public User As String = ""
    Public UserFullName As String = ""
    Public UserID As String = ""
    Public LastSaveDirectoryName As String = ""
    ''' <summary>
    ''' This starts as True. createCADBOM clears it while building the BOM and sets it back
    ''' afterwards, even when an exception is raised.
    ''' </summary>
    Public CheckoutAgain As Boolean = True
    Public m_ScriptengineID As String
    Public AddinContext As IParameterList
    'Apprentice 
    Public ApprenticeConnector As XPlmInventorApprenticeConnector.CInventor
    'ApprenticeClientserver
    Public TransactionParam As IParameterList

    Public pdmpLoggingTagName As String = "PDMPInventorScriptengine"


End Module
