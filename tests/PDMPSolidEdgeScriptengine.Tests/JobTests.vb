Imports System.IO
Imports CalroTec
Imports Xunit

''' <summary>One test per job of the engine, started as the framework starts it. (info only shows the modal About box.)</summary>
Public Class JobTests

    ''' <summary>
    ''' Starts each job of the engine by name through RunMacro or RunMacro2, after arranging the
    ''' vault and the open document with the fixture helpers. Each test then checks the ErrorMessage
    ''' and the state the job should leave. That state is read back as lock and version fields
    ''' through Detail, as Property and Reference lines in the small model files, or from the
    ''' add-in's tree and property grid. Most tests open their document first, because jobs act on
    ''' the active document of the shared session. The last test runs a job in a new application
    ''' domain, so the session sees a variable set beforehand.
    ''' </summary>
    <Fact>
    Public Sub Connect_logs_into_the_vault()
        NoError(Run("connect"))
        ' A successful connect leaves the vault's state file in the .pdmp folder under the vault
        ' directory.
        Assert.True(File.Exists(Path.Combine(VaultDir, ".pdmp", "vault.xml")))
    End Sub

    <Fact>
    Public Sub Disconnect_and_connect_again()
        NoError(Run("disconnect"))
        NoError(Run("connect"))
    End Sub

    <Fact>
    Public Sub ShowProperties_and_ShowDataCard_show_the_card_of_the_active_document()
        Dim m = NewModel("card")
        Open(m.Asm)
        NoError(Run("showProperties"))
        NoError(Run("showDataCard"))
    End Sub

    <Fact>
    Public Sub OpenPDMPVault_shows_the_file_in_the_explorer()
        Dim m = NewModel("exp")
        Open(m.Part1)
        Dim log As String = Path.Combine(Root, "explorer.log")
        ' EXPLORER_LOG names the file the test reads afterwards, and the test output folder is put
        ' first on PATH so it is searched before the rest.
        Environment.SetEnvironmentVariable("EXPLORER_LOG", log)
        Environment.SetEnvironmentVariable("PATH", AppDomain.CurrentDomain.BaseDirectory & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        NoError(Run("openPDMPVault"))
        ' The log may appear only after the job returns, so it is polled every 100 ms, 100 times,
        ' about 10 seconds in all, before its text is checked.
        For i As Integer = 1 To 100
            If File.Exists(log) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Contains("with exp_p1.par selected", File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub OpenPdmpToolForSearching_opens_the_vault_search_tool()
        NoError(Run("openPdmpToolForSearching"))
    End Sub

    <Fact>
    Public Sub Checkout_locks_the_active_document_and_reopens_it_writable()
        Dim m = NewModel("co")
        ' Checking in the assembly and its .cfg unlocks them and opens the assembly read-only;
        ' checkout must then lock both and make the open document writable.
        Vault("checkinFiles", m.Asm, m.Cfg)
        Open(m.Asm)
        Assert.True(Solid().GetReadOnlyState2(m.Asm))
        NoError(Run("checkout"))
        Assert.Equal("True", Detail(m.Asm, "IsLocked"))
        Assert.Equal("True", Detail(m.Cfg, "IsLocked"))
        Assert.False(Solid().GetReadOnlyState2(m.Asm))
    End Sub

    <Fact>
    Public Sub Checkin_saves_checks_in_and_writes_the_CAD_BOM()
        Dim m = NewModel("ci")
        Open(m.Asm)
        ' A model fresh from NewModel is still checked out, so checkin brings it to version 1,
        ' unlocked and read-only.
        NoError(Run("checkin"))
        Assert.Equal("False", Detail(m.Asm, "IsLocked"))
        Assert.Equal("1", Detail(m.Asm, "LatestVersion"))
        Assert.True(Solid().GetReadOnlyState2(m.Asm))
        Dim bom = Vault("getComputedBoms", m.Asm).Children(1)
        ' The assembly lists _p1.par twice and _p2.psm once, yet the BOM has 2 children, one per
        ' distinct part.
        Assert.Equal(2, bom.Children.Count)
    End Sub

    <Fact>
    Public Sub Checkin_of_the_documents_the_addin_hands_over()
        Dim m = NewModel("ci2")
        Open(m.Part1)
        Dim pIn As IXPlmDocument = New CXPlmDocument
        pIn.Children = New CXPlmDocumentCollection
        ' The document handed over is the active part as GetActiveDocument2 describes it; only
        ' that file is checked in, so the assembly stays locked.
        pIn.Children.Add(Solid().GetActiveDocument2())
        NoError(Run2("checkin", Nothing, pIn).ParameterList)
        Assert.Equal("False", Detail(m.Part1, "IsLocked"))
        Assert.Equal("True", Detail(m.Asm, "IsLocked"))
    End Sub

    <Fact>
    Public Sub UndoCheckout_brings_back_the_checked_in_version()
        Dim m = NewModel("undo")
        Vault("checkinFiles", m.Asm)
        Vault("checkoutFiles", m.Asm)
        ' The line appended after checkout is a local change, and undoCheckout must discard it by
        ' bringing back the checked-in file.
        File.AppendAllLines(m.Asm, {"Property: Changed=yes"})
        Open(m.Asm)
        NoError(Run("undoCheckout"))
        Assert.Equal("False", Detail(m.Asm, "IsLocked"))
        Assert.Null(Prop(m.Asm, "Changed"))
    End Sub

    <Fact>
    Public Sub UpdateProperties_fills_the_property_grid_with_the_vault_data()
        Dim m = NewModel("up")
        Dim view = Open(m.Part1)
        NoError(Run("updateProperties", WithPages(New CParameterList)))
        Dim shown = AddIn().GetDataPropertyGrid("PDMP")
        Assert.Equal(m.Part1, shown.ParameterList.FieldCollection.getItemByName2("ModelFullName"))
        ' NewModel left the part checked out, so the grid must show IsLocked True.
        Assert.Equal("True", shown.ParameterList.FieldCollection.getItemByName2("IsLocked"))
    End Sub

    <Fact>
    Public Sub UpdateProperties_needs_the_edge_bar_pages()
        Dim m = NewModel("up2")
        Open(m.Part1)
        ' Without the EdgeBarPageIdentifier structure the job has no page to fill and must report
        ' an error.
        Assert.NotEqual("", ErrorOf(Run("updateProperties")))
    End Sub

    <Fact>
    Public Sub UpdateTitlebox_writes_the_vault_data_into_the_draft()
        Dim m = NewModel("tb")
        Open(m.Draft)
        NoError(Run("updateTitlebox", WithPages(New CParameterList)))
        ' A newly added file is expected in the state Work in Progress, written into the draft as
        ' a property line.
        Assert.Equal("Work in Progress", Prop(m.Draft, "CurrentState"))
        Assert.NotNull(AddIn().GetDataPropertyGrid("PDMP"))
    End Sub

    <Fact>
    Public Sub ActiveDocumentUpdateProperties_shows_the_model_tree()
        Dim m = NewModel("tree")
        Dim view = Open(m.Asm)
        NoError(Run("ActiveDocumentUpdateProperties", WithPages(List("ModelDoc", view))))
        Dim root = AddIn().GetDataTreeListView("PDMP").Children(1)
        Assert.Equal(m.Asm, root.ParameterList.FieldCollection.getItemByName2("ModelFullName"))
        ' The three references of the assembly give 2 children, so the repeated reference to
        ' _p1.par forms one entry.
        Assert.Equal(2, root.Children.Count)
    End Sub

    <Fact>
    Public Sub RefreshWorkspaceBrowser_shows_the_tree_of_the_active_document()
        Dim m = NewModel("rwb")
        ' The tree is first filled for the assembly; refresh must rebuild it for the draft now
        ' active, with no ModelDoc passed.
        Run("ActiveDocumentUpdateProperties", WithPages(List("ModelDoc", Open(m.Asm))))
        Open(m.Draft)
        NoError(Run("refreshWorkspaceBrowser"))
        Dim root = AddIn().GetDataTreeListView("PDMP").Children(1)
        Assert.Equal(m.Draft, root.ParameterList.FieldCollection.getItemByName2("ModelFullName"))
    End Sub

    <Fact>
    Public Sub ReplaceByVersion_gets_the_version_chosen_in_the_history()
        Dim m = NewModel("rbv")
        Vault("checkinFiles", m.Part1)
        Vault("checkoutFiles", m.Part1)
        File.AppendAllLines(m.Part1, {"Property: Second=yes"})
        ' Two check-ins give versions 1 and 2, and only version 2 has the Second property.
        Vault("checkinFiles", m.Part1)
        Open(m.Part1)
        Dim root As IXPlmDocument = Solid().GetActiveDocument2()
        ' The version to fetch travels as a Version field on the document passed as RootDocument.
        root.ParameterList.FieldCollection.AddField("Version", "1")
        NoError(Run("replaceByVersion", List("RootDocument", root)))
        Assert.Equal("1", Detail(m.Part1, "LocalVersion"))
        Assert.Null(Prop(m.Part1, "Second"))
    End Sub

    <Fact>
    Public Sub ReplaceByLatestVersion_gets_the_latest_version()
        Dim m = NewModel("rbl")
        Vault("checkinFiles", m.Part1)
        Vault("checkoutFiles", m.Part1)
        File.AppendAllLines(m.Part1, {"Property: Second=yes"})
        Vault("checkinFiles", m.Part1)
        ' A getVersions request whose child carries Version 1 puts version 1 in the working
        ' folder, so the job has an older copy to replace with version 2.
        Dim older = Request("getVersions", m.Part1)
        older.Children(1).ParameterList.FieldCollection.AddField("Version", "1")
        Call New PDMPConnector.CPDMPConnector().InvokeMethod(older)
        Assert.Equal("1", Detail(m.Part1, "LocalVersion"))
        Open(m.Part1)
        NoError(Run("replaceByLatestVersion"))
        Assert.Equal("2", Detail(m.Part1, "LocalVersion"))
        Assert.Equal("yes", Prop(m.Part1, "Second"))
    End Sub

    <Fact>
    Public Sub ChangeState_moves_the_file_to_the_next_state()
        Dim m = NewModel("cs")
        Vault("checkinFiles", m.Part2)
        Open(m.Part2)
        ' After check-in the file is expected in its first state, and one changeState moves it to
        ' Pending Approval.
        NoError(Run("changeState"))
        Assert.Equal("Pending Approval", Detail(m.Part2, "CurrentState"))
    End Sub

    <Fact>
    Public Sub UpdateCADBOM_sends_the_BOM_of_the_active_assembly()
        Dim m = NewModel("bom")
        Vault("checkinFiles", m.Asm)
        Open(m.Asm)
        NoError(Run("updateCADBOM"))
        Dim bom = Vault("getComputedBoms", m.Asm).Children(1)
        Assert.Equal(2, bom.Children.Count)
    End Sub

    <Fact>
    Public Sub UpdateCADBOM_takes_the_documents_selected_in_the_tree()
        Dim m = NewModel("bsel")
        Open(m.Asm)
        ' The tree is built for the draft, which references the assembly, and the draft becomes
        ' active.
        NoError(Run("ActiveDocumentUpdateProperties", WithPages(List("ModelDoc", Open(m.Draft)))))
        ' SelectInTreeListView returns 1 when one entry is selected by name; updateCADBOM must
        ' then take that selection instead of the active draft, so the draft's BOM stays empty.
        Assert.Equal(1, AddIn().SelectInTreeListView("PDMP", "bsel_asm.asm"))
        NoError(Run("updateCADBOM"))
        Assert.Equal(2, Vault("getComputedBoms", m.Asm).Children(1).Children.Count)
        Assert.Equal(0, Vault("getComputedBoms", m.Draft).Children(1).Children.Count)
    End Sub

    <Fact>
    Public Sub RefGetAll_gives_the_reference_tree_with_the_cfg()
        Dim m = NewModel("rga")
        Dim root = Run2("RefGetAll", m.Asm).Children(1)
        Dim names = root.Children.Cast(Of IXPlmDocument).Select(Function(d) d.ParameterList.FieldCollection.getItemByName2("ModelName")).ToList()
        ' Children come in reference order with the .cfg last; _p1.par is referenced twice, hence
        ' ModelQuantity 2, and its ModelRecursionFlag is 0.
        Assert.Equal({"rga_p1.par", "rga_p2.psm", "rga_asm.cfg"}, names)
        Assert.Equal("2", root.Children(1).ParameterList.FieldCollection.getItemByName2("ModelQuantity"))
        Assert.Equal("0", root.Children(1).ParameterList.FieldCollection.getItemByName2("ModelRecursionFlag"))
    End Sub

    <Fact>
    Public Sub RefSetPath_points_a_reference_at_its_new_path()
        Dim m = NewModel("rsp")
        Dim pIn As IXPlmDocument = New CXPlmDocument
        pIn.Children = New CXPlmDocumentCollection
        Dim ref As IXPlmDocument = New CXPlmDocument
        ' mpbRefId names the reference to move and mbsPath gives its new path.
        ref.ParameterList.FieldCollection.AddField("mpbRefId", m.Part1)
        ref.ParameterList.FieldCollection.AddField("mbsPath", InVault("rsp_new.par"))
        pIn.Children.Add(ref)
        NoError(Run2("RefSetPath", m.Asm, pIn).ParameterList)
        ' Both lines that referred to _p1.par must change, while the _p2.psm line stays as it was
        ' written.
        Assert.Equal(2, File.ReadAllLines(m.Asm).Count(Function(l) l = "Reference: " & InVault("rsp_new.par")))
        Assert.Contains("Reference: rsp_p2.psm", File.ReadAllLines(m.Asm))
    End Sub

    <Fact>
    Public Sub GetRefConfigInfo_answers_without_error()
        Dim m = NewModel("grc")
        NoError(Run2("GetRefConfigInfo", m.Asm).ParameterList)
    End Sub

    <Fact>
    Public Sub GetConfigurations_names_the_family_members()
        Dim m = NewModel("cfg")
        ' Field names and values in this structure are both the FamilyMember names of the
        ' assembly.
        Dim names = Run2("GetConfigurations", m.Asm).Children(1).ParameterList.getStructure("ModelConfigurationNames")
        Assert.Equal("Short", names.FieldCollection.getItemByName2("Short"))
        Assert.Equal("Long", names.FieldCollection.getItemByName2("Long"))
    End Sub

    <Fact>
    Public Sub AttribGet_reads_the_mapped_property_sets()
        Dim m = NewModel("ag")
        File.AppendAllLines(m.Asm, {"Property: Material=Steel"})
        Dim doc = Run2("AttribGet", m.Asm).Children(1)
        ' The Title line maps to the SummaryInformation set, and a property without a set prefix,
        ' such as Material, maps to Custom.
        Assert.Equal("Bracket assembly", doc.ParameterList.getFieldFromStructureCollection("Title", "SummaryInformation").StringValue)
        Assert.Equal("Steel", doc.ParameterList.getFieldFromStructureCollection("Material", "Custom").StringValue)
    End Sub

    <Fact>
    Public Sub AttribSet_writes_the_mapped_properties()
        Dim m = NewModel("as")
        Dim pIn As IXPlmDocument = New CXPlmDocument
        ' Each triple is structure name, attribute name and value; Number in ProjectInformation is
        ' expected to land on the Document Number property line.
        For Each a In {({"Custom", "Material", "Steel"}), ({"ProjectInformation", "Number", "A-100"})}
            Dim s As IStructure = New CStructure
            s.Name = a(0)
            s.FieldCollection.AddField("mbsAttribName", a(1))
            s.FieldCollection.AddField("moValue", a(2))
            pIn.ParameterList.StructureCollection.Add(s)
        Next
        NoError(Run2("AttribSet", m.Part1, pIn).ParameterList)
        Assert.Equal("Steel", Prop(m.Part1, "Material"))
        Assert.Equal("A-100", Prop(m.Part1, "ProjectInformation.Document Number"))
    End Sub

    <Fact>
    Public Sub PreviewCreate_makes_the_preview_of_a_file()
        Dim m = NewModel("pv")
        NoError(Run2("PreviewCreate", m.Part1).ParameterList)
        ' A file that does not exist must give an error, not an empty preview.
        Assert.NotEqual("", ErrorOf(Run2("PreviewCreate", InVault("missing.par")).ParameterList))
    End Sub

    <Fact>
    Public Sub GetGenericPlmInterface_gives_the_users_interface()
        Dim pOut = Run("getGenericPlmInterface")
        NoError(pOut)
        Assert.Equal("GenericPLM", pOut.FieldCollection.getItemByName2("GENERIC_PLM_INTERFACE"))
    End Sub

    <Fact>
    Public Sub Convert_exports_the_draft_as_pdf()
        Dim m = NewModel("conv")
        Dim pIn = List("TargetFormat", "pdf")
        ' The files to convert come as rows of a table named EdmCmdDataCollection, one
        ' ModelFullName per row; the pdf is expected beside the draft, under the draft's base
        ' name.
        Dim t As ITable = New CTable
        t.Name = "EdmCmdDataCollection"
        Dim row As IFieldCollection = New CFieldCollection
        row.AddField("ModelFullName", m.Draft)
        t.FieldCollectionTable.Add(row)
        pIn.TableCollection.Add(t)
        NoError(Run("convert", pIn))
        Dim pdf As String = Path.Combine(VaultDir, "conv_draft.pdf")
        Assert.Contains("Format: PDF", File.ReadAllLines(pdf))
    End Sub

    <Fact>
    Public Sub ActiveDocumentCheckOut_leaves_a_checked_out_document_as_it_is()
        Dim m = NewModel("adc")
        ' The part from NewModel is already checked out, so the job must leave it locked and
        ' report no error.
        NoError(Run("ActiveDocumentCheckOut", List("ModelDoc", Open(m.Part1))))
        Assert.Equal("True", Detail(m.Part1, "IsLocked"))
    End Sub

    <Fact>
    Public Sub Checkout_of_a_file_outside_the_vault_fails()
        Dim outside As String = Path.Combine(Root, "outside.par")
        File.WriteAllLines(outside, {"Type: Part"})
        Open(outside)
        Assert.NotEqual("", ErrorOf(Run("checkout")))
    End Sub

    <Fact>
    Public Sub Checkout_of_a_file_checked_out_by_another_user_fails()
        Dim m = NewModel("cob")
        Dim state As String = Path.Combine(VaultDir, ".pdmp", "vault.xml")
        Dim x = Xml.Linq.XElement.Load(state)
        ' Setting another LockUser on the file's entry in the vault's state file makes it checked
        ' out by someone else.
        x.Elements("File").First(Function(f) f.@Name = "cob_p1.par").@LockUser = "someone"
        x.Save(state)
        Open(m.Part1)
        Assert.Contains("could not be checked out", ErrorOf(Run("checkout")))
    End Sub

    <Fact>
    Public Sub Checkout_tells_a_vault_subfolder_from_a_sibling_folder_with_the_same_prefix()
        Dim inSub As String = InVault(Path.Combine("sub", "sub_p.par"))
        Directory.CreateDirectory(Path.GetDirectoryName(inSub))
        File.WriteAllLines(inSub, {"Type: Part"})
        Vault("addFiles", inSub)
        Vault("checkinFiles", inSub)
        Open(inSub)
        NoError(Run("checkout"))
        Assert.Equal("True", Detail(inSub, "IsLocked"))
        ' The path VaultDir & "2" begins with the vault folder's path as text but lies in a
        ' sibling folder outside the vault, so checkout there must fail while the real subfolder
        ' works.
        Dim sibling As String = Path.Combine(VaultDir & "2", "sib_p.par")
        Directory.CreateDirectory(Path.GetDirectoryName(sibling))
        File.WriteAllLines(sibling, {"Type: Part"})
        Open(sibling)
        Assert.NotEqual("", ErrorOf(Run("checkout")))
    End Sub

    <Fact>
    Public Sub Start_with_SOLIDEDGE_STANDIN_MODELS_checks_out_and_keeps_the_document_open()
        Dim m = NewModel("Start")
        Vault("checkinFiles", m.Asm, m.Cfg)
        ' NewStart creates the session in a new application domain after this variable is set;
        ' Finally clears the variable so later tests are unaffected.
        Environment.SetEnvironmentVariable("SOLIDEDGE_STANDIN_MODELS", m.Asm)
        Dim result As String()
        Try
            result = NewStart.Run("checkout")
        Finally
            Environment.SetEnvironmentVariable("SOLIDEDGE_STANDIN_MODELS", Nothing)
        End Try
        ' The result pairs an empty ErrorMessage with the active document, which must still be the
        ' assembly after the checkout.
        Assert.Equal({"", m.Asm}, result)
        Assert.Equal("True", Detail(m.Asm, "IsLocked"))
    End Sub
End Class
