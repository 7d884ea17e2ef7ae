Imports System.IO
Imports CalroTec
Imports XPlmNXConnector
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One environment for all tests: a root folder (FenraTraRootDir) with the installed xml files and
''' test properties (silent errors, external references on, the search tool), a vault root
''' (PDMPVaultRoot), ug_inspect (UGII_ROOT_DIR) and explorer on PATH. Each case gets a fresh
''' assembly in its own folder of the vault: asm.prt with part1.prt and part2.prt, part2 WAVE-linked
''' to part1.
''' </summary>
Public Module TestEnv
    Private initialized As Boolean
    Public BinDir As String = AppDomain.CurrentDomain.BaseDirectory
    Public RootDir As String
    Public VaultDir As String

    Public Sub Init()
        If initialized Then Return
        initialized = True
        RootDir = Path.Combine(Path.GetTempPath(), "PelneTorTests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(RootDir, "xml"))
        For Each f In Directory.GetFiles(Path.Combine(BinDir, "xml"))
            File.Copy(f, Path.Combine(RootDir, "xml", Path.GetFileName(f)))
        Next
        File.WriteAllText(Path.Combine(RootDir, "xml", "Properties.~Tests.xml"),
            "<Properties><Property Name=""PDMPErrorSilent"">1</Property>" &
            "<Property Name=""NXTraverseWithExternalReferences"">TRUE</Property>" &
            "<Property Name=""NXPDMPPathToSearchTool"">" & Path.Combine(BinDir, "Search.exe") & "</Property></Properties>")
        Environment.SetEnvironmentVariable("FenraTraRootDir", RootDir)
        Environment.SetEnvironmentVariable("PDMPVaultRoot", Path.Combine(RootDir, "vaults"))
        Environment.SetEnvironmentVariable("UGII_ROOT_DIR", BinDir)
        Environment.SetEnvironmentVariable("PATH", BinDir & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Environment.SetEnvironmentVariable("SEARCH_LOG", Path.Combine(RootDir, "search.log"))
        Environment.SetEnvironmentVariable("EXPLORER_LOG", Path.Combine(RootDir, "explorer.log"))
        Dim unused As New SolmeTro.CXPlmUtilities
        unused.ReadXmlConfigurationFiles()
        VaultDir = Path.Combine(RootDir, "vaults", "PDMPVault")
        Directory.CreateDirectory(VaultDir)
    End Sub

    ''' <summary>Writes the assembly of a case (not yet in the vault) and opens it in NX as work part.</summary>
    Public Function NewAssembly(caseName As String, Optional outsideVault As Boolean = False) As String
        Init()
        Dim dir As String = Path.Combine(If(outsideVault, Path.Combine(RootDir, "local"), VaultDir), caseName)
        Directory.CreateDirectory(dir)
        File.WriteAllLines(Path.Combine(dir, "part1.prt"), {"Type: Part", "Property: Material=Steel"})
        File.WriteAllLines(Path.Combine(dir, "part2.prt"), {"Type: Part", "Property: Material=Aluminium", "WaveLink: part1.prt"})
        Dim asm As String = Path.Combine(dir, "asm.prt")
        File.WriteAllLines(asm, {"Type: Assembly", "Property: Description=Test assembly", "Reference: part1.prt", "Reference: part2.prt"})
        Session.Reset()
        Call New CNXConnector().Open(asm, True)
        Return asm
    End Function

    ''' <summary>The vault's answer for one file.</summary>
    Public Function Vault(functionModule As String, modelFullName As String) As IParameterList
        Dim head As IXPlmDocument = New CXPlmDocument
        head.Children = New CXPlmDocumentCollection
        Dim header As CStructure = New CStructure
        header.Name = "XPlmHeader"
        header.FieldCollection.AddField("functionmodule", functionModule)
        head.ParameterList.StructureCollection.Add(header)
        Dim child As IXPlmDocument = New CXPlmDocument
        child.ParameterList.FieldCollection.AddField("ModelFullName", modelFullName)
        head.Children.Add(child)
        Return New PDMPConnector.CPDMPConnector().InvokeMethod(head).Children(1).ParameterList
    End Function

    Public Function Field(list As IParameterList, name As String) As String
        Return list.FieldCollection.getItemByName2(name)
    End Function

    ''' <summary>Calls the engine as the framework does: created by its ProgId, RunMacro2 with documents.</summary>
    Public Function Run(methodName As String, ParamArray inputFields() As String) As IParameterList
        Init()
        Dim pIn As IXPlmDocument = New CXPlmDocument
        For i As Integer = 0 To inputFields.Length - 2 Step 2
            pIn.ParameterList.FieldCollection.AddField(inputFields(i), inputFields(i + 1))
        Next
        Dim pOut As IXPlmDocument = New CXPlmDocument
        Call New SolmeTro.CXPlmUtilities().RunMacro2("PelneTor.CScriptEngine", methodName, pIn, pOut)
        Return pOut.ParameterList
    End Function
End Module
