' Runs named macros against one main module object for COM callers, and reports any failure back
' to the caller as an ErrorMessage field in the output. The constructor hooks assembly resolution
' and starts logging, and Destroy undoes both. RunMacro and RunMacro2 follow the same path: log
' the call, dispatch through CallMacro, add an ErrorMessage field when errorMessage is set, and
' clear it in Finally. The resolver loads missing assemblies from any dll with a matching name
' under the engine's own folder.
Option Strict Off
Option Explicit On

Imports CalroTec
Imports System.Reflection
Imports System.IO
Imports XPlmComLog

''' <summary>
''' The three GUIDs identify the COM class, interface and event interface, so changing them breaks
''' existing COM registrations and clients.
''' </summary>
<ComClass(CScriptEngine.ClassID, CScriptEngine.InterfaceID, CScriptEngine.EventID)> _
Public Class CScriptEngine
    Public Const ClassID As String = "758376C6-D1A5-48D9-A9EB-13D7BA25F5C5"
    Public Const InterfaceID As String = "D9A52CCC-AF7A-49B5-AAF9-68A35EB17643"
    Public Const EventID As String = "CE1BE066-91B7-494F-8C42-5BFCE96C726E"
    ''' <summary>
    ''' Created once per engine, so every macro call runs on the same instance and any state it
    ''' holds carries over between calls.
    ''' </summary>
    Dim m_MainModule As CMainModule = New CMainModule()

    Public Sub RunMacro(ByVal methodName As String, ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList)
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            log(1, String.Format("methodName = {0} in context of {1}", methodName, Process.GetCurrentProcess().MainModule.ModuleName), pInput)
            log(1, String.Format("ScriptengineID = {0}", m_ScriptengineID), pInput)
            CallMacro(m_MainModule, methodName, pInput, pOutput)
            ' The field is added on normal return too, so a macro can report an error without
            ' throwing.
            If Not String.IsNullOrEmpty(errorMessage) Then
                Dim pField As CField = New CFieldClass()
                pField.Name = "ErrorMessage"
                pField.Value = errorMessage
                pOutput.FieldCollection.Add(pField)
            End If
        Catch ex As Exception
            log(1, ex)
            Call errorhandler()
            ' The caller only gets a field if errorMessage is non-empty after errorhandler runs.
            If Not String.IsNullOrEmpty(errorMessage) Then
                Dim pField As CField = New CFieldClass()
                pField.Name = "ErrorMessage"
                pField.Value = errorMessage
                pOutput.FieldCollection.Add(pField)
            End If
        Finally
            ' Cleared here so a message from one call cannot leak into the output of the next
            ' call.
            errorMessage = Nothing
            ' log the parameters
            log(1, "methodName = " + methodName, pOutput)
            logEnd(1)
        End Try
    End Sub

    Public Sub RunMacro2(ByVal methodName As String, ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            log(1, String.Format("methodName = {0} in context of {1}", methodName, Process.GetCurrentProcess().MainModule.ModuleName), pInput)
            log(1, String.Format("ScriptengineID = {0}", m_ScriptengineID), pInput)
            CallMacro(m_MainModule, methodName, pInput, pOutput)
            If Not String.IsNullOrEmpty(errorMessage) Then
                Dim pField As CField = New CFieldClass()
                pField.Name = "ErrorMessage"
                pField.Value = errorMessage
                ' The document variant puts the field into the document's ParameterList rather
                ' than into a bare list.
                pOutput.ParameterList.FieldCollection.Add(pField)
            End If
        Catch ex As Exception
            log(1, ex)
            Call errorhandler()
            If Not String.IsNullOrEmpty(errorMessage) Then
                Dim pField As CField = New CFieldClass()
                pField.Name = "ErrorMessage"
                pField.Value = errorMessage
                pOutput.ParameterList.FieldCollection.Add(pField)
            End If
        Finally
            errorMessage = Nothing
            ' log the parameters
            log(1, "methodName = " + methodName, pOutput)
            logEnd(1)
        End Try
    End Sub

    Public Sub New()
        Try
            ' Registered before logging starts, so it stays in place even when initLogging fails
            ' and the constructor exits without setting m_ScriptengineID.
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf CurrentDomain_AssemblyResolve

            If Not initLogging() Then Exit Sub

            ' Current time plus host module name, so log lines from engines in different processes
            ' or sessions can be told apart.
            m_ScriptengineID = Now.ToString & " " & Process.GetCurrentProcess().MainModule.ModuleName
        Catch ex As Exception
            MErrorHandler.HandleCritical(ex)
        End Try
    End Sub

    Private Function CurrentDomain_AssemblyResolve(sender As Object, args As ResolveEventArgs) As Assembly
        Try

            Dim pAssembly As Assembly = Nothing
            Dim simpleName As String = args.Name.Split(","c)(0)

            Dim files As String() = Directory.GetFiles(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), String.Format("{0}.dll", simpleName), SearchOption.AllDirectories)
            ' When no file is found, the already-loaded check is skipped, pAssembly stays Nothing
            ' and the exception below is raised.
            If files IsNot Nothing AndAlso files.Length > 0 AndAlso Not Me.IsAssemblyLoaded(args.Name, pAssembly) Then
                ' Loading from bytes leaves the file unlocked; only the first match from the
                ' recursive search is used.
                pAssembly = Assembly.Load(File.ReadAllBytes(files(0)))
            End If

            If pAssembly Is Nothing Then Throw New Exception(String.Format("Assembly {0} not found.", args.Name) + Environment.NewLine)
            Return pAssembly
        Catch ex As Exception
            MErrorHandler.HandleCritical(ex)
            ' Returning Nothing tells the runtime that this handler could not resolve the
            ' assembly.
            Return Nothing
        End Try
    End Function

    Private Function IsAssemblyLoaded(fullName As String, ByRef pAssembly As Assembly) As Boolean
        Try
            pAssembly = Nothing

            For Each asm As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                ' Full names include version and key token, so another version of the same
                ' assembly does not count as loaded.
                If asm.FullName = fullName Then
                    pAssembly = asm
                    Return True
                End If
            Next

            Return False
        Catch ex As Exception
            MErrorHandler.HandleCritical(ex)
            pAssembly = Nothing
            Return False
        End Try
    End Function

    Public Sub Destroy()
        Try
            ' If releaseApplication reports failure, logging is left running, but Finally still
            ' removes the resolver.
            If Not releaseApplication() Then Exit Sub
            releaseLogging()
        Catch ex As Exception
            Call errorhandler()
        Finally
            RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf CurrentDomain_AssemblyResolve
        End Try
    End Sub

    ''' <summary>CallByName for a macro, through the framework's CallMacro; the ByRef arguments come back.</summary>
    Friend Shared Sub CallMacro(target As Object, methodName As String, ByRef pInput As Object, ByRef pOutput As Object)
        ' The values are passed as an array, and the entries the callee writes back are copied out
        ' to the ByRef parameters.
        Dim args() As Object = {pInput, pOutput}
        SolmeTro.CXPlmUtilitiesClass.CallMacro(target, methodName, args)
        pInput = args(0)
        pOutput = args(1)
    End Sub

End Class
