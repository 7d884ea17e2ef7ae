Imports SolmeTro

Module MGlobal
    ''' <summary>
    ''' Nothing until initApplication runs; releaseApplication sets it back to Nothing.
    ''' </summary>
    Public xplmApp As CXPlmComApplication

    'Handling value if an error occurs
    ''' <summary>
    ''' Message string for error occured
    ''' </summary>
    Public errorMessage As String

    ''' <summary>
    ''' Defines the error output.
    ''' If the value is 0 then the message window with the error message will be showed (default)
    ''' If the value is 1 then the message can get reading via GetErrorMessage
    ''' </summary>
    Public errorHandlerType As Long

    ''' <summary>
    ''' Late-bound; only SetArasConnector sets it.
    ''' </summary>
    Public xplmAras As Object
End Module
