Imports System.IO
Imports CalroTec
Imports Xunit

' The engine's modules and the Solid Edge session are process-wide: the tests run one after the other.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A vault folder of its own (env PDMPVaultRoot) and small Solid Edge models in it: an assembly with two parts, its
''' .cfg and a draft of it, all added to the vault. Jobs run as the framework starts them: RunMacro/RunMacro2 by ProgId.
''' </summary>
Friend Module SE
    Public Const ProgId As String = "PDMPSolidEdgeScriptengine.CScriptEngine"
    Public ReadOnly Root As String = MakeRoot()
    Public ReadOnly VaultDir As String = Path.Combine(Root, "sevault")

    Private Function MakeRoot() As String
        Dim r As String = Path.Combine(Path.GetTempPath(), "se018_" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(Path.Combine(r, "sevault"))
        Environment.SetEnvironmentVariable("PDMPVaultRoot", r)
        Return r
    End Function

    ''' <summary>A file of the vault folder as the host names it (this machine's form).</summary>
    Public Function InVault(name As String) As String
        Return Path.Combine(VaultDir, name)
    End Function

    Public Class Model
        Public Asm, Part1, Part2, Cfg, Draft As String
    End Class

    ''' <summary>Writes the models (names start with prefix) and adds them to the vault: they are checked out.</summary>
    Public Function NewModel(prefix As String) As Model
        Dim m As New Model With {.Asm = InVault(prefix & "_asm.asm"), .Part1 = InVault(prefix & "_p1.par"), .Part2 = InVault(prefix & "_p2.psm"),
                                 .Cfg = InVault(prefix & "_asm.cfg"), .Draft = InVault(prefix & "_draft.dft")}
        File.WriteAllLines(m.Asm, {"Type: Assembly", "Property: SummaryInformation.Title=Bracket assembly", "Property: FamilyMember=Short",
                                   "Property: FamilyMember=Long", "Reference: " & prefix & "_p1.par", "Reference: " & prefix & "_p1.par", "Reference: " & prefix & "_p2.psm"})
        File.WriteAllLines(m.Part1, {"Type: Part", "Property: ProjectInformation.Document Number=P-001"})
        File.WriteAllLines(m.Part2, {"Type: SheetMetal"})
        File.WriteAllLines(m.Cfg, {"# configurations of " & prefix & "_asm.asm"})
        File.WriteAllLines(m.Draft, {"Type: Drawing", "Property: Template=A3.dft", "Reference: " & prefix & "_asm.asm"})
        Vault("addFiles", m.Asm, m.Part1, m.Part2, m.Cfg, m.Draft)
        Return m
    End Function

    ''' <summary>Asks the vault directly (arranging and checking a test's state).</summary>
    Public Function Vault(functionModule As String, ParamArray files As String()) As IXPlmDocument
        Return New PDMPConnector.CPDMPConnector().InvokeMethod(Request(functionModule, files))
    End Function

    Public Function Request(functionModule As String, ParamArray files As String()) As IXPlmDocument
        Dim head As IXPlmDocument = New CXPlmDocument
        head.Children = New CXPlmDocumentCollection
        Dim h As IStructure = New CStructure
        h.Name = "XPlmHeader"
        h.FieldCollection.AddField("functionmodule", functionModule)
        head.ParameterList.StructureCollection.Add(h)
        For Each f As String In files
            Dim c As IXPlmDocument = New CXPlmDocument
            c.ParameterList.FieldCollection.AddField("ModelFullName", f)
            head.Children.Add(c)
        Next
        Return head
    End Function

    Public Function Detail(file As String, field As String) As String
        Return Vault("getFileDetails", file).Children(1).ParameterList.FieldCollection.getItemByName2(field)
    End Function

    Public Function Solid() As XPlmSolidEdgeConnector.CSolidEdge
        Return New XPlmSolidEdgeConnector.CSolidEdge
    End Function

    ''' <summary>Opens the file in the Solid Edge session; it becomes the active document.</summary>
    Public Function Open(file As String) As Object
        Return Solid().Open(file)
    End Function

    Public Function AddIn() As XPlmSolidEdgeAddin.XPlmAddIn
        Return Solid().GetAddInObject("XPlmSolidEdgeAddin.XPlmAddIn").Object
    End Function

    ''' <summary>RunMacro(job) through the framework; the output list.</summary>
    Public Function Run(job As String, Optional pInput As IParameterList = Nothing) As IParameterList
        Dim pIn As IParameterList = If(pInput, New CParameterList)
        Dim pOut As IParameterList = New CParameterList
        Dim u As SolmeTro.CXPlmUtilities = New SolmeTro.CXPlmUtilities
        u.RunMacro(ProgId, job, pIn, pOut)
        Return pOut
    End Function

    ''' <summary>RunMacro2(job) through the framework with a document naming the file; the output document.</summary>
    Public Function Run2(job As String, file As String, Optional pInput As IXPlmDocument = Nothing) As IXPlmDocument
        Dim pIn As IXPlmDocument = If(pInput, New CXPlmDocument)
        If file IsNot Nothing Then pIn.ParameterList.FieldCollection.AddField("ModelFullName", file)
        Dim pOut As IXPlmDocument = New CXPlmDocument
        Dim u As SolmeTro.CXPlmUtilities = New SolmeTro.CXPlmUtilities
        u.RunMacro2(ProgId, job, pIn, pOut)
        Return pOut
    End Function

    Public Sub NoError(pOut As IParameterList)
        Dim e As String = ErrorOf(pOut)
        Assert.True(e = "", e)
    End Sub

    Public Function ErrorOf(pOut As IParameterList) As String
        Return pOut.FieldCollection.getItemByName2("ErrorMessage")
    End Function

    Public Function List(ParamArray fields As Object()) As IParameterList
        Dim l As IParameterList = New CParameterList
        For i As Integer = 0 To fields.Length - 2 Step 2
            l.FieldCollection.AddField(CStr(fields(i)), fields(i + 1))
        Next
        Return l
    End Function

    Public Function WithPages(l As IParameterList) As IParameterList
        Dim s As IStructure = New CStructure
        s.Name = "EdgeBarPageIdentifier"
        s.FieldCollection.AddField("EdgeBar_0", "PDMP")
        l.StructureCollection.Add(s)
        Return l
    End Function

    Public Function Prop(fileName As String, name As String) As String
        Return File.ReadAllLines(fileName).Where(Function(l) l.StartsWith("Property: " & name & "=")).Select(Function(l) l.Substring(("Property: " & name & "=").Length)).FirstOrDefault()
    End Function
End Module

''' <summary>
''' The README's start runs each job in a process of its own, whose stand-in Solid Edge session is created with the
''' variables of that process. A new application domain stands for that process here: the session and the engine are
''' created there, after the test has set the variables. Returns the output's ErrorMessage and then the active document.
''' </summary>
Public NotInheritable Class NewStart
    Public Shared Function Run(job As String) As String()
        Dim domain As AppDomain = AppDomain.CreateDomain(job, Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            domain.SetData("job", job)
            domain.DoCallBack(AddressOf RunJob)
            Return {CStr(domain.GetData("ErrorMessage")), CStr(domain.GetData("ActiveDocument"))}
        Finally
            AppDomain.Unload(domain)
        End Try
    End Function

    Private Shared Sub RunJob()
        Dim pIn As IParameterList = New CParameterList, pOut As IParameterList = New CParameterList
        Call New SolmeTro.CXPlmUtilities().RunMacro(SE.ProgId, CStr(AppDomain.CurrentDomain.GetData("job")), pIn, pOut)
        Dim solidEdge As New XPlmSolidEdgeConnector.CSolidEdge
        AppDomain.CurrentDomain.SetData("ErrorMessage", pOut.FieldCollection.getItemByName2("ErrorMessage"))
        AppDomain.CurrentDomain.SetData("ActiveDocument", solidEdge.GetFullName(solidEdge.GetActiveDocument()))
    End Sub
End Class
