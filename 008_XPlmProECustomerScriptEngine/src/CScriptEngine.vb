''' <summary>
''' This is the COM-visible entry point of the script engine. Constructing it runs initApplication,
''' which creates the shared application and logger and counts users. Destroy runs
''' releaseApplication, so each instance should call it once. RunMacro and RunMacro2 pass a method
''' name and two arguments through late binding to a private CMainModule instance.
''' </summary>
<ComClass()>
Public Class CScriptEngine

    ''' <summary>
    ''' Every engine instance owns its own CMainModule, while the application and logger in MGlobal
    ''' are shared across instances.
    ''' </summary>
    Private m_MainModule As New CMainModule

    Public Sub RunMacro(methodName As String, ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList)
        Try
            ' CallByName resolves methodName at run time, so a misspelt or missing hook fails only
            ' when it is called.
            CallByName(m_MainModule, methodName, CallType.Method, pInput, pOutput)
            Return
        Catch ex As Exception
            Throw
        End Try

    End Sub

    Public Sub RunMacro2(methodName As String, ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
        Try
            CallByName(m_MainModule, methodName, CallType.Method, pInput, pOutput)
            Return
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Initialization. 
    ''' --DO NOT DELETE --
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        initApplication()
    End Sub

    ''' <summary>
    ''' Release all global variables, classes etc. 
    ''' --DO NOT DELETE  --
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Destroy()
        releaseApplication()
    End Sub


End Class
