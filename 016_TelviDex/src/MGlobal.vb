' Holds the process-wide state the other modules share. It includes the transaction file name read
' by GetXmlParameterList calls, the service handles such as app, utilities and sde, and the
' current session values. It also holds the enums that select load, save and reload behaviour.
Imports XPlmComService
Imports SolmeTro
Imports PDMPConnector
Imports XPlmComLog
Imports XPlmSolidDesignerConnector
Imports System.Reflection

Module MGlobal
	' initialization 
	Public transactionFile As String = "PDMPSolidDesignerTransaction.xml"
	Public pdmpLoggingTagName As String = "TelviDex"
    Public traverseWithProperties As Boolean = False
    Public doPerformanceMeasurement As Boolean = False
	
	Public xplmGlobalService As CGlobalService
	Public factory As CXPlmClassFactory
	Public app As CXPlmComApplication
	Public utilities As CXPlmUtilities

	Public errorMessage As string
	Public errorHandlerType As long
	Public pdmpConnector As IPDMPConnector
	Public xplmComLogging As LogManager
	Public sde As CSolidDesigner

    Public LocalVaultDir As String = ""
    Public CurrentVaultName As String = ""
    Public CurrentUser As String = ""
    Public CurrentUserFullName As String = ""
    Public CurrentSessionName As String = ""
    Public CurrentSessionNameWithFullName As String = ""

    Public Enum SaveMode
        CheckIn3D
        CheckInDrawingAnd3D
        CheckInDrawingOnly
    End Enum

    Public Enum LoadMode
        SimpleLoad
        Reload
        PackageLoad
    End Enum

    Public Enum LoadPostAction
        None
        Checkout
    End Enum

    Public Enum ReloadMode
        Reload3D
        ReloadDrawing
    End Enum

End Module
