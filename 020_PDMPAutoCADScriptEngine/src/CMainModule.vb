Imports CalroTec

''' <summary>
''' One wrapper per job, called by name from CScriptEngine.RunMacro and MEvent.HandleEvent: each starts the application
''' objects and runs the job's module function on the active drawing (or its selection).
''' </summary>
Public Class CMainModule

    Private Function runJob(job As Func(Of Boolean)) As Boolean
        Try
            If Not initApplication() Then Return False
            Return job()
        Catch ex As Exception
            log(1, ex)
            errorhandler(ex)
            Return False
        End Try
    End Function

    Public Function connect(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        Return runJob(Function() MUtilities.connect(""))
    End Function

    Public Function disconnect(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        Return runJob(Function() MUtilities.disconnect())
    End Function

    Public Function checkin(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        Return runJob(Function() MAccess.checkin(Nothing))
    End Function

    Public Function checkout(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        Return runJob(Function() MAccess.checkout(Nothing))
    End Function

    Public Function undoCheckout(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        Return runJob(Function() MAccess.undoCheckout(Nothing))
    End Function

    Public Function getVersion(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        Return runJob(Function() MHistory.getVersion(Nothing))
    End Function

    Public Function getLatestVersion(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        Return runJob(Function() MHistory.getLatestVersion(Nothing))
    End Function

    Public Function changeState(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        Return runJob(Function() MState.changeState(Nothing))
    End Function

    Public Function showProperties(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        Return runJob(Function() MProperties.showProperties(Nothing))
    End Function

    ''' <summary>Input field AllLayouts "False": only the active layout's title blocks.</summary>
    Public Function updateTitleBlock(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        Dim pIn As IParameterList = pInput, pOut As IParameterList = pOutput
        Dim allLayouts As Boolean = Not "False".Equals(pInput?.FieldCollection.getItemByName2("AllLayouts"), StringComparison.OrdinalIgnoreCase)
        Return runJob(Function() MProperties.updateTitleBlock(pIn, pOut, allLayouts))
    End Function

    ''' <summary>
    ''' The active drawing and what it references, with their vault details (as check-in gathers them); without the field
    ''' ModelSelItemDispatch (a ribbon button's fields) as from the context menu.
    ''' </summary>
    Public Function updateProperties(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        Dim pIn As CParameterList = If(pInput?.FieldCollection.getItemByName("ModelSelItemDispatch") Is Nothing, New CParameterList, pInput)
        Dim docs As IXPlmDocumentCollection = Nothing
        Return runJob(Function() MSave.traverse(autoCADConnector.GetActiveDocument(), docs) AndAlso getFileDetailsBulk(docs) AndAlso MProperties.updateProperties(pIn, docs))
    End Function

    ''' <summary>The document-created event's method: input field ModelDoc = the new drawing.</summary>
    Public Function saveNewAutoCADDocument(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        Dim pIn As CParameterList = pInput
        Return runJob(Function()
                          MSave.saveNewAutoCADDocument(pIn)
                          Return True
                      End Function)
    End Function

    Public Function openPdmpToolForSearching(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        Return runJob(Function() MUtilities.openPdmpToolForSearching())
    End Function

    ''' <summary>Runs the method named by the input field MethodName in the AutoCAD core console.</summary>
    Public Function invokeAutoCADCoreConsole(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        Dim pIn As CParameterList = pInput
        Return runJob(Function() MUtilities.invokeAutoCADCoreConsole(pIn.FieldCollection.getItemByName2("MethodName"), pIn))
    End Function

    ''' <summary>005's events: structure Events, field EventName.</summary>
    Public Function handleEvent(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        Dim eventName As String = pInput?.getFieldFromStructureCollection("EventName", "Events")?.StringValue
        If String.IsNullOrEmpty(eventName) Then Return False
        Return MEvent.HandleEvent(eventName, pInput, pOutput)
    End Function

End Class
