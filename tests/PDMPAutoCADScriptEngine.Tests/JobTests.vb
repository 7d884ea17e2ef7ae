Imports CalroTec
Imports Xunit
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>One test per job, through RunMacro of the engine, on drawings in the vault folder open in the AutoCAD stand-in.</summary>
Public Class JobTests

    ''' <summary>
    ''' Connect fills VaultFullPath in the engine's MGlobal module with the PDMPVault folder under
    ''' VaultRoot, and disconnect through RunMacro2 empties it. Both starts therefore act on the
    ''' same shared module state.
    ''' </summary>
    <Fact> Public Sub ConnectsAndDisconnects()
        Open(Drawing(NewFolder("connect"), "connect.dwg"))
        Run("connect")
        Assert.Equal(IO.Path.Combine(VaultRoot, "PDMPVault"), EngineModule("MGlobal", "VaultFullPath"))
        Run2("disconnect")
        Assert.Equal("", EngineModule("MGlobal", "VaultFullPath"))
    End Sub

    <Fact> Public Sub ChecksOutTheActiveDrawing()
        Dim file As String = Drawing(NewFolder("checkout"), "checkout.dwg")
        Open(file)
        ' The job works on the drawing that Open made active; Details then reads the lock from the
        ' vault connector.
        Run("checkout")
        Assert.Equal("True", Details(file).getItemByName2("IsLocked"))
    End Sub

    <Fact> Public Sub ChecksInTheActiveDrawingWithItsVaultProperties()
        Dim file As String = Drawing(NewFolder("checkin"), "checkin.dwg")
        ' Drawing has already added and checked in version 1, so this checkout lets the job's
        ' check-in make version 2.
        Vault("checkoutFiles", file)
        Open(file)
        Run("checkin")
        Dim d As IFieldCollection = Details(file)
        Assert.Equal("False", d.getItemByName2("IsLocked"))
        Assert.Equal("2", d.getItemByName2("mlLatestVersion"))
        ' The check-in writes the vault's FileID into the drawing's custom properties.
        Assert.Equal(d.getItemByName2("FileID"), CustomProperty(file, "FileID"))
        ' Attributes lists tag=value in insert order, so the last entry is FORMAT, e.g.
        ' "FORMAT=A3"; splitting it on "=" leaves its value.
        Assert.Equal("A3", Attributes(file, "A3").Split(";"c).Last().Split("="c)(1))
    End Sub

    <Fact> Public Sub UndoesTheCheckOut()
        Dim file As String = Drawing(NewFolder("undo"), "undo.dwg")
        Vault("checkoutFiles", file)
        Open(file)
        Run("undoCheckout")
        Assert.Equal("False", Details(file).getItemByName2("IsLocked"))
        ' Undoing the checkout makes no new version, so the latest version stays at 1.
        Assert.Equal("1", Details(file).getItemByName2("mlLatestVersion"))
    End Sub

    ''' <summary>A drawing with two versions whose local copy is version 1.</summary>
    Private Function TwoVersionsLocalFirst(dir As String, name As String) As String
        ' Version 1 is checked in with Project P1, then checked out again.
        Dim file As String = Drawing(dir, name)
        Vault("checkoutFiles", file)
        ' With checkedIn False, Drawing only rewrites the local file with Project P2; the
        ' checkinFiles that follows makes it version 2.
        Drawing(dir, name, False, "P2")
        Vault("checkinFiles", file)
        Dim v As IFieldCollection = New CFieldCollectionClass
        v.AddField("Version", "1")
        ' The head field Version=1 makes getVersions bring the local copy back to version 1.
        Vault("getVersions", v, file)
        ' This guard makes sure the local copy really is version 1 before any job runs.
        Assert.Equal("P1", CustomProperty(file, "Project"))
        Return file
    End Function

    <Fact> Public Sub GetsTheVersionChosenInTheHistory()
        Dim file As String = TwoVersionsLocalFirst(NewFolder("version"), "version.dwg")
        Open(file)
        ' With no input, getVersion here fetches version 2, so the local file reads P2 and
        ' mlLocalVersion reads 2.
        Run("getVersion")
        Assert.Equal("P2", CustomProperty(file, "Project"))
        Assert.Equal("2", Details(file).getItemByName2("mlLocalVersion"))
    End Sub

    <Fact> Public Sub GetsTheVersionTheUserPicksInTheHistory()
        Dim file As String = Drawing(NewFolder("pick"), "pick.dwg")
        Vault("checkoutFiles", file)
        Drawing(IO.Path.GetDirectoryName(file), "pick.dwg", False, "P2")
        Vault("checkinFiles", file)
        Open(file)
        ' The variable picks version 1 in the history. It is cleared in Finally so no later
        ' getVersion sees it.
        Environment.SetEnvironmentVariable("PDMP_HISTORY_VERSION", "1")
        Try
            Run("getVersion")
        Finally
            Environment.SetEnvironmentVariable("PDMP_HISTORY_VERSION", Nothing)
        End Try
        Assert.Equal("P1", CustomProperty(file, "Project"))
        Assert.Equal("1", Details(file).getItemByName2("mlLocalVersion"))
    End Sub

    <Fact> Public Sub GetsTheLatestVersion()
        Dim file As String = TwoVersionsLocalFirst(NewFolder("latest"), "latest.dwg")
        Open(file)
        Run("getLatestVersion")
        Assert.Equal("P2", CustomProperty(file, "Project"))
        Assert.Equal("2", Details(file).getItemByName2("mlLocalVersion"))
    End Sub

    <Fact> Public Sub ChangesTheState()
        Dim file As String = Drawing(NewFolder("state"), "state.dwg")
        Open(file)
        Run("changeState")
        ' The state change moves the drawing from its starting state to "Pending Approval" in the
        ' vault.
        Assert.Equal("Pending Approval", Details(file).getItemByName2("CurrentState"))
    End Sub

    <Fact> Public Sub ShowsTheFileDataCardAndWritesItsValuesBack()
        Dim file As String = Drawing(NewFolder("card"), "card.dwg")
        Vault("checkoutFiles", file)
        Open(file)
        Run("showProperties")
        ' The card's values are written back into the drawing file as custom properties, here the
        ' vault state.
        Assert.Equal("Work in Progress", CustomProperty(file, "CurrentState"))
    End Sub

    <Fact> Public Sub UpdatesTheTitleBlocksWithTheTransactionOfTheirBlockName()
        Dim file As String = Drawing(NewFolder("titleblock"), "titleblock.dwg")
        Vault("checkoutFiles", file)
        Open(file)
        Run("updateTitleBlock")
        ' A3 has its own transaction UpdateTitleBlock_A3 (with FORMAT), TB_FRAME the generic one (without).
        Assert.Equal("Name=titleblock.dwg;CurrentRevision=;CurrentState=Work in Progress;FORMAT=A3", Attributes(file, "A3"))
        ' TB_FRAME goes through the generic transaction, which leaves FORMAT as the "-" that
        ' Drawing inserted.
        Assert.Equal("Name=titleblock.dwg;CurrentRevision=;CurrentState=Work in Progress;FORMAT=-", Attributes(file, "TB_FRAME"))
    End Sub

    <Fact> Public Sub WritesNoTitleBlockIntoADrawingCheckedOutByAnother()
        Dim file As String = Drawing(NewFolder("titleblockOther"), "titleblockOther.dwg")
        ' The vault's lock names another user, so every attribute must keep the "-" that Drawing
        ' wrote.
        CheckOutByAnother(file)
        Open(file)
        Run("updateTitleBlock")
        Assert.Equal("Name=-;CurrentRevision=-;CurrentState=-;FORMAT=-", Attributes(file, "A3"))
    End Sub

    <Fact> Public Sub UpdatesThePropertiesOfTheActiveDrawing()
        Dim file As String = Drawing(NewFolder("properties"), "properties.dwg")
        Vault("checkoutFiles", file)
        Open(file)
        Run("updateProperties")
        ' The user's drawing is still open and active.
        Assert.Equal(file, AcApp.DocumentManager.MdiActiveDocument?.Name)
        ' The vault's FileID and state are added to the file's custom properties, while its own
        ' Project value of P1 is kept.
        Assert.Equal(Details(file).getItemByName2("FileID"), CustomProperty(file, "FileID"))
        Assert.Equal("Work in Progress", CustomProperty(file, "CurrentState"))
        Assert.Equal("P1", CustomProperty(file, "Project"))
    End Sub

    <Fact> Public Sub LeavesADrawingOutsideTheVaultAlone()
        Dim dir As String = IO.Path.Combine(VaultRoot, "notInVault")
        IO.Directory.CreateDirectory(dir)
        NewFolder("outside")
        Dim file As String = Drawing(dir, "outside.dwg", False)
        Open(file)
        Run("checkout")
        Run("checkin")
        ' A FileID read as the number 0 shows that neither job made a vault entry for the drawing.
        Assert.Equal(0, CInt(Val(Details(file).getItemByName2("FileID"))))
        Assert.Equal("False", Details(file).getItemByName2("IsLocked"))
    End Sub

    <Fact> Public Sub OpensTheSearchTool()
        Dim log As String = IO.Path.Combine(NewFolder("search"), "search.log")
        ' The search tool's run shows up only as the log file named in SEARCH_LOG.
        Environment.SetEnvironmentVariable("SEARCH_LOG", log)
        Open(Drawing(IO.Path.GetDirectoryName(log), "search.dwg"))
        Run("openPdmpToolForSearching")
        ' The test polls for up to 200 × 100 ms = 20 seconds, so the log can appear after the job
        ' has returned.
        For i As Integer = 1 To 200
            If IO.File.Exists(log) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Contains("search tool: vault PDMPVault", IO.File.ReadAllText(log))
    End Sub

    ''' <summary>The document-created event reaches saveNewAutoCADDocument (its Methods row); without a ModelDoc it ends before its save dialog.</summary>
    <Fact> Public Sub RunsTheSaveNewDrawingMethodOnTheDocumentCreatedEvent()
        NewFolder("created")
        ' Run's own assertion is the check here: the event must end without an ErrorMessage even
        ' with no ModelDoc.
        Run("handleEvent", EventInput("AutoCADEvent_DocumentCreatedNotify", Nothing))
    End Sub

    ''' <summary>The start event connects, so a new drawing's save dialog starts in the vault.</summary>
    <Fact> Public Sub ConnectsOnTheStartEvent()
        NewFolder("start")
        ' Disconnecting first means that only the start event can have filled VaultFullPath
        ' afterwards.
        Run("disconnect")
        Run("handleEvent", EventInput("AutoCADEvent_StartNotify", Nothing))
        Assert.Equal(IO.Path.Combine(VaultRoot, "PDMPVault"), EngineModule("MGlobal", "VaultFullPath"))
    End Sub

    <Fact> Public Sub DisconnectsOnTheExitEvent()
        Open(Drawing(NewFolder("exit"), "exit.dwg"))
        Run("connect")
        ' Connect filled VaultFullPath above, and the exit event must empty it again.
        Run("handleEvent", EventInput("AutoCADEvent_ExitNotify", Nothing))
        Assert.Equal("", EngineModule("MGlobal", "VaultFullPath"))
    End Sub

    ''' <summary>
    ''' The AutoCAD stand-in runs as the core console on the configured script, which loads 005's add-in and calls the
    ''' method through its command FenraTraReciever; the console's engine logs the call into its own root's log. AutoCAD runs in
    ''' another folder: the shipped relative console and add-in paths are found in the install folder.
    ''' </summary>
    <Fact> Public Sub RunsAMethodInTheAutoCADCoreConsole()
        NewFolder("console")
        ' A separate configuration root with its own xml folder, handed to the console child
        ' process.
        Dim root As String = IO.Path.Combine(VaultRoot, "consoleRoot")
        IO.Directory.CreateDirectory(IO.Path.Combine(root, "xml"))
        Dim consoleProps As String = IO.Path.Combine(SolmeTro.XPlmConfiguration.XmlDir, "Properties.Tests.CoreConsole.xml")
        ' The script path goes into this process's configuration folder and, through the copy loop
        ' below, into the console root's xml folder too.
        Props("AutoCADPDMPCoreConsoleScriptPath", IO.Path.Combine(root, "PDMPAutoCADCoreConsole.scr")).Save(consoleProps)
        For Each f As String In IO.Directory.GetFiles(SolmeTro.XPlmConfiguration.XmlDir)
            IO.File.Copy(f, IO.Path.Combine(root, "xml", IO.Path.GetFileName(f)), True)
        Next
        Dim log As String = IO.Path.Combine(root, "console.log")
        ' Logging for the console's engine is turned on only in the console root, so the call is
        ' seen in console.log.
        Props("EnablePDMPLogging", "True", "PDMPLogLevel", "10", "PDMPLogFile", log).Save(IO.Path.Combine(root, "xml", "Properties.zz.Console.xml"))
        Dim u As SolmeTro.CXPlmUtilities = New SolmeTro.CXPlmUtilities
        ' The configuration is read again so this process sees the core-console script path before
        ' the job runs.
        u.ReadXmlConfigurationFiles()
        Dim cwd As String = Environment.CurrentDirectory
        Try
            ' The console (a child process) takes its configuration from this root.
            Environment.SetEnvironmentVariable("FenraTraRootDir", root)
            Environment.CurrentDirectory = root
            Run("invokeAutoCADCoreConsole", Input("MethodName", "disconnect"))
        Finally
            ' The Finally block restores the directory and variable, deletes the extra properties
            ' file and reads the configuration again, so later tests run without the console
            ' settings.
            Environment.CurrentDirectory = cwd
            Environment.SetEnvironmentVariable("FenraTraRootDir", Nothing)
            IO.File.Delete(consoleProps)
            u.ReadXmlConfigurationFiles()
        End Try
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' The test polls every 500 ms for up to 60 seconds until the console's log shows the call.
        Do Until (IO.File.Exists(log) AndAlso IO.File.ReadAllText(log).Contains("methodName = disconnect")) OrElse sw.Elapsed.TotalSeconds > 60
            Threading.Thread.Sleep(500)
        Loop
        ' A missing log is turned into "", so the test fails on the assertion rather than on
        ' reading the file.
        Assert.Contains("methodName = disconnect", If(IO.File.Exists(log), IO.File.ReadAllText(log), ""))
    End Sub

    Private Shared Function Props(ParamArray nv As String()) As XElement
        ' Strings are taken as name/value pairs. Integer division drops a trailing odd name, e.g.
        ' five strings give two properties.
        Return <Properties><%= Enumerable.Range(0, nv.Length \ 2).Select(Function(i) <Property Name=<%= nv(2 * i) %>><%= nv(2 * i + 1) %></Property>) %></Properties>
    End Function
End Class
