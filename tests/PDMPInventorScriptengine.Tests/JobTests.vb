Imports System.IO
Imports System.Threading
Imports System.Xml.Linq
Imports CalroTec
Imports Xunit

''' <summary>One test per job, through CScriptEngine.RunMacro / RunMacro2, on the assembly of InventorEnv.</summary>
<Collection("inventor")>
Public Class JobTests

    ''' <summary>
    ''' Casts the add-in object the Inventor session returns for that name, so a test can read back
    ''' what the engine put into the tree list view, the selection or the property grid; CType
    ''' throws if the session returns another type.
    ''' </summary>
    Private Shared Function Addin(env As InventorEnv) As XPlmInventorAddin.CXPlmAddin
        Return CType(env.Inventor.GetAddInObject("XPlmInventorAddin.CXPlmAddin"), XPlmInventorAddin.CXPlmAddin)
    End Function

    ''' <summary>A second version of the file in the vault, with the local copy back at version 1.</summary>
    Private Shared Sub SecondVersionLocalFirst(model As String)
        ' Check-out, an appended line and check-in make version 2 in the vault; getVersions with
        ' Version=1 then brings the local copy back, so Details reports mlLocalVersion 1 against
        ' mlLatestVersion 2, and the "Revision note=second" line shows whether version 2 content
        ' later reaches the file.
        InventorEnv.Vault("checkoutFiles", "checkoutFile", model)
        File.AppendAllLines(model, {"Property: Revision note=second"})
        InventorEnv.Vault("checkinFiles", "checkinFile", model)
        ' VaultModule splits "Version=1" at the first "=", so the child gets field Version with
        ' value "1".
        InventorEnv.VaultModule("getVersions", model, "Version=1")
    End Sub

    ''' <summary>Runs a job on the engine's transactions as edited (a copy of the shipped file), then goes back to the shipped file.</summary>
    Private Shared Function RunWithTransactions(env As InventorEnv, edit As Action(Of XElement), method As String, Optional input As IParameterList = Nothing) As IParameterList
        ' Edits a parsed copy of the shipped transaction file, never the file itself. The copy is
        ' saved under the vault root as the test folder's name plus .xml (for example
        ' t1a2b3c4.xml), so each test gets its own file and VaultRoot removes it with the root.
        Dim config As XDocument = XDocument.Load(Path.Combine(SolmeTro.XPlmConfiguration.XmlDir, InventorEnv.TransactionFile))
        edit(config.Root)
        Dim edited As String = Path.Combine(InventorEnv.Root, Path.GetFileName(env.Dir) & ".xml")
        config.Save(edited)
        ' The engine's statics live for the whole run, so the shipped path is restored in Finally
        ' even when the job throws; otherwise every later test would read this test's edited
        ' transactions.
        Dim shipped As Object = InventorEnv.GetGlobal("transactionFile")
        InventorEnv.SetGlobal("transactionFile", edited)
        Try
            Return env.Run(method, input)
        Finally
            InventorEnv.SetGlobal("transactionFile", shipped)
        End Try
    End Function

    Private Shared Function Transaction(config As XElement, aliasName As String) As XElement
        ' Single throws when the alias is absent or occurs twice, so an edit aimed at a wrong
        ' alias fails the test instead of changing nothing.
        Return config.Elements("Transaction").Single(Function(t) CStr(t.Element("Aliasname")) = aliasName)
    End Function

    <Fact>
    Public Sub Info_shows_the_product_and_the_engine()
        Dim env As New InventorEnv()
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("Inventor_Start")))
        ' info shows this text in the about dialog (modal, so the test reads the text below it)
        Dim text As String = New XPlmComDialogs.CXPlmAboutDlg().GetText(InventorEnv.GetGlobal("app"))
        ' The about dialog is modal, so GetText builds its text from the engine's global "app"
        ' without showing it.
        Assert.Contains("PDMPInventorScriptengine", text)
    End Sub

    <Fact>
    Public Sub Connect_sets_the_vault_and_user()
        Dim env As New InventorEnv()
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("connect")))
        ' Expected values are the ones InventorEnv set up: the vault folder PDMPVault under the
        ' root published in PDMPVaultRoot.
        Assert.Equal("PDMPVault", InventorEnv.GetGlobal("VaultName"))
        Assert.Equal(InventorEnv.VaultDir, InventorEnv.GetGlobal("VaultFullPath"))
        Assert.NotEqual("", InventorEnv.GetGlobal("User"))
    End Sub

    <Fact>
    Public Sub Disconnect_clears_the_vault()
        Dim env As New InventorEnv()
        ' Connect first, so disconnect has a vault to clear; both globals must end as empty
        ' strings, not Nothing.
        env.Run("connect")
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("disconnect")))
        Assert.Equal("", InventorEnv.GetGlobal("VaultName"))
        Assert.Equal("", InventorEnv.GetGlobal("VaultFullPath"))
    End Sub

    <Fact>
    Public Sub Checkout_locks_the_active_assembly()
        Dim env As New InventorEnv()
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("checkout")))
        ' Only the active assembly is locked: its read-only flag is gone, while p1.ipt, which it
        ' references, stays unlocked.
        Assert.Equal("True", InventorEnv.Details(env.Asm).getItemByName2("IsLocked"))
        Assert.False(New FileInfo(env.Asm).IsReadOnly)
        Assert.Equal("False", InventorEnv.Details(env.P1).getItemByName2("IsLocked"))
    End Sub

    <Fact>
    Public Sub Checkin_makes_a_version_and_the_CAD_BOM()
        Dim env As New InventorEnv()
        env.Run("checkout")
        Dim props As IStructureCollection = New CStructureCollection
        Dim custom As IStructure = New CStructure
        custom.Name = "Custom"
        custom.FieldCollection.AddField("Description", "Gear box 2")
        props.Add(custom)
        ' Sets a custom Description on the open assembly before check-in, so check-in runs on a
        ' modified model.
        env.Inventor.SetProperties2(env.Asm, props)
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("checkin")))
        Dim d = InventorEnv.Details(env.Asm)
        Assert.Equal("False", d.getItemByName2("IsLocked"))
        ' InventorEnv's own check-in made version 1, so the job's check-in must yield "2".
        Assert.Equal("2", d.getItemByName2("mlLatestVersion"))
        Dim rows = InventorEnv.Bom(env.Asm)
        ' asm.iam uses p1.ipt twice, and Bom keys rows by ModelFullName, so both uses meet in one
        ' row with ItemQuantity "2".
        Assert.Equal("2", rows(env.P1).getItemByName2("ItemQuantity"))
        Assert.Equal("Part", rows(env.P1).getItemByName2("Component Type"))
        Assert.Equal("SheetMetal", rows(env.P2).getItemByName2("Component Type"))
    End Sub

    <Fact>
    Public Sub Checkin_keeps_the_count_of_a_part_used_three_times()
        Dim env As New InventorEnv()
        env.Run("checkout")
        ' The session is closed while the file gets a third reference to p1.ipt, then reopened so
        ' the open assembly includes it.
        env.Inventor.Quit()
        File.AppendAllLines(env.Asm, {"Reference: p1.ipt"})
        env.Inventor.Open(env.Asm, Nothing)
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("checkin")))
        ' Single also proves the three uses arrive as one structure row, whose Quantity must be
        ' "3".
        Dim p1 = InventorEnv.VaultModule("getStructures", env.Asm).Children(1).Children.Cast(Of IXPlmDocument)().Single(Function(d) d.ParameterList.FieldCollection.getItemByName2("ModelFullName") = env.P1)
        Assert.Equal("3", p1.ParameterList.FieldCollection.getItemByName2("Quantity"))
    End Sub

    <Fact>
    Public Sub UndoCheckout_unlocks_and_restores_the_local_copy()
        Dim env As New InventorEnv()
        ' Snapshot of the checked-in content; after undoCheckout the scratch line must be gone and
        ' the text identical.
        Dim original As String = File.ReadAllText(env.Asm)
        env.Run("checkout")
        File.AppendAllLines(env.Asm, {"Property: Scratch=1"})
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("undoCheckout")))
        Assert.Equal("False", InventorEnv.Details(env.Asm).getItemByName2("IsLocked"))
        Assert.Equal(original, File.ReadAllText(env.Asm))
    End Sub

    <Fact>
    Public Sub ShowProperties_updates_and_saves_a_drawing_checked_out_by_me()
        Dim env As New InventorEnv()
        ' Opening the drawing makes it active, and the vault check-out is done by the same user
        ' the job runs as.
        env.Inventor.Open(env.Idw, Nothing)
        InventorEnv.Vault("checkoutFiles", "checkoutFile", env.Idw)
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("showProperties")))
        ' The expected line carries the Description of the assembly shown in the drawing's view,
        ' prefixed with View and the assembly's file name.
        Assert.Contains("Property: View.asm.iam.Description=Gear box", File.ReadAllLines(env.Idw))
    End Sub

    <Fact>
    Public Sub GetVersion_fetches_the_version_chosen_in_the_history()
        Dim env As New InventorEnv()
        SecondVersionLocalFirst(env.Asm)
        ' Precondition check: without it, a passing result could come from a local copy that was
        ' never behind.
        Assert.Equal("1", InventorEnv.Details(env.Asm).getItemByName2("mlLocalVersion"))
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("getVersion")))
        Assert.Equal("2", InventorEnv.Details(env.Asm).getItemByName2("mlLocalVersion"))
        Assert.Contains("Property: Revision note=second", File.ReadAllLines(env.Asm))
    End Sub

    <Fact>
    Public Sub GetLatestVersion_fetches_an_outdated_local_copy()
        Dim env As New InventorEnv()
        SecondVersionLocalFirst(env.Asm)
        ' Unlike getVersion, no version is chosen; the job must find on its own that local 1 is
        ' older than latest 2.
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("getLatestVersion")))
        Assert.Equal("2", InventorEnv.Details(env.Asm).getItemByName2("mlLocalVersion"))
        Assert.Contains("Property: Revision note=second", File.ReadAllLines(env.Asm))
    End Sub

    <Fact>
    Public Sub GetLatestVersion_passes_over_a_selected_model_not_yet_in_the_vault()
        Dim env As New InventorEnv()
        SecondVersionLocalFirst(env.P1)
        ' p3.ipt and asm2.iam are written but never added to the vault, while p1.ipt already has a
        ' newer version there.
        Dim p3 As String = Path.Combine(env.Dir, "p3.ipt"), asm2 As String = Path.Combine(env.Dir, "asm2.iam")
        File.WriteAllLines(p3, {"Type: Part"})
        File.WriteAllLines(asm2, {"Type: Assembly", "Reference: p3.ipt", "Reference: p1.ipt"})
        env.Inventor.Open(asm2, Nothing)
        ' The browser-pane event gives the engine the TreeListView context, which it needs before
        ' a selection in that view counts.
        env.Run("InventorEvent_BrowserPane_OnActivate", InventorEnv.AddinContext("TreeListView"))
        ' The returned 2 is the number of selected entries, one per name passed.
        Assert.Equal(2, Addin(env).SelectInTreeListView("p3.ipt", "p1.ipt"))
        ' The unknown p3.ipt must not raise an error or stop the job from updating p1.ipt to
        ' version 2.
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("getLatestVersion")))
        Assert.Equal("2", InventorEnv.Details(env.P1).getItemByName2("mlLocalVersion"))
    End Sub

    <Fact>
    Public Sub ChangeStates_moves_the_assembly_to_the_next_state()
        Dim env As New InventorEnv()
        Dim before As String = InventorEnv.Details(env.Asm).getItemByName2("CurrentState")
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("changeStates")))
        Dim after As String = InventorEnv.Details(env.Asm).getItemByName2("CurrentState")
        ' Both states are checked after the job runs, so a failing before-value still shows the
        ' after-value in the same run.
        Assert.Equal("Work in Progress", before)
        Assert.Equal("Pending Approval", after)
    End Sub

    <Fact>
    Public Sub UpdateCADBOM_sends_the_BOM_of_the_assembly()
        Dim env As New InventorEnv()
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("updateCADBOM")))
        Dim rows = InventorEnv.Bom(env.Asm)
        ' Bom drops the assembly's own row and rows without a name, and merges the two p1 uses,
        ' leaving p1 and p2 as 2 rows.
        Assert.Equal(2, rows.Count)
        Assert.Equal("2", rows(env.P1).getItemByName2("ItemQuantity"))
        Assert.Equal("P-1", rows(env.P1).getItemByName2("Part Number"))
    End Sub

    <Fact>
    Public Sub UpdateCADBOM_takes_the_position_section_for_an_adaptive_part_without_its_own()
        Dim env As New InventorEnv()
        Dim a3 As String = Path.Combine(env.Dir, "a3.ipt")
        ' a3.ipt is a VirtualComponent with its own part number, and it is added to the assembly
        ' only after check-out so the file can be changed.
        File.WriteAllLines(a3, {"Type: VirtualComponent", "Property: Part Number=A-3"})
        env.Run("checkout")
        env.Inventor.Quit()
        File.AppendAllLines(env.Asm, {"Reference: a3.ipt"})
        env.Inventor.Open(env.Asm, Nothing)
        ' The copy loses the VirtualComponent position transaction, so updateCADBOM has to take
        ' another position section and still write the type and part number of a3.
        Dim out = RunWithTransactions(env, Sub(c) Transaction(c, "updateCADBOMPosition_VirtualComponent").Remove(), "updateCADBOM")
        Assert.Equal("", InventorEnv.ErrorOf(out))
        Dim rows = InventorEnv.Bom(env.Asm)
        Assert.Equal("VirtualComponent", rows(a3).getItemByName2("Component Type"))
        Assert.Equal("A-3", rows(a3).getItemByName2("Part Number"))
    End Sub

    <Fact>
    Public Sub OpenFile_opens_the_selected_part()
        Dim env As New InventorEnv()
        ' A selection, not the active document, decides what openFile opens; afterwards the
        ' selected part must be the active document.
        env.Inventor.Select(env.P1)
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("openFile")))
        Assert.Equal(env.P1, env.Inventor.GetFullName(env.Inventor.GetActiveDocument()))
    End Sub

    <Fact>
    Public Sub OpenPdmpToolForSearching_asks_the_vault_for_its_search_tool()
        Dim env As New InventorEnv()
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("openPdmpToolForSearching")))
        ' VaultName is set even though the test never ran connect.
        Assert.Equal("PDMPVault", InventorEnv.GetGlobal("VaultName"))
    End Sub

    <Fact>
    Public Sub OpenPDMPVault_shows_the_file_in_explorer()
        Dim env As New InventorEnv()
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
        ' Puts the test's output folder first on PATH and names a log file in EXPLORER_LOG before
        ' the job starts, so the process it launches sees both.
        Environment.SetEnvironmentVariable("PATH", bin & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Dim log As String = Path.Combine(env.Dir, "explorer.log")
        Environment.SetEnvironmentVariable("EXPLORER_LOG", log)
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("openPDMPVault")))
        ' The launched process writes the log on its own time; polling 200 times at 100 ms waits
        ' about 20 seconds before reading it.
        For i As Integer = 1 To 200
            If File.Exists(log) Then Exit For
            Thread.Sleep(100)
        Next
        Assert.Contains("with asm.iam selected", File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub RefreshWorkspaceBrowser_fills_the_tree_list_view()
        Dim env As New InventorEnv()
        ' Sets the context global directly instead of going through the browser-pane event used in
        ' the getLatestVersion test.
        InventorEnv.SetGlobal("AddinContext", InventorEnv.AddinContext("TreeListView"))
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("refreshWorkspaceBrowser")))
        Dim tree As IXPlmDocument = Addin(env).GetDataTreeListView(Nothing)
        Dim root As IXPlmDocument = tree.Children(1)
        Assert.Equal(env.Asm, root.ParameterList.FieldCollection.getItemByName2("ModelFullName"))
        ' Three children, one per reference in asm.iam: p1.ipt twice and p2.ipt once.
        Assert.Equal(3, root.Children.Count)
        ' The expected status text is read through GetMessage, so the test follows the configured
        ' message instead of fixed wording.
        Assert.Equal(SolmeTro.XPlmConfiguration.GetMessage("PDMP0099"), XPlmInventorConnector.CInventorClass.StatusBarText)
    End Sub

    Private Shared Function PropertyGridInput() As CParameterList
        ' The EdgeBar name "Vault" is the same key the tests later pass to GetDataPropertyGrid to
        ' read the grid back.
        Dim p As CParameterList = InventorEnv.AddinContext("PropertyGrid", "Vault")
        Dim grid As IStructure = New CStructure
        grid.Name = "PropertyGrid"
        ' The fields start empty; the engine fills only the names listed here.
        grid.FieldCollection.AddField("CurrentState", "")
        grid.FieldCollection.AddField("mlLatestVersion", "")
        grid.FieldCollection.AddField("ModelFullName", "")
        p.StructureCollection.Add(grid)
        Return p
    End Function

    <Fact>
    Public Sub UpdatePropertiesCurrent_shows_the_vault_data_of_the_active_model()
        Dim env As New InventorEnv()
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("updatePropertiesCurrent", PropertyGridInput())))
        Dim grid = Addin(env).GetDataPropertyGrid("Vault").ParameterList.getStructure("PropertyGrid").FieldCollection
        Assert.Equal(env.Asm, grid.getItemByName2("ModelFullName"))
        Assert.Equal("Work in Progress", grid.getItemByName2("CurrentState"))
        ' "1" because InventorEnv checked the files in once.
        Assert.Equal("1", grid.getItemByName2("mlLatestVersion"))
    End Sub

    <Fact>
    Public Sub UpdatePropertiesSelected_shows_the_vault_data_of_the_selected_model()
        Dim env As New InventorEnv()
        ' With p2.ipt selected, updatePropertiesSelected must show it rather than the active
        ' assembly.
        env.Inventor.Select(env.P2)
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("updatePropertiesSelected", PropertyGridInput())))
        Dim grid = Addin(env).GetDataPropertyGrid("Vault").ParameterList.getStructure("PropertyGrid").FieldCollection
        Assert.Equal(env.P2, grid.getItemByName2("ModelFullName"))
    End Sub

    <Fact>
    Public Sub GetGenericPlmInterface_returns_the_users_interface()
        Dim env As New InventorEnv()
        Dim out = env.Run("GetGenericPlmInterface")
        Assert.Equal("", InventorEnv.ErrorOf(out))
        ' getItemByName returns the field object itself, so NotNull proves the interface field
        ' exists even if its value is not a string.
        Assert.NotNull(out.FieldCollection.getItemByName("GENERIC_PLM_INTERFACE"))
        Assert.NotEqual("", out.FieldCollection.getItemByName2("User"))
    End Sub

    Private Shared Function ConvertInput(format As String, ParamArray files() As String) As CParameterList
        Dim p As CParameterList = New CParameterList
        ' TargetFormat applies to every row of the EdmCmdDataCollection table, one row per file.
        p.FieldCollection.AddField("TargetFormat", format)
        Dim t As ITable = New CTable
        t.Name = "EdmCmdDataCollection"
        For Each f As String In files
            Dim row As IFieldCollection = New CFieldCollection
            row.AddField("ModelFullName", f)
            t.FieldCollectionTable.Add(row)
        Next
        p.TableCollection.Add(t)
        Return p
    End Function

    <Fact>
    Public Sub Convert_writes_PDF_and_STEP_files()
        Dim env As New InventorEnv()
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("convert", ConvertInput("PDF", env.Idw))))
        ' One call converts two files, the part and the assembly.
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("convert", ConvertInput("STEP", env.P1, env.Asm))))
        ' Output names are the full input name plus the format's extension, and the first line
        ' names the format.
        Dim pdf As String() = File.ReadAllLines(env.Idw & ".pdf")
        Assert.Equal("Format: PDF", pdf(0))
        Assert.Contains("Property: Sheet2=Parts", pdf)
        Assert.Equal("Format: STEP", File.ReadAllLines(env.P1 & ".step")(0))
        Assert.True(File.Exists(env.Asm & ".step"))
        ' After converting, the session must be left with no active document.
        Assert.Null(env.Inventor.GetActiveDocument())
    End Sub

    <Fact>
    Public Sub Convert_names_a_single_sheet_PDF_by_its_format()
        Dim env As New InventorEnv()
        Dim out = RunWithTransactions(env, Sub(c)
                                               ' The copy turns on the PDF type switch and empties
                                               ' the FileExtension of the PDF export, yet the file
                                               ' still ends in .pdf and holds only Sheet1.
                                               Transaction(c, "INVENTOR_getPDFType").Descendants("Field").Single().Value = "True"
                                               Transaction(c, "INVENTOR_ViewableExportParameter_PDF").Descendants("Field").Single(Function(f) CStr(f.Attribute("Name")) = "FileExtension").Value = ""
                                           End Sub, "convert", ConvertInput("PDF", env.Idw))
        Assert.Equal("", InventorEnv.ErrorOf(out))
        Dim pdf As String() = File.ReadAllLines(env.Idw & ".pdf")
        Assert.Equal("Format: PDF", pdf(0))
        Assert.Contains("Property: Sheet1=Assembly", pdf)
        Assert.DoesNotContain("Property: Sheet2=Parts", pdf)
    End Sub

    <Fact>
    Public Sub ExProcToInProc_runs_the_method_in_the_addin()
        Dim env As New InventorEnv()
        Dim p As CParameterList = New CParameterList
        ' MethodName names the job to run in the add-in; its output must match a direct
        ' GetGenericPlmInterface call.
        p.FieldCollection.AddField("MethodName", "GetGenericPlmInterface")
        Dim out = env.Run("exProcToInProc", p)
        Assert.Equal("", InventorEnv.ErrorOf(out))
        Assert.NotNull(out.FieldCollection.getItemByName("GENERIC_PLM_INTERFACE"))
    End Sub

    <Fact>
    Public Sub RefGetAll_returns_the_reference_tree()
        Dim env As New InventorEnv()
        Dim out = env.Run2("RefGetAll", env.Asm)
        Assert.Equal("", InventorEnv.ErrorOf(out.ParameterList))
        ' Children(1) is the first child, so the collections here start at 1.
        Dim root As IXPlmDocument = out.Children(1)
        Assert.Equal(env.Asm, root.ParameterList.FieldCollection.getItemByName2("ModelFullName"))
        Assert.Equal("true", root.ParameterList.FieldCollection.getItemByName2("ModelDoCaching"))
        Assert.Equal(2, root.Children.Count)
        Assert.Equal("1", root.Children(1).ParameterList.FieldCollection.getItemByName2("ModelQuantity"))
        ' The part's root entry reports ModelDoCaching "false", against "true" for the assembly.
        Assert.Equal("false", env.Run2("RefGetAll", env.P1).Children(1).ParameterList.FieldCollection.getItemByName2("ModelDoCaching"))
    End Sub

    <Fact>
    Public Sub GetRefConfigInfo_leaves_the_output_alone()
        Dim env As New InventorEnv()
        Dim out = env.Run2("GetRefConfigInfo", env.Asm)
        Assert.Equal("", InventorEnv.ErrorOf(out.ParameterList))
        ' Run2 creates the output without a Children collection, so Nothing shows the job added
        ' none.
        Assert.Null(out.Children)
    End Sub

    <Fact>
    Public Sub GetConfigurations_and_GetActiveConfiguration_return_the_model()
        Dim env As New InventorEnv()
        For Each method As String In {"GetConfigurations", "GetActiveConfiguration"}
            Dim out = env.Run2(method, env.P1)
            Assert.Equal("", InventorEnv.ErrorOf(out.ParameterList))
            Assert.Equal(env.P1, out.Children(1).ParameterList.FieldCollection.getItemByName2("ModelFullName"))
            ' For p1.ipt both methods return the part itself as the only configuration, with
            ' ModelType "2".
            Assert.Equal("2", out.Children(1).ParameterList.FieldCollection.getItemByName2("ModelType"))
        Next
    End Sub

    <Fact>
    Public Sub AttribGet_returns_the_mapped_file_properties()
        Dim env As New InventorEnv()
        Dim out = env.Run2("AttribGet", env.P1)
        Assert.Equal("", InventorEnv.ErrorOf(out.ParameterList))
        Dim custom = out.Children(1).ParameterList.getStructure("Custom").FieldCollection
        Assert.Equal("Shaft", custom.getItemByName2("Description"))
        Assert.Equal("P-1", custom.getItemByName2("Part Number"))
        Assert.Equal("Steel", custom.getItemByName2("Material"))
    End Sub

    <Fact>
    Public Sub AttribSet_writes_the_mapped_vault_variables_into_the_file()
        Dim env As New InventorEnv()
        ' Checked out through the vault first, since AttribSet writes into the file.
        InventorEnv.Vault("checkoutFiles", "checkoutFile", env.P1)
        Dim pIn As CXPlmDocument = New CXPlmDocument
        ' Each "@" structure pairs a vault variable with a value; the assertions show Number
        ' landing in Part Number and Description in Description.
        For Each kv In {({"Number", "P-1b"}), ({"Description", "Long shaft"})}
            Dim s As IStructure = New CStructure
            s.Name = "@"
            s.FieldCollection.AddField("mbsAttribName", kv(0))
            s.FieldCollection.AddField("moValue", kv(1))
            pIn.ParameterList.StructureCollection.Add(s)
        Next
        Dim out = env.Run2("AttribSet", env.P1, pIn)
        Assert.Equal("", InventorEnv.ErrorOf(out.ParameterList))
        Dim lines = File.ReadAllLines(env.P1)
        Assert.Contains("Property: Part Number=P-1b", lines)
        Assert.Contains("Property: Description=Long shaft", lines)
    End Sub

    <Fact>
    Public Sub RefSetPath_points_an_assembly_outside_the_vault_at_the_new_file()
        Dim env As New InventorEnv()
        ' The assembly and its old p2.ipt sit in a work folder outside the vault, with references
        ' by bare file name.
        Dim work As String = Path.Combine(InventorEnv.Root, "work" & Guid.NewGuid().ToString("N").Substring(0, 6))
        Directory.CreateDirectory(work)
        Dim asm As String = Path.Combine(work, "asm.iam"), oldP2 As String = Path.Combine(work, "p2.ipt")
        File.WriteAllLines(asm, {"Type: Assembly", "Reference: p1.ipt", "Reference: p2.ipt"})
        File.WriteAllLines(oldP2, {"Type: Part"})
        Dim pIn As CXPlmDocument = New CXPlmDocument
        pIn.Children = New CXPlmDocumentCollection
        Dim child As IXPlmDocument = New CXPlmDocument
        ' mpbRefId names the reference by its old full path and mbsPath gives the new one.
        child.ParameterList.FieldCollection.AddField("mpbRefId", oldP2)
        child.ParameterList.FieldCollection.AddField("mbsPath", env.P2)
        pIn.Children.Add(child)
        Dim out = env.Run2("RefSetPath", asm, pIn)
        Assert.Equal("", InventorEnv.ErrorOf(out.ParameterList))
        Assert.Contains("Reference: " & env.P2, File.ReadAllLines(asm))
        ' The assembly must now reference the vault's p2.ipt by full path, and the old p2.ipt file
        ' must be gone.
        Assert.False(File.Exists(oldP2))
    End Sub

    <Fact>
    Public Sub Start_with_INVENTOR_STANDIN_MODELS_checks_out_the_first_model()
        Dim env As New InventorEnv()
        ' Lists the assembly and p1.ipt, separated by the platform's path separator; NewStart
        ' builds the session and engine in a fresh domain after this is set.
        Environment.SetEnvironmentVariable("INVENTOR_STANDIN_MODELS", env.Asm & Path.PathSeparator & env.P1)
        Try
            Assert.Equal("", NewStart.Run("checkout"))
        Finally
            ' Cleared in Finally so later tests in the same process never see the list.
            Environment.SetEnvironmentVariable("INVENTOR_STANDIN_MODELS", Nothing)
        End Try
        Assert.Equal("True", InventorEnv.Details(env.Asm).getItemByName2("IsLocked"))
        ' Only the first model listed is locked by checkout.
        Assert.Equal("False", InventorEnv.Details(env.P1).getItemByName2("IsLocked"))
    End Sub
End Class
