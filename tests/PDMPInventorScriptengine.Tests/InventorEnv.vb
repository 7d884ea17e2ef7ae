Imports System.IO
Imports System.Reflection
Imports CalroTec
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The tests share the vault root; it is removed after the last of them.</summary>
<CollectionDefinition("inventor")>
Public Class InventorCollection
    Implements ICollectionFixture(Of VaultRoot)
End Class

Public NotInheritable Class VaultRoot
    Implements IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            For Each f As String In Directory.GetFiles(InventorEnv.Root, "*", SearchOption.AllDirectories)
                File.SetAttributes(f, FileAttributes.Normal)
            Next
            Directory.Delete(InventorEnv.Root, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

''' <summary>
''' One vault root for the test run (the engine keeps the vault views of its first request) and, per test, a small
''' assembly in its own folder of the vault PDMPVault: asm.iam (p1.ipt twice, p2.ipt), p1.ipt, p2.ipt and asm.idw
''' (drawing of asm.iam), added to the vault and checked in. The Inventor session shows asm.iam, the engine reports
''' errors into its output (errorHandlerType 1) instead of a message box.
''' </summary>
Public Class InventorEnv
    Public Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "inventor-tests-" & Guid.NewGuid().ToString("N").Substring(0, 8))
    Public Shared ReadOnly VaultDir As String = Path.Combine(Root, "PDMPVault")
    Public Const TransactionFile As String = "PDMPInventorTransaction.xml"

    Public ReadOnly Dir As String, Asm As String, P1 As String, P2 As String, Idw As String
    Public Const ProgId As String = "PDMPInventorScriptengine.CScriptEngine"
    Private Shared ReadOnly Utilities As SolmeTro.IXPlmUtilities = New SolmeTro.CXPlmUtilitiesClass()
    Public ReadOnly Inventor As New XPlmInventorConnector.CInventorClass()

    Shared Sub New()
        Environment.SetEnvironmentVariable("PDMPVaultRoot", Root)
        Directory.CreateDirectory(VaultDir)
    End Sub

    Public Sub New(Optional checkIn As Boolean = True)
        Dir = Path.Combine(VaultDir, "t" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(Dir)
        For Each f As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample"))
            File.Copy(f, Path.Combine(Dir, Path.GetFileName(f)))
        Next
        Asm = Path.Combine(Dir, "asm.iam")
        P1 = Path.Combine(Dir, "p1.ipt")
        P2 = Path.Combine(Dir, "p2.ipt")
        Idw = Path.Combine(Dir, "asm.idw")
        If checkIn Then
            Vault("addFiles", "addFile", Asm, P1, P2, Idw)
            Vault("checkinFiles", "checkinFile", Asm, P1, P2, Idw)
        End If
        SetGlobal("errorHandlerType", 1L)
        SetGlobal("CheckoutAgain", True)
        SetGlobal("AddinContext", Nothing)
        Inventor.Quit()
        Inventor.Open(Asm, Nothing)
    End Sub

    ''' <summary>A request to the vault built from the engine's transactions: the head alias and one child alias per file.</summary>
    Public Shared Function Vault(headAlias As String, childAlias As String, ParamArray files() As String) As IXPlmDocument
        Dim u As New SolmeTro.CXPlmUtilitiesClass()
        Dim head As IXPlmDocument = New CXPlmDocument
        head.Children = New CXPlmDocumentCollection
        head.ParameterList = u.GetXmlParameterList(TransactionFile, headAlias, Nothing)
        For Each f As String In files
            Dim src As IXPlmDocument = New CXPlmDocument
            src.ParameterList.FieldCollection.AddField("ModelFullName", f)
            Dim c As IXPlmDocument = New CXPlmDocument
            c.ParameterList = u.GetXmlParameterList(TransactionFile, childAlias, src)
            head.Children.Add(c)
        Next
        Return New PDMPConnector.CPDMPConnector().InvokeMethod(head)
    End Function

    ''' <summary>A vault function module on one file, with further fields "Name=Value".</summary>
    Public Shared Function VaultModule(functionModule As String, file As String, ParamArray fields() As String) As IXPlmDocument
        Dim head As IXPlmDocument = New CXPlmDocument
        head.Children = New CXPlmDocumentCollection
        Dim h As IStructure = New CStructure
        h.Name = "XPlmHeader"
        h.FieldCollection.AddField("functionmodule", functionModule)
        head.ParameterList.StructureCollection.Add(h)
        Dim c As IXPlmDocument = New CXPlmDocument
        c.ParameterList.FieldCollection.AddField("ModelFullName", file)
        For Each f As String In fields
            c.ParameterList.FieldCollection.AddField(f.Split("="c)(0), f.Substring(f.IndexOf("="c) + 1))
        Next
        head.Children.Add(c)
        Return New PDMPConnector.CPDMPConnector().InvokeMethod(head)
    End Function

    ''' <summary>The CAD BOM the vault keeps for a file: its rows by ModelFullName.</summary>
    Public Shared Function Bom(file As String) As Dictionary(Of String, IFieldCollection)
        Dim rows As New Dictionary(Of String, IFieldCollection)(StringComparer.OrdinalIgnoreCase)
        For Each row As IXPlmDocument In VaultModule("getComputedBoms", file).Children(1).Flat()
            Dim name As String = row.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            If name <> "" AndAlso Not String.Equals(name, file, StringComparison.OrdinalIgnoreCase) Then rows(name) = row.ParameterList.FieldCollection
        Next
        Return rows
    End Function

    ''' <summary>The vault's details of a file (IsLocked, mbsLockUser, mlLocalVersion, mlLatestVersion, CurrentState ...).</summary>
    Public Shared Function Details(file As String) As IFieldCollection
        Return Vault("getFileDetails", "getFileDetail", file).Children(1).ParameterList.FieldCollection
    End Function

    Public Shared Function GetGlobal(name As String) As Object
        Return GlobalField(name).GetValue(Nothing)
    End Function

    Public Shared Sub SetGlobal(name As String, value As Object)
        GlobalField(name).SetValue(Nothing, value)
    End Sub

    Private Shared Function GlobalField(name As String) As FieldInfo
        Return GetType(PDMPInventorScriptengine.CScriptEngine).Assembly.GetType("PDMPInventorScriptengine.MGlobal").GetField(name, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
    End Function

    ''' <summary>A module function of the engine (rules below the jobs).</summary>
    Public Shared Function CallModule(moduleName As String, functionName As String, ParamArray args() As Object) As Object
        Dim m As MethodInfo = GetType(PDMPInventorScriptengine.CScriptEngine).Assembly.GetType("PDMPInventorScriptengine." & moduleName) _
            .GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static).First(Function(x) x.Name = functionName AndAlso x.GetParameters().Length = args.Length)
        Dim result As Object = m.Invoke(Nothing, args)
        Return result
    End Function

    ''' <summary>The framework's RunMacro with the engine's ProgId; the output list.</summary>
    Public Function Run(method As String, Optional input As IParameterList = Nothing) As IParameterList
        Dim pIn As IParameterList = If(input, New CParameterList)
        Dim pOut As IParameterList = New CParameterList
        Utilities.RunMacro(ProgId, method, pIn, pOut)
        Return pOut
    End Function

    ''' <summary>The framework's RunMacro2 as the vault's server calls it with a document naming a model; the output document.</summary>
    Public Function Run2(method As String, modelFullName As String, Optional input As IXPlmDocument = Nothing) As IXPlmDocument
        Dim pIn As IXPlmDocument = If(input, New CXPlmDocument)
        pIn.ParameterList.FieldCollection.AddField("ModelFullName", modelFullName)
        Dim pOut As IXPlmDocument = New CXPlmDocument
        Utilities.RunMacro2(ProgId, method, pIn, pOut)
        Return pOut
    End Function

    Public Shared Function ErrorOf(output As IParameterList) As String
        Return output.FieldCollection.getItemByName2("ErrorMessage")
    End Function

    ''' <summary>The AddinContext list the add-in passes for a workspace browser page.</summary>
    Public Shared Function AddinContext(userControl As String, Optional edgeBar As String = "") As CParameterList
        Dim p As CParameterList = New CParameterList
        Dim s As IStructure = New CStructure
        s.Name = "AddinContext"
        s.FieldCollection.AddField("UserControlName", userControl)
        s.FieldCollection.AddField("EdgeBar", edgeBar)
        p.StructureCollection.Add(s)
        Return p
    End Function
End Class

''' <summary>
''' The README's start runs each method in a process of its own, whose stand-in Inventor session is created with the
''' variables of that process. A new application domain stands for that process here: the session and the engine are
''' created there, after the test has set the variables. The engine reports errors into its output (errorHandlerType 1).
''' </summary>
Public NotInheritable Class NewStart
    Public Shared Function Run(method As String) As String
        Dim domain As AppDomain = AppDomain.CreateDomain(method, Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            domain.SetData("method", method)
            domain.DoCallBack(AddressOf Job)
            Return CStr(domain.GetData("ErrorMessage"))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Function

    Private Shared Sub Job()
        GetType(PDMPInventorScriptengine.CScriptEngine).Assembly.GetType("PDMPInventorScriptengine.MGlobal").GetField("errorHandlerType").SetValue(Nothing, 1L)
        Dim pIn As IParameterList = New CParameterList, pOut As IParameterList = New CParameterList
        Call New SolmeTro.CXPlmUtilitiesClass().RunMacro(InventorEnv.ProgId, CStr(AppDomain.CurrentDomain.GetData("method")), pIn, pOut)
        AppDomain.CurrentDomain.SetData("ErrorMessage", pOut.FieldCollection.getItemByName2("ErrorMessage"))
    End Sub
End Class
