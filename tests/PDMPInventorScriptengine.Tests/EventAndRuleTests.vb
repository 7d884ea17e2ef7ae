Imports System.IO
Imports System.Xml.Linq
Imports CalroTec
Imports Xunit

''' <summary>The host's events (through RunMacro as the add-in calls it) and the rules the jobs rest on.</summary>
<Collection("inventor")>
Public Class EventAndRuleTests

    ''' <summary>
    ''' The event input is EventTimingEnum as a number, plus the document in ModelDoc; the tests
    ''' pass 4097 or 4098 as the timing.
    ''' </summary>
    Private Shared Function EventInput(timing As Integer, doc As Object) As CParameterList
        Dim p As CParameterList = New CParameterList
        p.FieldCollection.AddField("EventTimingEnum", timing)
        p.FieldCollection.AddField("ModelDoc", doc)
        Return p
    End Function

    <Fact>
    Public Sub Inventor_Start_and_Inventor_Exit_set_up_and_release_the_application()
        Dim env As New InventorEnv()
        ' Exiting first means the start is seen to set "app" from nothing.
        env.Run("Inventor_Exit")
        Assert.Null(InventorEnv.GetGlobal("app"))
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("Inventor_Start")))
        Assert.NotNull(InventorEnv.GetGlobal("app"))
        Assert.NotNull(InventorEnv.GetGlobal("pdmpConnector"))
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("Inventor_Exit")))
        Assert.Null(InventorEnv.GetGlobal("app"))
        ' After exit there is no active document left in the host.
        Assert.Null(env.Inventor.GetActiveDocument())
    End Sub

    <Fact>
    Public Sub StartNotify_runs_the_automated_methods_of_its_Methods_table()
        Dim env As New InventorEnv()
        ' Disconnecting and exiting first means only StartNotify's automated methods can have set
        ' "app" and VaultFullPath.
        env.Run("disconnect")
        env.Run("Inventor_Exit")
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("InventorEvent_StartNotify")))
        ' Inventor_Start and connect ran: a new document's save dialog starts in the vault
        Assert.NotNull(InventorEnv.GetGlobal("app"))
        Assert.Equal(InventorEnv.VaultDir, InventorEnv.GetGlobal("VaultFullPath"))
    End Sub

    <Fact>
    Public Sub ExitNotify_disconnects_and_releases()
        Dim env As New InventorEnv()
        env.Run("connect")
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("InventorEvent_ExitNotify")))
        ' Disconnecting leaves VaultName empty, and the release leaves "app" empty too.
        Assert.Equal("", InventorEnv.GetGlobal("VaultName"))
        Assert.Null(InventorEnv.GetGlobal("app"))
    End Sub

    <Fact>
    Public Sub DocumentChange_leaves_a_file_checked_out_by_me_and_other_timings_alone()
        Dim env As New InventorEnv()
        ' After checkout the assembly is locked by this user. Events at either timing then return
        ' no RETURN_VALUE and leave the lock in place.
        env.Run("checkout")
        Dim out = env.Run("InventorEvent_DocumentChange", EventInput(4097, env.Inventor.GetActiveDocument()))
        Assert.Equal("", InventorEnv.ErrorOf(out))
        Assert.Null(out.FieldCollection.getItemByName("RETURN_VALUE"))
        Assert.Equal("True", InventorEnv.Details(env.Asm).getItemByName2("IsLocked"))
        out = env.Run("InventorEvent_DocumentChange", EventInput(4098, env.Inventor.GetActiveDocument()))
        Assert.Equal("", InventorEnv.ErrorOf(out))
        Assert.Null(out.FieldCollection.getItemByName("RETURN_VALUE"))
    End Sub

    <Fact>
    Public Sub DocumentChange_asks_no_more_once_declined_for_all()
        Dim env As New InventorEnv()
        ' With CheckoutAgain False the event asks nothing and checks nothing out, so the assembly
        ' stays unlocked.
        InventorEnv.SetGlobal("CheckoutAgain", False)
        Dim out = env.Run("InventorEvent_DocumentChange", EventInput(4097, env.Inventor.GetActiveDocument()))
        Assert.Equal("", InventorEnv.ErrorOf(out))
        Assert.Null(out.FieldCollection.getItemByName("RETURN_VALUE"))
        Assert.Equal("False", InventorEnv.Details(env.Asm).getItemByName2("IsLocked"))
    End Sub

    <Fact>
    Public Sub NewDocument_saves_only_the_active_new_document()
        Dim env As New InventorEnv()
        ' a document that is not the active one is left alone
        Dim other = env.Inventor.Open(env.P1, Nothing)
        ' Opening the assembly after p1 makes it the active document, so the event for p1 concerns
        ' a document that is not active.
        env.Inventor.Open(env.Asm, Nothing)
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("InventorEvent_NewDocument", EventInput(4098, other))))
        ' a DWG drawing is not saved as a new vault document
        Dim dwg As String = Path.Combine(env.Dir, "sheet.dwg")
        File.WriteAllLines(dwg, {"Type: Drawing"})
        Dim active = env.Inventor.Open(dwg, Nothing)
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("InventorEvent_NewDocument", EventInput(4098, active))))
        Assert.Equal({"Type: Drawing"}, File.ReadAllLines(dwg))
        ' The DWG's text is unchanged and it has no vault FileID, read as either "" or "0".
        Assert.Contains(InventorEnv.Details(dwg).getItemByName2("FileID"), {"", "0"})
    End Sub

    <Fact>
    Public Sub BrowserPane_OnActivate_keeps_the_context_and_fills_the_tree()
        Dim env As New InventorEnv()
        Dim ctx As CParameterList = InventorEnv.AddinContext("TreeListView")
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("InventorEvent_BrowserPane_OnActivate", ctx)))
        ' The engine keeps the very object passed in, not a copy of its fields.
        Assert.Same(ctx, InventorEnv.GetGlobal("AddinContext"))
        Dim addin = CType(env.Inventor.GetAddInObject("XPlmInventorAddin.CXPlmAddin.1"), XPlmInventorAddin.CXPlmAddin)
        ' The first row of the add-in's tree is the active assembly.
        Assert.Equal(env.Asm, addin.GetDataTreeListView(Nothing).Children(1).ParameterList.FieldCollection.getItemByName2("ModelFullName"))
        ' a command then works on what the user selected in the tree
        Assert.Equal(1, addin.SelectInTreeListView("p2.ipt"))
        env.Run("checkout")
        Assert.Equal("True", InventorEnv.Details(env.P2).getItemByName2("IsLocked"))
        Assert.Equal("False", InventorEnv.Details(env.Asm).getItemByName2("IsLocked"))
    End Sub

    <Fact>
    Public Sub Checked_out_by_me_or_by_another_user()
        Dim env As New InventorEnv()
        env.Run("connect")
        InventorEnv.Vault("checkoutFiles", "checkoutFile", env.P1, env.P2)
        Dim state As String = Path.Combine(InventorEnv.VaultDir, ".pdmp", "vault.xml")
        Dim id As String = InventorEnv.Details(env.P2).getItemByName2("FileID")
        Dim x As XDocument = XDocument.Load(state)
        ' The vault's state file is edited so that p2's lock, found by its FileID in the ID
        ' attribute, names another user.
        x.Root.Elements("File").First(Function(f) CStr(f.Attribute("ID")) = id).SetAttributeValue("LockUser", "someone.else")
        x.Save(state)
        ' Each tuple gives a file and the expected "by me" flag. isCheckedOut is true for both
        ' parts, false for the assembly, and writes the flag back into args(1).
        For Each c In {(env.P1, True), (env.P2, False), (env.Asm, False)}
            Dim doc As IXPlmDocument = New CXPlmDocument
            doc.ParameterList.FieldCollection.AddField("ModelFullName", c.Item1)
            Dim args() As Object = {doc, False}
            Dim locked As Boolean = CBool(InventorEnv.CallModule("MUtilities", "isCheckedOut", args))
            Assert.Equal(c.Item1 <> env.Asm, locked)
            Assert.Equal(c.Item2, CBool(args(1)))
        Next
        ' check-in sends only what I hold (both selected in the workspace browser)
        env.Run("InventorEvent_BrowserPane_OnActivate", InventorEnv.AddinContext("TreeListView"))
        Dim addin = CType(env.Inventor.GetAddInObject("XPlmInventorAddin.CXPlmAddin"), XPlmInventorAddin.CXPlmAddin)
        Assert.Equal(2, addin.SelectInTreeListView("p1.ipt", "p2.ipt"))
        ' Both parts are selected, but check-in sends only p1, so p2 stays locked under the other
        ' user.
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("checkin")))
        Assert.Equal("False", InventorEnv.Details(env.P1).getItemByName2("IsLocked"))
        Assert.Equal("True", InventorEnv.Details(env.P2).getItemByName2("IsLocked"))
    End Sub

    <Fact>
    Public Sub GetLatestVersion_fetches_nothing_when_the_local_copy_is_the_latest()
        Dim env As New InventorEnv()
        ' An unchanged write time after the job shows that no file was fetched.
        Dim before As DateTime = File.GetLastWriteTimeUtc(env.Asm)
        Assert.Equal("", InventorEnv.ErrorOf(env.Run("getLatestVersion")))
        Assert.Equal("1", InventorEnv.Details(env.Asm).getItemByName2("mlLocalVersion"))
        Assert.Equal(before, File.GetLastWriteTimeUtc(env.Asm))
    End Sub

    <Fact>
    Public Sub A_vault_view_matches_only_whole_folder_names()
        Dim env As New InventorEnv()
        env.Run("connect")
        Assert.True(CBool(InventorEnv.CallModule("MUtilities", "isDocumentInVault2", env.P1)))
        ' "PDMPVault2" begins with the vault's folder name but is a different folder, so it must
        ' not count as inside the vault.
        Assert.False(CBool(InventorEnv.CallModule("MUtilities", "isDocumentInVault2", Path.Combine(InventorEnv.Root, "PDMPVault2", "p1.ipt"))))
    End Sub

    <Fact>
    Public Sub Server_services_skip_models_in_ignored_folders()
        Dim env As New InventorEnv()
        Dim old As String = Path.Combine(env.Dir, "OldVersions", "asm.iam")
        Directory.CreateDirectory(Path.GetDirectoryName(old))
        ' The copy lies under an OldVersions folder. RefGetAll on it returns no children and no
        ' error, while the original assembly returns one child.
        File.Copy(env.Asm, old)
        Dim out = env.Run2("RefGetAll", old)
        Assert.Equal("", InventorEnv.ErrorOf(out.ParameterList))
        Assert.Null(out.Children)
        Assert.Equal(1, env.Run2("RefGetAll", env.Asm).Children.Count)
    End Sub

    <Fact>
    Public Sub A_server_service_reports_its_error_and_puts_the_error_mode_back()
        Dim env As New InventorEnv()
        ' The error mode is set to 0 first, so the value read afterwards shows the service put it
        ' back.
        InventorEnv.SetGlobal("errorHandlerType", 0L)
        Dim pIn As CXPlmDocument = New CXPlmDocument
        Dim s As IStructure = New CStructure
        s.Name = "@"
        s.FieldCollection.AddField("mbsAttribName", "Description")
        s.FieldCollection.AddField("moValue", "x")
        pIn.ParameterList.StructureCollection.Add(s)
        ' p1.ipt is not checked out, so its local copy is read-only
        Dim out = env.Run2("AttribSet", env.P1, pIn)
        Assert.Contains("read-only", InventorEnv.ErrorOf(out.ParameterList))
        Assert.Equal(0L, InventorEnv.GetGlobal("errorHandlerType"))
        ' The error mode is left at 1 for the tests that follow in the shared collection.
        InventorEnv.SetGlobal("errorHandlerType", 1L)
    End Sub

    <Fact>
    Public Sub Convert_refuses_other_formats_and_exProcToInProc_other_hosts()
        Dim env As New InventorEnv()
        Dim p As CParameterList = New CParameterList
        p.FieldCollection.AddField("TargetFormat", "IGES")
        Dim t As ITable = New CTable
        t.Name = "EdmCmdDataCollection"
        Dim row As IFieldCollection = New CFieldCollection
        row.AddField("ModelFullName", env.P1)
        t.FieldCollectionTable.Add(row)
        p.TableCollection.Add(t)
        ' A single-row EdmCmdDataCollection table with an IGES target gets the configured PDMP0064
        ' message. The same parameters, plus MethodName, then go to exProcToInProc.
        Assert.Equal(SolmeTro.XPlmConfiguration.GetMessage("PDMP0064"), InventorEnv.ErrorOf(env.Run("convert", p)))
        ' with the vault's table, exProcToInProc runs only inside the vault's hosts
        p.FieldCollection.AddField("MethodName", "GetGenericPlmInterface")
        Assert.Contains("is not expected", InventorEnv.ErrorOf(env.Run("exProcToInProc", p)))
    End Sub
End Class
