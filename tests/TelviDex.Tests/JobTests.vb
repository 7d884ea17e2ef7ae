Imports CalroTec
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>One test per job of 016_TelviDex, each through RunMacro on its own vault folder.</summary>
Public Class JobTests
    Private Shared Function F(dir As String, name As String) As String
        ' F only joins a folder and a file name, which keeps the many paths below short.
        Return IO.Path.Combine(dir, name)
    End Function

    <Fact> Public Sub ConnectAndDisconnect()
        ' NewFolder quits the session and creates a checked-in model folder under PDMPVault.
        NewFolder("connect")
        Ok(Run("connect", Input()))
        Ok(Run("disconnect", Input()))
        Ok(Run("connect", Input()))
    End Sub

    <Fact> Public Sub OpenPDMPVaultAndDrawing()
        Dim dir As String = NewFolder("openVault")
        ' ModelSelItemDispatch carries the object that Sel gets back from Open2, not a path.
        Ok(Run("openPDMPVault", Input("OptionRecursive", "0", "ModelSelItemDispatch", Sel(F(dir, "asm.pkg")))))
        ' Open3 loads the drawing, so openPDMPVaultDrawing has an active drawing to work on.
        Sd.Open3(F(dir, "asm.mi"))
        Ok(Run("openPDMPVaultDrawing", Input()))
    End Sub

    <Fact> Public Sub OpenPDMPVaultReportsAModelOutsideTheVault()
        NewFolder("openVaultOutside")
        ' This folder lies directly under VaultRoot rather than inside a vault folder such as
        ' PDMPVault.
        Dim dir As String = IO.Path.Combine(VaultRoot, "outside")
        IO.Directory.CreateDirectory(dir)
        IO.File.WriteAllText(F(dir, "part.pkg"), "Type: Part" & vbLf)
        ' Nothing is opened for a model that lies in no vault directory, and the call says so.
        Assert.NotEqual("", Run("openPDMPVault", Input("OptionRecursive", "0", "ModelSelItemDispatch", Sel(F(dir, "part.pkg")))).FieldCollection.getItemByName2("ErrorMessage"))
    End Sub

    <Fact> Public Sub OpenPdmpToolForSearchingFallsBackToTheVaultsSearchTool()
        NewFolder("search")
        ' Without a running search window and without PDMPPathToSearchTool the vault's showSearchTool is sent.
        Ok(Run("openPdmpToolForSearching", Input()))
    End Sub

    <Fact> Public Sub CheckoutLocksTheModelAndUpdatesItsProperties()
        Dim dir As String = NewFolder("checkout")
        Dim asm As Object = Sel(F(dir, "asm.pkg"))
        Ok(Run("checkout", Input("ModelSelItemDispatch", asm)))
        Assert.Equal("True", Details(F(dir, "asm.pkg")).getItemByName2("IsLocked"))
        ' The model's LockedByUser must equal the vault's value, which shows the properties were
        ' written back after the checkout.
        Assert.Equal(Details(F(dir, "asm.pkg")).getItemByName2("LockedByUser"), Props(asm).getItemByName2("LockedByUser"))
    End Sub

    <Fact> Public Sub CheckoutDrawingLocksTheDrawing()
        Dim dir As String = NewFolder("checkoutDrawing")
        Dim asm As Object = Sel(F(dir, "asm.pkg"))
        Sd.Open3(F(dir, "asm.mi"))
        ' For the drawing jobs, Owner carries the model object that the drawing belongs to.
        Ok(Run("checkoutDrawing", Input("Owner", asm)))
        Assert.Equal("True", Details(F(dir, "asm.mi")).getItemByName2("IsLocked"))
        ' A reserved drawing is refused.
        Assert.NotEqual("", Run("checkoutDrawing", Input("Owner", asm)).FieldCollection.getItemByName2("ErrorMessage"))
    End Sub

    <Fact> Public Sub CheckinAddsANewModelToTheVault()
        ' Because checkedIn is False, none of the three files is in the vault before the job runs.
        Dim dir As String = NewFolder("checkin", checkedIn:=False)
        Dim asm As Object = Sel(F(dir, "asm.pkg"))
        Ok(Run("checkin", Input("ModelSelItemDispatch", asm)))
        Dim d As IFieldCollection = Details(F(dir, "asm.pkg"))
        Assert.Equal("1", d.getItemByName2("LatestVersion"))
        Assert.Equal("False", d.getItemByName2("IsLocked"))
        ' plate.pkg is referenced by the assembly, and its FileID shows that the checkin added it
        ' too.
        Assert.NotEqual("", Details(F(dir, "plate.pkg")).getItemByName2("FileID"))
    End Sub

    <Fact> Public Sub CheckinDrawingChecksInTheChangedDrawing()
        Dim dir As String = NewFolder("checkinDrawing")
        ' The drawing is checked out through the vault directly, so checkinDrawing has a lock to
        ' release.
        Vault("checkoutFiles", F(dir, "asm.mi"))
        Dim asm As Object = Sel(F(dir, "asm.pkg"))
        Sd.Open3(F(dir, "asm.mi"))
        Dim block As IFieldCollection = New CFieldCollectionClass
        block.AddField("Title", "Plate assembly")
        ' Setting a title block field changes the drawing, so there is something to check in.
        Sd.SetSDProperties("asm.mi", Nothing, block, True)
        Ok(Run("checkinDrawing", Input("Owner", asm)))
        Dim d As IFieldCollection = Details(F(dir, "asm.mi"))
        ' NewFolder's checkin made version 1, so this checkin must make version 2.
        Assert.Equal("2", d.getItemByName2("LatestVersion"))
        Assert.Equal("False", d.getItemByName2("IsLocked"))
        Assert.Contains("Property: Title=Plate assembly", IO.File.ReadAllText(F(dir, "asm.mi")))
    End Sub

    <Fact> Public Sub CheckinDrawingRefusesADrawingCheckedOutInAnotherVaultFolderOfALongerName()
        ' PDMPVault2 begins with the name of the vault the engine connects to, PDMPVault.
        Dim dir As String = NewFolder("siblingVault", vaultName:="PDMPVault2")
        Vault("checkoutFiles", F(dir, "asm.mi"))
        Dim asm As Object = Sel(F(dir, "asm.pkg"))
        Sd.Open3(F(dir, "asm.mi"))
        ' The lock is held in the other vault folder, so the drawing is not reserved in this session.
        Assert.Contains("not checked out from the active vault", Run("checkinDrawing", Input("Owner", asm)).FieldCollection.getItemByName2("ErrorMessage"))
        ' The refused drawing stays locked in the other vault folder.
        Assert.Equal("True", Details(F(dir, "asm.mi")).getItemByName2("IsLocked"))
    End Sub

    <Fact> Public Sub UndoCheckoutUnlocksAndReloadsTheModel()
        Dim dir As String = NewFolder("undoCheckout")
        ' The model is checked out through the vault, so undoCheckout has a lock to release.
        Vault("checkoutFiles", F(dir, "asm.pkg"))
        Dim asm As Object = Sel(F(dir, "asm.pkg"))
        Ok(Run("undoCheckout", Input("ModelSelItemDispatch", asm)))
        Assert.Equal("False", Details(F(dir, "asm.pkg")).getItemByName2("IsLocked"))
        ' The reloaded model stands at the old place under its own file names.
        Assert.Equal({"asm.pkg", "plate.pkg"}, Sd.GetAllChildrenName("/asm").Cast(Of IField)().Select(Function(x) x.StringValue).ToArray())
    End Sub

    <Fact> Public Sub UndoCheckoutDrawingUnlocksTheDrawing()
        Dim dir As String = NewFolder("undoCheckoutDrawing")
        Vault("checkoutFiles", F(dir, "asm.mi"))
        Dim asm As Object = Sel(F(dir, "asm.pkg"))
        Sd.Open3(F(dir, "asm.mi"))
        Ok(Run("undoCheckoutDrawing", Input("Owner", asm)))
        Assert.Equal("False", Details(F(dir, "asm.mi")).getItemByName2("IsLocked"))
        ' After the undo, the drawing must be active in the session again.
        Assert.True(Sd.IsAnnotationActive())
    End Sub

    <Fact> Public Sub UpdatePropertiesWritesVaultValuesIntoTheModel()
        Dim dir As String = NewFolder("updateProperties")
        Dim asm As Object = Sel(F(dir, "asm.pkg"))
        Ok(Run("updateProperties", Input("ModelSelItemDispatch", asm)))
        ' "Work in Progress" is the state of a file freshly checked in by NewFolder; changeState
        ' later moves it to "Pending Approval".
        Assert.Equal("Work in Progress", Props(asm).getItemByName2("CurrentState"))
    End Sub

    <Fact> Public Sub UpdateTitleBlockWritesVaultValuesIntoTheDrawing()
        Dim dir As String = NewFolder("updateTitleBlock")
        Sd.Open3(F(dir, "asm.mi"))
        Ok(Run("updateTitleBlock", Input()))
        ' A single checkin gives LocalVersion 1 in the drawing's properties.
        Assert.Equal("1", Props(Nothing).getItemByName2("LocalVersion"))
        ' This job is only checked for an error-free return.
        Ok(Run("InitializeTitleblockTextReferenceTypes", Input()))
    End Sub

    <Fact> Public Sub ShowDataCardAndShowDataCardDrawing()
        Dim dir As String = NewFolder("showDataCard")
        Dim asm As Object = Sel(F(dir, "asm.pkg"))
        Ok(Run("showDataCard", Input("ModelSelItemDispatch", asm)))
        Assert.Equal("Work in Progress", Props(asm).getItemByName2("CurrentState"))
        Sd.Open3(F(dir, "asm.mi"))
        Ok(Run("showDataCardDrawing", Input()))
        Assert.Equal("Work in Progress", Props(Nothing).getItemByName2("CurrentState"))
    End Sub

    <Fact> Public Sub ReplaceByVersionAndLatestVersionReloadAModifiedModel()
        Dim dir As String = NewFolder("replaceByVersion")
        ' Both jobs run in turn on the same folder, and Sel reopens the assembly each round.
        For Each job As String In {"replaceByVersion", "replaceByLatestVersion"}
            Dim asm As Object = Sel(F(dir, "asm.pkg"))
            ' Marking the model modified first means a reload shows up as ModelModified "0".
            Sd.setModified("/asm")
            Ok(Run(job, Input("ModelSelItemDispatch", asm, "OptionRecursive", "1")))
            Assert.Equal("0", Props("/asm").getItemByName2("ModelModified"))
        Next
    End Sub

    <Fact> Public Sub ReplaceDrawingByVersionAndLatestVersionReloadAModifiedDrawing()
        Dim dir As String = NewFolder("replaceDrawing")
        For Each job As String In {"replaceDrawingByVersion", "replaceDrawingByLatestVersion"}
            Dim asm As Object = Sel(F(dir, "asm.pkg"))
            Sd.Open3(F(dir, "asm.mi"))
            ' Renaming the drawing through a command leaves it modified, so the reload can be
            ' seen.
            Sd.SendCommand("(AM_DRAWING_RENAME :new_name ""asm"")")
            Ok(Run(job, Input("Owner", asm)))
            Assert.Equal("0", Props(Nothing).getItemByName2("ModelModified"))
        Next
    End Sub

    <Fact> Public Sub ChangeStateMovesTheModelToTheNextState()
        Dim dir As String = NewFolder("changeState")
        Dim asm As Object = Sel(F(dir, "asm.pkg"))
        Ok(Run("changeState", Input("ModelSelItemDispatch", asm)))
        ' The vault and the model's properties must both report the new state.
        Assert.Equal("Pending Approval", Details(F(dir, "asm.pkg")).getItemByName2("CurrentState"))
        Assert.Equal("Pending Approval", Props(asm).getItemByName2("CurrentState"))
    End Sub

    <Fact> Public Sub ExProcToInProcLoadsEachFileThroughTheModellersCallback()
        Dim dir As String = NewFolder("exProcToInProc")
        Dim pInput As IParameterList = Input("Vault", "PDMPVault", "MethodName", "loadFromPDMP")
        ' The files to load come in the table EdmCmdDataCollection, one ModelFullName per row.
        pInput.TableCollection.Add(Table("EdmCmdDataCollection", F(dir, "asm.pkg")))
        Ok(Run("exProcToInProc", pInput))
        ' The plate component appearing under the assembly shows that the referenced part was
        ' loaded too.
        Assert.Equal("plate.pkg", Sd.GetName2("/asm/plate", Nothing, False))
    End Sub

    <Fact> Public Sub LoadFromPDMPLoadsADrawingAndItsModels()
        Dim dir As String = NewFolder("loadFromPDMP")
        Ok(Run("loadFromPDMP", Input("ModelFullName", F(dir, "asm.mi"))))
        ' A3 is the frame that NewFolder wrote into asm.mi, so the drawing itself was loaded.
        Assert.Equal("A3", Sd.GetCurrFrameName())
        ' The drawing references asm.pkg, which is loaded along with it and marked with its vault
        ' path.
        Assert.Equal(F(dir, "asm.pkg"), Sd.GetAttribute("/asm", "XPLM", ":MODELFULLNAME"))
        ' A file that does not exist is refused.
        Assert.NotEqual("", Run("loadFromPDMP", Input("ModelFullName", F(dir, "none.pkg"))).FieldCollection.getItemByName2("ErrorMessage"))
    End Sub

    <Fact> Public Sub EditFromPDMPLoadsAndChecksOut()
        Dim dir As String = NewFolder("editFromPDMP")
        Ok(Run("editFromPDMP", Input("ModelFullName", F(dir, "asm.pkg"))))
        Assert.Equal("True", Details(F(dir, "asm.pkg")).getItemByName2("IsLocked"))
        Assert.Equal(F(dir, "asm.pkg"), Sd.GetAttribute("/asm", "XPLM", ":MODELFULLNAME"))
    End Sub

    <Fact> Public Sub ConvertExportsEachFileThroughConvertDoer()
        Dim dir As String = NewFolder("convert")
        Dim pInput As IParameterList = Input("TargetFormat", "STEP")
        pInput.TableCollection.Add(Table("EdmCmdDataCollection", F(dir, "asm.pkg")))
        Ok(Run("convert", pInput))
        ' The exported file is written beside the model as asm.stp.
        Assert.Contains("Format: STEP", IO.File.ReadAllText(F(dir, "asm.stp")))
        ' A drawing cannot become STEP: convert_doer reports it and convert returns the text.
        pInput = Input("TargetFormat", "STEP")
        pInput.TableCollection.Add(Table("EdmCmdDataCollection", F(dir, "asm.mi")))
        Assert.Contains("STEP", Run("convert", pInput).FieldCollection.getItemByName2("ErrorMessage"))
    End Sub

    <Fact> Public Sub PostProcessAfterLoadUpdatesAModelLoadedFromTheVault()
        Dim dir As String = NewFolder("postProcessAfterLoad")
        Dim asm As Object = Sel(F(dir, "asm.pkg"))
        ' OptionLoadDir names the folder the model was loaded from.
        Ok(Run("postProcessAfterLoad", Input("OptionLoadDir", dir, "ModelSelItemDispatch", asm)))
        Assert.Equal("Work in Progress", Props(asm).getItemByName2("CurrentState"))
    End Sub

    <Fact> Public Sub EventsRunTheMethodsOfTheirTransaction()
        NewFolder("events")
        Dim pInput As IParameterList = Input()
        ' handleEvent reads EventName from a structure named Events, not from a plain field of the
        ' input.
        Dim events As IStructure = New CStructureClass With {.Name = "Events"}
        events.FieldCollection.AddField("EventName", "SolidDesignerEvent_StartNotify")
        pInput.StructureCollection.Add(events)
        Ok(Run("handleEvent", pInput))
        Ok(Run("SolidDesignerEvent_StartNotify", Input()))
        Ok(Run("SolidDesignerEvent_ExitNotify", Input()))
        Ok(Run("SolidDesigner_Exit", Input()))
    End Sub

    <Fact> Public Sub PdmAddinHooksReturnTrue()
        ' Every public method of CMainModule whose name starts with On is called with empty input
        ' and must return no error.
        For Each m As Reflection.MethodInfo In GetType(TelviDex.CMainModule).GetMethods().Where(Function(x) x.Name.StartsWith("On"))
            Ok(Run(m.Name, Input()))
        Next
    End Sub

    <Fact> Public Sub StartWithSOLIDDESIGNER_STANDIN_MODELSChecksInTheDrawingOfTheModel()
        Dim dir As String = NewFolder("start")
        Vault("checkoutFiles", F(dir, "asm.mi"))
        IO.File.AppendAllText(F(dir, "asm.mi"), "Property: Title=Plate assembly" & vbLf)
        ' Both paths are joined with the path separator into one variable, which the session
        ' created inside NewStart's new domain reads.
        Environment.SetEnvironmentVariable("SOLIDDESIGNER_STANDIN_MODELS", F(dir, "asm.pkg") & IO.Path.PathSeparator & F(dir, "asm.mi"))
        Try
            ' Owner is passed here as the string "/asm", because objects of this session cannot be
            ' handed to the new domain.
            Assert.Equal("", NewStart.Run("checkinDrawing", "Owner", "/asm"))
        Finally
            ' The variable is cleared in Finally, so sessions in later tests start without it.
            Environment.SetEnvironmentVariable("SOLIDDESIGNER_STANDIN_MODELS", Nothing)
        End Try
        ' Version 2 shows that the checkin made in the other domain reached the vault.
        Assert.Equal("2", Details(F(dir, "asm.mi")).getItemByName2("LatestVersion"))
    End Sub
End Class
