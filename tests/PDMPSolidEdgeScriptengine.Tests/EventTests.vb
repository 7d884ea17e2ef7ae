Imports CalroTec
Imports Xunit

''' <summary>The events run the methods their transaction's Methods table names.</summary>
Public Class EventTests

    ''' <summary>
    ''' Runs each event job of the engine through the fixture's Run helper and checks that it ends
    ''' with an empty ErrorMessage. For some events it also checks that the add-in's PDMP tree or
    ''' property grid now names the expected document. The session and vault are shared, so a result
    ''' can depend on which document an earlier call left active. Each test therefore makes its own
    ''' model under its own name prefix and opens the document it means. The last test checks that
    ''' SolidEdge_Exit still lets connect run afterwards.
    ''' </summary>
    <Theory>
    <InlineData("SolidEdgeEvent_StartNotify")>
    <InlineData("SolidEdgeEvent_BeforeQuit")>
    <InlineData("SolidEdgeEvent_OnFileOpenUI")>
    <InlineData("SolidEdgeEvent_OnFileSaveAsUI")>
    <InlineData("SolidEdgeEvent_OnFileNewUI")>
    <InlineData("SolidEdgeEvent_BeforeCommandRun")>
    <InlineData("SolidEdgeEvent_AfterCommandRun")>
    <InlineData("SolidEdgeEvent_ExitNotify")>
    Public Sub SolidEdgeEvent_runs_its_methods(eventName As String)
        ' For these eight events only the lack of an error is checked; NoError fails with the
        ' ErrorMessage text as its message.
        NoError(Run(eventName))
    End Sub

    <Fact>
    Public Sub AfterActiveDocumentChange_and_AfterDocumentSave_refresh_the_tree()
        Dim m = NewModel("ev")
        ' WithPages adds the EdgeBarPageIdentifier structure naming the PDMP page, and the opened
        ' assembly goes in as ModelDoc; Children(1) is the tree's root entry, which must now be
        ' the assembly.
        NoError(Run("SolidEdgeEvent_AfterActiveDocumentChange", WithPages(List("ModelDoc", Open(m.Asm)))))
        Assert.Equal(m.Asm, AddIn().GetDataTreeListView("PDMP").Children(1).ParameterList.FieldCollection.getItemByName2("ModelFullName"))
        Open(m.Part1)
        ' No ModelDoc is given here, so the tree is expected to follow the active document, the
        ' part opened just before.
        NoError(Run("SolidEdgeEvent_AfterDocumentSave"))
        Assert.Equal(m.Part1, AddIn().GetDataTreeListView("PDMP").Children(1).ParameterList.FieldCollection.getItemByName2("ModelFullName"))
    End Sub

    <Fact>
    Public Sub BeforeDocumentSave_checks_the_document_is_checked_out()
        Dim m = NewModel("bds")
        ' NewModel leaves its files checked out, so the check is expected to pass without an
        ' error.
        NoError(Run("SolidEdgeEvent_BeforeDocumentSave", List("ModelDoc", Open(m.Part2))))
    End Sub

    <Fact>
    Public Sub HandleEvent_takes_the_event_from_the_Events_structure()
        Dim pIn As IParameterList = New CParameterList
        Dim s As IStructure = New CStructure
        s.Name = "Events"
        s.FieldCollection.AddField("EventName", "SolidEdgeEvent_OnFileOpenUI")
        pIn.StructureCollection.Add(s)
        ' The event name is read from the EventName field of a structure named Events; without
        ' that structure the next call must report an error.
        NoError(Run("handleEvent", pIn))
        Assert.NotEqual("", ErrorOf(Run("handleEvent")))
    End Sub

    <Fact>
    Public Sub NETAddinEventHandler_takes_the_event_from_the_field_EventName()
        NoError(Run("SolidEdgeNETAddinEventHandler", List("EventName", "SolidEdgeEvent_StartNotify")))
        ' An unknown event name must give a non-empty ErrorMessage rather than be ignored.
        Assert.NotEqual("", ErrorOf(Run("SolidEdgeNETAddinEventHandler", List("EventName", "NoSuchEvent"))))
    End Sub

    <Fact>
    Public Sub TreeListView_SelectionChanged_updates_the_property_grid()
        Dim m = NewModel("sel")
        Open(m.Part2)
        ' Only the page structure is passed, so the grid is expected to take the active document,
        ' the sheet-metal part opened just before.
        NoError(Run("SolidEdgeAddinEvent_EdgeBar_TreeListView_SelectionChanged", WithPages(New CParameterList)))
        Assert.Equal(m.Part2, AddIn().GetDataPropertyGrid("PDMP").ParameterList.FieldCollection.getItemByName2("ModelFullName"))
    End Sub

    <Fact>
    Public Sub SolidEdge_Exit_releases_and_the_next_job_starts_again()
        NoError(Run("SolidEdge_Exit"))
        NoError(Run("connect"))
    End Sub
End Class
