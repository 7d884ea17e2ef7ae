Imports System.IO
Imports System.Windows.Forms
Imports CalroTec
Imports XPlmNXConnector
Imports Xunit

''' <summary>One test per job of 012, each through CScriptEngine as the framework calls it.</summary>
Public Class PelneTorTests

    ''' <summary>
    ''' The engine reports success through an empty ErrorMessage field in its output list, and every
    ''' test below uses this check to decide whether a call passed.
    ''' </summary>
    Private Shared Sub AssertOk(output As IParameterList)
        Assert.Equal("", Field(output, "ErrorMessage"))
    End Sub

    <Fact>
    Public Sub ConnectAndDisconnect()
        ' Init has to run before the engine is created, because the engine depends on the
        ' environment variables and xml configuration that Init sets up.
        Init()
        Dim pIn As CParameterList = New CParameterList, pOut As CParameterList = New CParameterList
        ' The engine is created here by its ProgId and called late-bound with RunMacro on plain
        ' parameter lists. The later Run calls go through RunMacro2 with documents, so this test
        ' uses both ways of calling the engine.
        Dim engine As Object = SolmeTro.ComRegistry.CreateObject("PelneTor.CScriptEngine")
        ' Nothing checks the result of this first disconnect, so it runs whether or not a
        ' connection is already open.
        engine.RunMacro("disconnect", pIn, pOut)
        engine.RunMacro("connect", pIn, pOut)
        ' pOut was passed to both calls, and its ErrorMessage is checked only after connect.
        AssertOk(pOut)
        AssertOk(Run("disconnect"))
        AssertOk(Run("connect"))
    End Sub

    <Fact>
    Public Sub CheckinSavesTheAssemblyIntoTheVault()
        ' The assembly and its two parts are written into a new folder inside the vault and opened
        ' as the work part, but none of them is in the vault yet.
        Dim asm As String = NewAssembly("checkin")
        AssertOk(Run("checkin"))
        ' Vault sends getFileDetails for this one file and returns the parameter list of the
        ' request's first child.
        Dim details As IParameterList = Vault("getFileDetails", asm)
        Assert.Equal("False", Field(details, "IsLocked"))
        ' A single checkin gives version 1, and IsLocked being False shows that the checkin left
        ' the file unlocked.
        Assert.Equal("1", Field(details, "CurrentVersion"))
        ' the components were new local files: the save added them to the vault
        For Each part In {"part1.prt", "part2.prt"}
            ' The parts lie in the same folder as the assembly, so their vault paths are built
            ' from its directory.
            Assert.True(InVault(Path.Combine(Path.GetDirectoryName(asm), part)))
        Next
        Assert.Equal(asm, Session.WorkPart)
    End Sub

    <Fact>
    Public Sub CheckinOfAnAssemblyOutsideTheVaultSavesItIntoTheVault()
        ' With outsideVault set to True, the files go under RootDir\local, which is not below
        ' VaultDir.
        Dim asm As String = NewAssembly("outside", True)
        AssertOk(Run("checkin"))
        ' the folder chosen for the files is the vault's root (browseFolder without a folder)
        Dim vaultAsm As String = Path.Combine(VaultDir, "asm.prt")
        ' The assembly is expected at the vault root under its own file name, asm.prt.
        Assert.Equal("False", Field(Vault("getFileDetails", vaultAsm), "IsLocked"))
        Assert.True(InVault(Path.Combine(VaultDir, "part1.prt")))
        ' The assembly was written with "Reference: part1.prt", so this line shows the checkin
        ' rewrote the reference to the part's full path in the vault.
        Assert.Contains("Reference: " & Path.Combine(VaultDir, "part1.prt"), File.ReadAllText(vaultAsm))
    End Sub

    Private Shared Function InVault(file As String) As Boolean
        ' A file counts as being in the vault only when getFileDetails returns ResultID "0".
        Return Field(Vault("getFileDetails", file), "ResultID") = "0"
    End Function

    Private Shared Function CheckedInAssembly(caseName As String) As String
        ' Tests that need a file at version 1, unlocked in the vault, start from this setup.
        Dim asm As String = NewAssembly(caseName)
        AssertOk(Run("checkin"))
        Return asm
    End Function

    <Fact>
    Public Sub CheckoutLocksAndReopens()
        Dim asm As String = CheckedInAssembly("checkout")
        AssertOk(Run("checkout"))
        Assert.Equal("True", Field(Vault("getFileDetails", asm), "IsLocked"))
        ' IsLoaded is asked through a new CNXConnector, so the check reads the session rather than
        ' anything the engine holds.
        Assert.True(New CNXConnector().IsLoaded(asm))
    End Sub

    <Fact>
    Public Sub UndoCheckoutUnlocksAndReopensWithEraseAll()
        Dim asm As String = CheckedInAssembly("undo")
        AssertOk(Run("checkout"))
        AssertOk(Run("undoCheckout"))
        Assert.Equal("False", Field(Vault("getFileDetails", asm), "IsLocked"))
        Assert.True(New CNXConnector().IsLoaded(asm))
        Assert.Equal(asm, Session.DisplayPart)
    End Sub

    <Fact>
    Public Sub ChangeStateMovesToTheNextState()
        Dim asm As String = CheckedInAssembly("state")
        Dim before As String = Field(Vault("getFileDetails", asm), "CurrentState")
        AssertOk(Run("changeState"))
        Dim after As String = Field(Vault("getFileDetails", asm), "CurrentState")
        ' The test only checks that the state changed, not which state the file moved to.
        Assert.NotEqual(before, after)
    End Sub

    <Fact>
    Public Sub ChangeStateOfACheckedOutPartChangesNothing()
        Dim asm As String = CheckedInAssembly("stateLocked")
        AssertOk(Run("checkout"))
        Dim before As String = Field(Vault("getFileDetails", asm), "CurrentState")
        ' The job still returns no error for a file that is checked out; only the state must stay
        ' the same.
        AssertOk(Run("changeState"))
        Assert.Equal(before, Field(Vault("getFileDetails", asm), "CurrentState"))
    End Sub

    <Fact>
    Public Sub GetVersionGetsTheChosenVersion()
        Dim asm As String = CheckedInAssembly("version")
        AssertOk(Run("getVersion"))
        Dim details As IParameterList = Vault("getFileDetails", asm)
        ' mlLatestVersion and GetLocalVersionNo are compared exactly as the vault names them.
        Assert.Equal(Field(details, "mlLatestVersion"), Field(details, "GetLocalVersionNo"))
        Assert.True(New CNXConnector().IsLoaded(asm))
    End Sub

    <Fact>
    Public Sub GetLatestVersionGetsTheLatest()
        Dim asm As String = CheckedInAssembly("latest")
        AssertOk(Run("getLatestVersion"))
        Dim details As IParameterList = Vault("getFileDetails", asm)
        ' After a single checkin only version 1 exists, so the latest local version must be 1.
        Assert.Equal("1", Field(details, "GetLocalVersionNo"))
        Assert.True(New CNXConnector().IsLoaded(asm))
    End Sub

    <Fact>
    Public Sub ShowFileCard()
        CheckedInAssembly("card")
        ' Only an error-free return is checked here; the contents of the card are not examined.
        AssertOk(Run("showProperties"))
    End Sub

    <Fact>
    Public Sub ShowFileCardOfAPartNotInTheVault()
        NewAssembly("cardUnknown")
        ' The path is the part1.prt that NewAssembly wrote for this case, which was never checked
        ' in. Making it the work part means the card is shown for a file the vault does not know.
        Call New CNXConnector().SetWorkPart(Path.Combine(VaultDir, "cardUnknown", "part1.prt"), True)
        AssertOk(Run("showProperties"))
    End Sub

    <Fact>
    Public Sub ShowFilePropertiesOfTheStructure()
        CheckedInAssembly("properties")
        AssertOk(Run("showFileProperties"))
    End Sub

    <Fact>
    Public Sub OpenFileChosenInTheVault()
        Dim asm As String = CheckedInAssembly("open")
        ' Resetting the session means the file chosen next cannot already be loaded from the
        ' checkin.
        Session.Reset()
        Dim output As IParameterList = Run("openFile")
        AssertOk(output)
        Dim chosen As String = Field(output, "ModelFullName")
        ' Only the folder is compared, because the test does not fix which file of the case is
        ' chosen.
        Assert.Equal(Path.GetDirectoryName(asm), Path.GetDirectoryName(chosen))
        Assert.True(New CNXConnector().IsLoaded(chosen))
        Assert.Equal(chosen, Session.DisplayPart)
    End Sub

    <Fact>
    Public Sub OpenTheSearchTool()
        Init()
        ' Init points SEARCH_LOG at RootDir\search.log. Deleting the file first means any log
        ' found afterwards was written by this run.
        Dim log As String = Environment.GetEnvironmentVariable("SEARCH_LOG")
        If File.Exists(log) Then File.Delete(log)
        AssertOk(Run("openPdmpToolForSearching"))
        ' The tool writes its log some time after the call returns, so the test polls up to 100
        ' times at 100 ms, about 10 s. If the log never appears, ReadAllText throws.
        For i As Integer = 1 To 100
            If File.Exists(log) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' PDMPVault is the vault folder that VaultDir points to.
        Assert.Contains("search tool: vault PDMPVault", File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub OpenTheVaultFolderWithTheSelectedPart()
        Dim asm As String = NewAssembly("explorer")
        Dim part1 As String = Path.Combine(Path.GetDirectoryName(asm), "part1.prt")
        ' part1 is added to the session's selection, so openPDMPVault has a selected part to show
        ' in the folder.
        Session.Selection.Add(part1)
        Dim log As String = Environment.GetEnvironmentVariable("EXPLORER_LOG")
        If File.Exists(log) Then File.Delete(log)
        AssertOk(Run("openPDMPVault"))
        For i As Integer = 1 To 100
            If File.Exists(log) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Contains("with part1.prt selected", File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub EventWithAutomate1RunsItsMethod()
        Dim asm As String = NewAssembly("eventSave")
        Dim part1 As String = Path.Combine(Path.GetDirectoryName(asm), "part1.prt")
        ' NewAssembly never adds files to the vault, so part1 must be missing before the event.
        Assert.False(InVault(part1))
        ' Run turns its name and value pairs into fields, so the event name arrives as the
        ' EventName field.
        AssertOk(Run("handleEvent", "EventName", "NXEvent_SaveNotify"))
        Assert.True(InVault(part1))
    End Sub

    <Fact>
    Public Sub EventWithAutomate0SkipsItsMethod()
        Dim asm As String = CheckedInAssembly("eventOpen")
        AssertOk(Run("handleEvent", "EventName", "NXEvent_OpenNotify"))
        ' The file stays unlocked after the open event, which shows the handler did not check it
        ' out.
        Assert.Equal("False", Field(Vault("getFileDetails", asm), "IsLocked"))
    End Sub

    <Fact>
    Public Sub EventWithoutEntryFails()
        Init()
        ' An event name that has no entry must produce a non-empty ErrorMessage.
        Assert.NotEqual("", Field(Run("handleEvent", "EventName", "NXEvent_NoSuchEvent"), "ErrorMessage"))
    End Sub

    <Fact>
    Public Sub UserExitReturnsItsResult()
        NewAssembly("userExit")
        Dim output As IParameterList = Run("handleUserExit", "UserExitName", "On_DefineModelTypeOfDocument")
        AssertOk(output)
        ' The exit's result is read from the TYPE field of the RETURN structure in the output.
        Assert.Equal("S", output.getFieldFromStructureCollection("TYPE", "RETURN").StringValue)
        Assert.NotEqual("", Field(Run("handleUserExit", "UserExitName", "On_NoSuchExit"), "ErrorMessage"))
    End Sub

    Private Shared Function InfoText(form As Form) As String
        ' Find searches all child controls, and Single throws unless exactly one txtInfo exists.
        Return form.Controls.Find("txtInfo", True).Single().Text
    End Function

    ''' <summary>Inside the host's message loop the text views show as plain windows (outside one they are modal: not run here).</summary>
    <Fact>
    Public Sub DebugFunctionShowsTheRootParameterList()
        Dim asm As String = NewAssembly("debug")
        ' An exception thrown on the UI thread would not reach the test runner, so it is stored
        ' here and thrown again after Join.
        Dim failure As Exception = Nothing
        Dim ui As New Threading.Thread(
            Sub()
                ' A 1 ms timer fires only once Application.Run has started the message loop, so
                ' the macro runs inside that loop.
                Dim timer As New Timer With {.Interval = 1}
                AddHandler timer.Tick,
                    Sub()
                        ' The timer is stopped first so that Tick does not fire again while the
                        ' assertions are running.
                        timer.Stop()
                        Try
                            AssertOk(Run("handleDebugFunction", "DebugFunctionName", "Debug_RootParameterListToXmlString"))
                            ' Exactly one frmDebug may be open; Single fails on zero or on
                            ' several.
                            Dim form As frmDebug = Application.OpenForms.OfType(Of frmDebug)().Single()
                            Assert.False(form.Modal)
                            Assert.Contains("<ParameterList>", InfoText(form))
                            Assert.Contains(asm, InfoText(form))
                            ' InfoText reads the same form instance as before, so the second macro
                            ' must change the text of that window.
                            AssertOk(Run("RootParameterListToString"))
                            Assert.DoesNotContain("<ParameterList>", InfoText(form))
                        Catch ex As Exception
                            failure = ex
                        End Try
                        ' ExitThread ends Application.Run, which lets Join return.
                        Application.ExitThread()
                    End Sub
                timer.Start()
                Application.Run()
            End Sub)
        ' Forms need a single-threaded apartment, so the thread is set to STA before it starts.
        ui.SetApartmentState(Threading.ApartmentState.STA)
        ui.Start()
        ui.Join()
        If failure IsNot Nothing Then Throw failure
    End Sub

    ''' <summary>The structure view fills its tree from the document tree and shows a node's list as text or XML (not shown: ShowDialogEx is modal).</summary>
    <Fact>
    Public Sub StructureDebugViewShowsTheTree()
        Dim asm As String = NewAssembly("structure")
        Dim flat As CXPlmDocumentCollection = Nothing
        ' External references are included so that part2's link to part1 appears in the tree.
        Dim options As New CNXTraverseOptions With {.ExternalReferences = True}
        Dim root As CXPlmDocument = New CNXConnector().TraverseModel(asm, options, flat)
        Using form As New frmStructureDebug
            Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            ' The private method is called through reflection with Nothing as its second argument,
            ' because the form's public way to show itself is modal.
            GetType(frmStructureDebug).GetMethod("_AddStructureElements", flags).Invoke(form, New Object() {root, Nothing})
            Dim tree As TreeView = form.Controls.Find("tvStructure", True).OfType(Of TreeView)().Single()
            Assert.Equal(asm, tree.Nodes(0).Text)
            ' The assembly references part1 and then part2, so Nodes(1) is part2.
            Assert.Equal(2, tree.Nodes(0).Nodes.Count)
            ' part2's WAVE link to part1, added by 014
            Assert.Equal(Path.Combine(Path.GetDirectoryName(asm), "part1.prt"), tree.Nodes(0).Nodes(1).Nodes(0).Text)
            ' ShowAsXML has to be set before the click, because the handler renders the node's
            ' list as it is clicked.
            form.ShowAsXML = True
            Dim click = GetType(frmStructureDebug).GetMethod("tvStructure_NodeMouseClick", flags)
            ' A left click on the root node is simulated by calling the handler directly with one
            ' click at position 0,0.
            click.Invoke(form, New Object() {tree, New TreeNodeMouseClickEventArgs(tree.Nodes(0), MouseButtons.Left, 1, 0, 0)})
            Dim text As RichTextBox = form.Controls.Find("rtbInfos", True).OfType(Of RichTextBox)().Single()
            Assert.StartsWith("<ParameterList>", text.Text)
        End Using
    End Sub
End Class
