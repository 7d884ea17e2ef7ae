Imports System.IO
Imports CalroTec
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The vault's file-format requests, started as the framework starts them (RunMacro2 by ProgId), routed by the
''' transaction file to the Solid Edge engine for .asm/.par/.psm/.dft files, over small models in a vault folder.
''' </summary>
Public Class RoutingTests
    ''' <summary>
    ''' The ProgId that every Run2 call hands to RunMacro2; the framework starts the script engine
    ''' under this name, and the transaction file then routes each job to the Solid Edge engine or
    ''' to plain conversion.
    ''' </summary>
    Private Const ProgId As String = "FileFormatPluginScriptengine.CScriptEngine"
    ''' <summary>
    ''' Shared, so the temporary vault is made once, when the class's shared fields are first
    ''' initialized. That happens before any test's constructor runs, so PDMPVaultRoot is already
    ''' set when the first addFiles request reaches the connector.
    ''' </summary>
    Private Shared ReadOnly VaultDir As String = MakeVault()
    Private ReadOnly Asm, Part, Cfg As String

    Private Shared Function MakeVault() As String
        ' The root folder name carries eight hex characters of a new GUID, e.g. "ff007_1a2b3c4d",
        ' so repeated runs start from an empty folder. The vault itself is its "ffvault"
        ' subfolder, while the environment variable gets only the root.
        Dim root As String = Path.Combine(Path.GetTempPath(), "ff007_" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(Path.Combine(root, "ffvault"))
        Environment.SetEnvironmentVariable("PDMPVaultRoot", root)
        Return Path.Combine(root, "ffvault")
    End Function

    ''' <summary>Each test gets its own assembly (two parts and the .cfg), added to the vault and so checked out.</summary>
    Public Sub New()
        ' A six-character prefix per test gives each test its own model names in the shared vault
        ' folder, e.g. "m1a2b3c.asm", "m1a2b3c_1.par", "m1a2b3c_2.par" and "m1a2b3c.cfg".
        Dim p As String = "m" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Asm = VaultDir & "\" & p & ".asm" : Part = VaultDir & "\" & p & "_1.par" : Cfg = VaultDir & "\" & p & ".cfg"
        ' The assembly text holds the title property and one Reference line per part. AttribGet,
        ' RefGetAll and RefSetPath are checked against these lines.
        File.WriteAllLines(Asm, {"Type: Assembly", "Property: SummaryInformation.Title=Bracket assembly", "Reference: " & p & "_1.par", "Reference: " & p & "_2.par"})
        File.WriteAllLines(Part, {"Type: Part"})
        File.WriteAllLines(VaultDir & "\" & p & "_2.par", {"Type: Part"})
        File.WriteAllLines(Cfg, {"# configurations"})
        ' The addFiles request is a head document whose XPlmHeader structure names the function
        ' module, with one child per file carrying ModelFullName. Only Asm, Part and Cfg are sent;
        ' the second part exists in the folder but is not added.
        Dim head As IXPlmDocument = New CXPlmDocument
        head.Children = New CXPlmDocumentCollection
        Dim h As IStructure = New CStructure
        h.Name = "XPlmHeader"
        h.FieldCollection.AddField("functionmodule", "addFiles")
        head.ParameterList.StructureCollection.Add(h)
        For Each f In {Asm, Part, Cfg}
            Dim c As IXPlmDocument = New CXPlmDocument
            c.ParameterList.FieldCollection.AddField("ModelFullName", f)
            head.Children.Add(c)
        Next
        ' Adding leaves the files checked out, so AttribSet and RefSetPath are able to write into
        ' them.
        Call New PDMPConnector.CPDMPConnector().InvokeMethod(head)
    End Sub

    Private Function Run2(job As String, file As String, Optional pIn As IXPlmDocument = Nothing) As IXPlmDocument
        ' ModelFullName is added whether or not the caller passed pIn, so callers supply only
        ' their extra structures or children.
        pIn = If(pIn, New CXPlmDocument)
        pIn.ParameterList.FieldCollection.AddField("ModelFullName", file)
        Dim pOut As IXPlmDocument = New CXPlmDocument
        Dim u As SolmeTro.CXPlmUtilities = New SolmeTro.CXPlmUtilities
        u.RunMacro2(ProgId, job, pIn, pOut)
        Return pOut
    End Function

    Private Shared Function Err(d As IXPlmDocument) As String
        ' Every test reads an empty ErrorMessage as success and any other text as failure.
        Return d.ParameterList.FieldCollection.getItemByName2("ErrorMessage")
    End Function

    Private Shared Function Names(d As IXPlmDocument) As String()
        ' Backslashes become slashes before GetFileName, so the name is found whichever separator
        ' the returned path uses.
        Return d.Children.Cast(Of IXPlmDocument).Select(Function(c) IO.Path.GetFileName(c.ParameterList.FieldCollection.getItemByName2("ModelFullName").Replace("\", "/"))).ToArray()
    End Function

    <Fact>
    Public Sub AttribGet_gives_one_structure_per_attribute()
        Dim pOut = Run2("AttribGet", Asm)
        Assert.Equal("", Err(pOut))
        ' The first child (index 1) of the output describes the file. Its structure name joins the
        ' property set and the attribute with "@", taken from the model's
        ' "SummaryInformation.Title" line.
        Dim s = pOut.Children(1).ParameterList.getStructure("SummaryInformation@Title")
        Assert.Equal("Title", s.FieldCollection.getItemByName2("mbsAttribName"))
        Assert.Equal("Bracket assembly", s.FieldCollection.getItemByName2("moValue"))
        Assert.Equal("VT_BSTR", s.FieldCollection.getItemByName2("moValueType"))
    End Sub

    <Fact>
    Public Sub AttribGet_of_a_file_the_engine_cannot_read_fails()
        ' No file exists at this path, so the engine must report the failure as a non-empty
        ' ErrorMessage.
        Assert.NotEqual("", Err(Run2("AttribGet", VaultDir & "\missing.par")))
    End Sub

    <Fact>
    Public Sub AttribSet_writes_through_the_engine()
        Dim pIn As IXPlmDocument = New CXPlmDocument
        Dim s As IStructure = New CStructure
        s.Name = "Custom"
        s.FieldCollection.AddField("mbsAttribName", "Material")
        s.FieldCollection.AddField("moValue", "Steel")
        pIn.ParameterList.StructureCollection.Add(s)
        Assert.Equal("", Err(Run2("AttribSet", Part, pIn)))
        ' The attribute comes back as a Property line in the part's text, with its name from
        ' mbsAttribName and its value from moValue.
        Assert.Contains("Property: Material=Steel", File.ReadAllLines(Part))
    End Sub

    <Fact>
    Public Sub RefGetAll_gives_the_engines_reference_tree()
        Dim pOut = Run2("RefGetAll", Asm)
        Assert.Equal("", Err(pOut))
        ' There are three references: the two parts from the assembly's Reference lines plus the
        ' .cfg, which the tree lists last.
        Assert.Equal(3, pOut.Children(1).Children.Count)
        Assert.Equal(IO.Path.GetFileName(Cfg.Replace("\", "/")), Names(pOut.Children(1)).Last())
    End Sub

    <Fact>
    Public Sub RefGetAll_of_a_file_without_engine_converts_the_input()
        Dim pIn As IXPlmDocument = New CXPlmDocument
        ' The .cfg has no engine, so its output is the converted input. ModelName passes through
        ' unchanged, and ModelFullName is the requested file.
        pIn.ParameterList.FieldCollection.AddField("ModelName", "x.cfg")
        Dim pOut = Run2("RefGetAll", Cfg, pIn)
        Assert.Equal("", Err(pOut))
        Assert.Equal("x.cfg", pOut.Children(1).ParameterList.FieldCollection.getItemByName2("ModelName"))
        Assert.Equal(Cfg, pOut.Children(1).ParameterList.FieldCollection.getItemByName2("ModelFullName"))
    End Sub

    <Fact>
    Public Sub RefSetPath_replaces_through_the_engine()
        Dim pIn As IXPlmDocument = New CXPlmDocument
        pIn.Children = New CXPlmDocumentCollection
        Dim ref As IXPlmDocument = New CXPlmDocument
        ' mpbRefId holds the path that is referenced now and mbsPath the new one. Afterwards the
        ' assembly's Reference line must carry the full new path.
        ref.ParameterList.FieldCollection.AddField("mpbRefId", Part)
        ref.ParameterList.FieldCollection.AddField("mbsPath", VaultDir & "\renamed.par")
        pIn.Children.Add(ref)
        Assert.Equal("", Err(Run2("RefSetPath", Asm, pIn)))
        Assert.Contains("Reference: " & VaultDir & "\renamed.par", File.ReadAllLines(Asm))
    End Sub

    ''' <summary>The RunMacro start with a document: its children go in (RefSetPath's pairs) and come out (RefGetAll's tree).</summary>
    <Fact>
    Public Sub RunMacro_start_takes_and_prints_child_documents()
        ' The second part's name is derived from the first, "m…_1.par" becoming "m…_2.par".
        Dim part2 As String = Part.Replace("_1.par", "_2.par")
        Dim input As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml")
        ' The root document names the assembly, and its two child documents are the reference
        ' pairs that move both parts to new1.par and new2.par.
        File.WriteAllText(input, "<Document><ParameterList><Field Name=""ModelFullName"">" & Asm & "</Field></ParameterList>" &
            "<Document><ParameterList><Field Name=""mpbRefId"">" & Part & "</Field><Field Name=""mbsPath"">" & VaultDir & "\new1.par</Field></ParameterList></Document>" &
            "<Document><ParameterList><Field Name=""mpbRefId"">" & part2 & "</Field><Field Name=""mbsPath"">" & VaultDir & "\new2.par</Field></ParameterList></Document></Document>")
        ' The new targets are copies of the parts, so the renamed references point at files that
        ' exist in the vault.
        File.Copy(Part, VaultDir & "\new1.par")
        File.Copy(part2, VaultDir & "\new2.par")
        Dim stdout As TextWriter = Console.Out
        Dim printed As New StringWriter
        Try
            ' RefSetPath's printout is thrown away; only RefGetAll's output is caught in printed.
            Console.SetOut(New StringWriter)
            Assert.Equal(0, RunMacro.Program.Main({ProgId, "RefSetPath", input}))
            Console.SetOut(printed)
            Assert.Equal(0, RunMacro.Program.Main({ProgId, "RefGetAll", input}))
        Finally
            ' Restoring the console in Finally keeps a failing Main from leaving later tests
            ' writing into a StringWriter.
            Console.SetOut(stdout)
        End Try
        ' Only the text before the first "<!--" is parsed, which keeps the printed document apart
        ' from anything that follows it.
        Dim text As String = printed.ToString().Split({"<!--"}, StringSplitOptions.None)(0)
        Dim root = RunMacro.Program.ReadDocument(XDocument.Parse(text).Root)
        ' After the rename, the tree lists new1.par, new2.par and then the .cfg, in that order.
        Assert.Equal({"new1.par", "new2.par", IO.Path.GetFileName(Cfg.Replace("\", "/"))}, Names(root.Children(1)))
    End Sub

    <Fact>
    Public Sub GetRefConfigInfo_converts_each_reference()
        Dim pOut = Run2("GetRefConfigInfo", Asm)
        Assert.Equal("", Err(pOut))
        Dim root = pOut.Children(1)
        ' The assembly root is converted with its own ModelType, and each of its three references
        ' becomes a converted child with its own fields.
        Assert.Equal("3", root.ParameterList.FieldCollection.getItemByName2("ModelType"))
        Assert.Equal(3, root.Children.Count)
        Assert.Equal("0", root.Children(1).ParameterList.FieldCollection.getItemByName2("ModelRecursionFlag"))
    End Sub
End Class
