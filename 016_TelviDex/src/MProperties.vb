' Builds batched requests from named transactions in transactionFile, sends them through
' pdmpConnectorInvoke, merges the reply fields back into the documents, and then writes property
' fields into the session through sde.SetSDProperties. Each request is a parent CXPlmDocument with
' one child request per document. Replies are matched back either by position or by a
' "FolderID:FileID" key. The show and update entry points first resolve a base directory and build
' a document collection. They then call getFileDetailsBulk, getLocalVersions and
' updatePropertiesDoer in that order, so the doer reads fields the two queries have already merged
' in. Module-level state such as transactionFile, sde, app and doPerformanceMeasurement is shared
' by all of these calls.
Imports CalroTec

Friend Module MProperties

#Region "Show properties"
    ''' <summary>
    ''' Second step of show properties command. Triggers a reload of all properties in the history tree and then show the properties.
    ''' </summary>
    Public Function showProperties(pInput As CParameterList) As Boolean

        ' logStart is paired with logEnd in the Finally block, so the end is logged on every exit,
        ' including the Exit Function paths inside the Try.
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)

        showProperties = False

        Try
            ' A Nothing parameter list is treated as nothing to do and is reported as success.
            If pInput Is Nothing Then
                showProperties = True
                Exit Function
            End If

            ' The input must carry a ModelSelItemDispatch field; its value is turned into the base
            ' directory used to locate the selected document.
            Dim modelSelItem As Object = pInput.FieldCollection.getItemByName("ModelSelItemDispatch").Value
            Dim baseDir As String = getBaseDirectoryFromDispachPointer(modelSelItem)

            ' Without a base directory no document can be resolved, so the user sees a critical
            ' message box and the command returns False.
            If baseDir Is Nothing Then

                messageboxhandler(app.GetMessage("SDE0713"), app.GetMessage("R0160"), MsgBoxStyle.Critical)
                showProperties = False
                Exit Function

            End If

            'show data card
            Dim curDoc As IXPlmDocument = getSelectedDocument(pInput, baseDir)

            ' show the whole data card with XPLM dialog instead of the properties dialog
            ' show X3D data card for all nodes!
            ' new feature: esp. for modellers because they often face child IDs are still not up to date.
            ' Now, this can be seen at the data card!

            ShowDataCard(curDoc)

            ' The single document is wrapped in a collection because the detail, version and
            ' update helpers all take collections; the two queries merge their reply fields into
            ' curDoc before the doer reads them.
            Dim curDocColl As IXPlmDocumentCollection = New CXPlmDocumentCollection
            curDocColl.Add(curDoc)
            getFileDetailsBulk(curDocColl)
            getLocalVersions(curDocColl)
            ' The command's result is that of updatePropertiesDoer, with the modify flag
            ' requested; a False from either query above does not stop the update.
            showProperties = updatePropertiesDoer(curDocColl, True)

            curDoc = Nothing

        Catch ex As Exception
            ' On an exception the function returns whatever showProperties holds, which is False
            ' unless updatePropertiesDoer had already returned.
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 2)
        End Try

    End Function

    ''' <summary>
    ''' Shall show the xplm data card
    ''' </summary>
    ''' <param name="xplmDocument"></param>
    ''' <returns></returns>
    Public Function ShowDataCard(xplmDocument As CalroTec.IXPlmDocument) As Boolean

        ' ShowDataCard has no Try block, so any exception goes to the caller, and logEnd has to be
        ' called explicitly before each return.
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)

        Dim request As New CXPlmDocument
        ' The parent request comes from the "showFileCards" transaction; the single child built
        ' next is filled from the given document.
        request.ParameterList = utilities.GetXmlParameterList(transactionFile, "showFileCards")

        Dim childRequest As CalroTec.IXPlmDocument = New CXPlmDocument
        childRequest.ParameterList = utilities.GetXmlParameterList(transactionFile, "showFileCard", xplmDocument)

        ' If the child transaction cannot be built for this document, nothing is sent and False is
        ' returned.
        If childRequest.ParameterList Is Nothing Then

            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 2)

            Return False

        End If

        ' A new request may have no Children collection, so one is created before the first Add.
        If request.Children Is Nothing Then
            request.Children = New CXPlmDocumentCollection
        End If

        request.Children.Add(childRequest)

        ' Only whether a reply arrives matters here; its content is not read.
        Dim reply As CalroTec.IXPlmDocument = pdmpConnectorInvoke(request)

        request = Nothing

        If reply Is Nothing Then

            ShowDataCard = False

        Else

            ShowDataCard = True

        End If

        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 2)
    End Function

#End Region

#Region "Get File Details"


    ''' <summary>
    ''' Retrieves file details of the whole document collection
    ''' </summary>
    ''' <param name="docColl"></param>
    ''' <returns></returns>
    Public Function getFileDetails(docColl As CalroTec.IXPlmDocumentCollection) As Boolean

        ' The request is built from the "getFileDetails" transaction with one "getFileDetail"
        ' child per document, and reply fields are merged back by position.
        getFileDetails = False

        Try

            ' logStart sits inside the Try, so the Finally block logs the end on the early Return
            ' False paths as well.
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)

            Dim request As CalroTec.IXPlmDocument = New CXPlmDocument
            request.ParameterList = utilities.GetXmlParameterList(transactionFile, "getFileDetails")

            If request.ParameterList Is Nothing Then
                Return False
            End If

            ' Children are added in collection order. If any child's parameter list cannot be
            ' built, the whole call returns False before anything is sent.
            For Each curDoc As CalroTec.IXPlmDocument In docColl

                Dim childRequest As CalroTec.IXPlmDocument = New CXPlmDocument
                childRequest.ParameterList = utilities.GetXmlParameterList(transactionFile, "getFileDetail", curDoc)

                If childRequest.ParameterList Is Nothing Then
                    Return False
                End If

                ' For an empty docColl this block never runs, so the request is sent with Children
                ' still Nothing.
                If request.Children Is Nothing Then
                    request.Children = New CXPlmDocumentCollection
                End If

                request.Children.Add(childRequest)

            Next

            Dim reply As CalroTec.IXPlmDocument = pdmpConnectorInvoke(request)

            request = Nothing

            ' A missing reply counts as failure; the documents keep their current fields.
            If reply Is Nothing Then
                Return False
            End If

            If reply.Children IsNot Nothing Then
                ' Matching is positional and 1-based: reply child i updates document i. For
                ' example, with three documents, reply children 1 to 3 go to docColl.Item(1) to
                ' Item(3), so the reply must keep the request's order.
                For i As Integer = 1 To reply.Children.Count
                    docColl.Item(i).ParameterList.FieldCollection.Update(reply.Children.Item(i).ParameterList.FieldCollection)
                Next
            End If

            Return True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 3)
        End Try

    End Function

    ''' <summary>
    ''' Retrieves file details of the whole document collection
    ''' </summary>
    ''' <param name="docColl"></param>
    ''' <returns></returns>
    Public Function getFileDetailsBulk(docColl As CalroTec.IXPlmDocumentCollection) As Boolean


        ' This uses the same positional pattern as getFileDetails but with the bulk transactions
        ' "getFileDetailsBulk" and "getFileDetailBulk", and it logs at level 5.
        getFileDetailsBulk = False

        Try

            logStart(System.Reflection.MethodBase.GetCurrentMethod, 5)

            Dim request As CalroTec.IXPlmDocument = New CXPlmDocument
            request.ParameterList = utilities.GetXmlParameterList(transactionFile, "getFileDetailsBulk")

            If request.ParameterList Is Nothing Then
                Return False
            End If

            For Each curDoc As CalroTec.IXPlmDocument In docColl

                Dim childRequest As CalroTec.IXPlmDocument = New CXPlmDocument
                ' Each document fills its own child; one failing child aborts the whole batch with
                ' False.
                childRequest.ParameterList = utilities.GetXmlParameterList(transactionFile, "getFileDetailBulk", curDoc)

                If childRequest.ParameterList Is Nothing Then
                    Return False
                End If

                If request.Children Is Nothing Then
                    request.Children = New CXPlmDocumentCollection
                End If

                request.Children.Add(childRequest)

            Next

            Dim reply As CalroTec.IXPlmDocument = pdmpConnectorInvoke(request)

            request = Nothing

            If reply Is Nothing Then
                Return False
            End If

            If reply.Children IsNot Nothing Then
                ' Reply child i is merged into document i, as in getFileDetails.
                For i As Integer = 1 To reply.Children.Count
                    docColl.Item(i).ParameterList.FieldCollection.Update(reply.Children.Item(i).ParameterList.FieldCollection)
                Next
            End If

            Return True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 5)
        End Try

    End Function

    ''' <summary>
    ''' Retrieves local versions of the whole document collection. For topmost object the version can differ. This version is from plmmdbhistory!
    ''' if no version is available, the value is a "-" sign.
    ''' </summary>
    ''' <param name="docColl"></param>
    ''' <returns></returns>
    Public Function getLocalVersions(docColl As CalroTec.IXPlmDocumentCollection) As Boolean
        ' Only the topmost document is queried, but the reply is matched by key rather than by
        ' position, so its children may land on any document in the collection.
        getLocalVersions = False

        Try

            logStart(System.Reflection.MethodBase.GetCurrentMethod, 5)

            Dim request As CalroTec.IXPlmDocument = New CXPlmDocument
            request.ParameterList = utilities.GetXmlParameterList(transactionFile, "getLocalVersions")

            If request.ParameterList Is Nothing Then
                Return False
            End If

            ' The topmost document is chosen by getTopmostObject; it alone gets a
            ' "getLocalVersion" child request.
            Dim topmostDoc As CalroTec.IXPlmDocument = getTopmostObject(docColl)

            Dim childRequest As CalroTec.IXPlmDocument = New CXPlmDocument
            childRequest.ParameterList = utilities.GetXmlParameterList(transactionFile, "getLocalVersion", topmostDoc)

            If childRequest.ParameterList Is Nothing Then
                Return False
            End If

            If request.Children Is Nothing Then
                request.Children = New CXPlmDocumentCollection
            End If

            request.Children.Add(childRequest)

            ' The documents are indexed by "FolderID:FileID", for example folder "F1" and file
            ' "42" give "F1:42". Reply children can then be routed back without relying on order.
            Dim docsByKey As New Dictionary(Of String, IXPlmDocument)

            For Each doc As IXPlmDocument In docColl
                Dim fileID As String = doc.ParameterList.FieldCollection.getItemByName2("FileID")
                Dim folderID As String = doc.ParameterList.FieldCollection.getItemByName2("FolderID")
                ' When two documents share a key, the first one in the collection keeps it and
                ' later ones get no version.
                If Not docsByKey.ContainsKey(folderID & ":" & fileID) Then
                    docsByKey.Add(folderID & ":" & fileID, doc)
                End If
            Next

            Dim reply As CalroTec.IXPlmDocument = pdmpConnectorInvoke(request)

            request = Nothing

            If reply Is Nothing Then
                Return False
            End If

            If reply.Children IsNot Nothing Then
                For Each replyDoc As IXPlmDocument In reply.Children
                    Dim fileID As String = replyDoc.ParameterList.FieldCollection.getItemByName2("FileID")
                    Dim folderID As String = replyDoc.ParameterList.FieldCollection.getItemByName2("FolderID")
                    ' Reply children whose key matches no document are skipped silently.
                    If docsByKey.ContainsKey(folderID & ":" & fileID) Then
                        Dim doc As IXPlmDocument = docsByKey.Item(folderID & ":" & fileID)
                        If doc IsNot Nothing Then
                            Dim localVersionField As IField = replyDoc.ParameterList.FieldCollection.getItemByName("mlLocalVersion")
                            If localVersionField IsNot Nothing Then
                                Dim localVersion As String = localVersionField.StringValue
                                'Replace -1 with -
                                If Not String.IsNullOrWhiteSpace(localVersion) And String.Equals(localVersion, "-1") Then
                                    localVersionField.Value = "-"
                                End If
                            End If
                            ' Update merges every field of the reply child, not only
                            ' mlLocalVersion.
                            doc.ParameterList.FieldCollection.Update(replyDoc.ParameterList.FieldCollection)
                        End If
                    End If
                Next
            End If



            Return True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 5)
        End Try

    End Function

    ''' <summary>
    ''' Retrieves the file variables of the whole document collection
    ''' </summary>
    ''' <param name="docColl"></param>
    ''' <returns></returns>
    Public Function getFileVariables(docColl As CalroTec.IXPlmDocumentCollection) As Boolean
        ' This follows the same positional pattern as getFileDetails, using the "getVariables"
        ' transaction and one "getVariable" child per document.
        getFileVariables = False

        Try

            logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)

            Dim request As CalroTec.IXPlmDocument = New CXPlmDocument
            request.ParameterList = utilities.GetXmlParameterList(transactionFile, "getVariables")

            If request.ParameterList Is Nothing Then
                Return False
            End If

            For Each curDoc As CalroTec.IXPlmDocument In docColl

                Dim childRequest As CalroTec.IXPlmDocument = New CXPlmDocument
                childRequest.ParameterList = utilities.GetXmlParameterList(transactionFile, "getVariable", curDoc)

                If childRequest.ParameterList Is Nothing Then
                    Return False
                End If

                If request.Children Is Nothing Then
                    request.Children = New CXPlmDocumentCollection
                End If

                request.Children.Add(childRequest)

            Next

            Dim reply As CalroTec.IXPlmDocument = pdmpConnectorInvoke(request)

            request = Nothing

            If reply Is Nothing Then
                Return False
            End If

            If reply.Children IsNot Nothing Then
                ' Reply child i updates document i, so the reply must keep the request's order and
                ' count.
                For i As Integer = 1 To reply.Children.Count
                    docColl.Item(i).ParameterList.FieldCollection.Update(reply.Children.Item(i).ParameterList.FieldCollection)
                Next
            End If

            Return True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 3)
        End Try

    End Function


#End Region

#Region "Update Properties"

    ''' <summary>
    ''' Updates the properties of one data card within visual basic scripts after OK-button is hit
    ''' </summary>
    ''' <returns></returns>
    Public Function updateProperties(pInput As CParameterList, Optional setModifyFlag As Boolean = False) As Boolean

        ' The flow is to resolve a base directory, build the document collection, run both
        ' queries, and then write the properties with the caller's modify flag.
        updateProperties = False

        Try

            logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)

            ' A Nothing input counts as success with nothing to update.
            If pInput Is Nothing Then
                updateProperties = True
                Exit Function
            End If

            Dim baseDir As String = Nothing
            Dim fieldCollection As IFieldCollection = pInput.FieldCollection

            ' An empty field collection selects the current model: its full name is read from sde
            ' and converted into a path.
            If fieldCollection.Count = 0 Then
                log(System.Reflection.MethodBase.GetCurrentMethod, 4, "SD: calling GetAttribute")

                ' # select current model data card
                Dim modelName As String = sde.GetAttribute("1", "XPLM", ":MODELFULLNAME")

                ' An empty model name leaves baseDir as Nothing, which leads to the error message
                ' below.
                If Not String.IsNullOrEmpty(modelName) Then

                    ' # get the model's filepath
                    baseDir = utilities.GetPathByFullname(modelName)

                End If

            Else
                ' With fields present, the base directory comes from the ModelSelItemDispatch
                ' value, as in showProperties.
                baseDir = getBaseDirectoryFromDispachPointer(pInput.FieldCollection.getItemByName("ModelSelItemDispatch").Value)
            End If


            If baseDir Is Nothing Then

                ' Both paths end here when no base directory is found; the user sees a critical
                ' message and False is returned.
                messageboxhandler(app.GetMessage("SDE0713"), app.GetMessage("R0165"), MsgBoxStyle.Critical)
                updateProperties = False
                Exit Function

            End If

            Dim docColl As IXPlmDocumentCollection

            ' The same emptiness test decides how the collection is built. If TraverseDrawingOnly
            ' returns Nothing, docColl stays empty but not Nothing, so the later steps still run;
            ' the doer's loop does nothing and it returns True.
            If fieldCollection.Count = 0 Then
                Dim CurrentDocument As IXPlmDocument = TraverseDrawingOnly(traverseWithProperties, baseDir)

                ' create a list with a single document
                docColl = New CXPlmDocumentCollection

                If CurrentDocument IsNot Nothing Then
                    docColl.Add(CurrentDocument)
                End If

            Else
                ' # determine the physical file to be touched/traversed!
                docColl = getObjectList(pInput, baseDir)
            End If

            ' getObjectList may yield Nothing, which returns False without querying or writing.
            If docColl Is Nothing Then
                Exit Function
            End If

            ' The query results are ignored; only the doer's result becomes the return value.
            getFileDetailsBulk(docColl)
            getLocalVersions(docColl)
            updateProperties = updatePropertiesDoer(docColl, setModifyFlag)
            docColl = Nothing

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 3)
        End Try

    End Function

    ''' <summary>
    ''' Updates the properties of the owning drawing (used to reset refdoc properties!)
    ''' </summary>
    ''' <returns></returns>
    Public Function updatePropertiesOfDrawingOwners(fieldCollection As IFieldCollection, Optional setModifyFlag As Boolean = False) As Boolean

        ' This resolves the current model's directory, collects the owning drawings via
        ' getObjectListWithDrawing, and runs the same query-then-write sequence.
        updatePropertiesOfDrawingOwners = False

        Try

            logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)

            ' Exit Try still runs the Finally block and returns False.
            If fieldCollection Is Nothing Then
                Exit Try
            End If

            ' # select current model data card
            Dim modelName As String = sde.GetAttribute("1", "XPLM", ":MODELFULLNAME")


            ' # get the model's filepath
            Dim baseDir As String = utilities.GetPathByFullname(modelName)

            ' When no base directory or no collection is found, nothing is written, yet the
            ' function still returns True.
            If baseDir IsNot Nothing Then

                Dim docColl As IXPlmDocumentCollection

                ' # determine the physical file to be touched/traversed!
                docColl = getObjectListWithDrawing(fieldCollection, baseDir)

                If docColl IsNot Nothing Then
                    getFileDetailsBulk(docColl)
                    getLocalVersions(docColl)
                    ' The doer's result is discarded, so True here only means no exception was
                    ' thrown.
                    updatePropertiesDoer(docColl, setModifyFlag)
                    docColl = Nothing
                End If

            End If

            updatePropertiesOfDrawingOwners = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 3)
        End Try

    End Function

    ''' <summary>
    ''' Updates the properties after OK-button is hit
    ''' </summary>
    ''' <param name="docColl"></param>
    ''' <param name="setModifyFlag">Shall be true in most cases, except when created or imported!</param>
    ''' <returns></returns>
    Public Function updatePropertiesDoer(docColl As CalroTec.IXPlmDocumentCollection, setModifyFlag As Boolean) As Boolean

        ' There is no Try around the loop, so an exception outside the inner SetSDProperties block
        ' reaches the caller.
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 5)

        updatePropertiesDoer = False

        ' A Nothing collection returns False; an empty collection falls through and returns True.
        If docColl Is Nothing Then

            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 5)
            Exit Function

        End If

        Dim stopWatchUpdateProperties As Stopwatch = Nothing
        ' The stopwatches are created only when measuring, and every later use is guarded by the
        ' same flag.
        If doPerformanceMeasurement Then
            stopWatchUpdateProperties = Stopwatch.StartNew()
        End If

        Dim secSetSDProperties As Double = 0.0
        Dim secGetXmlParameterList As Double = 0.0
        Dim allPropertiesWritten As Boolean = True


        ' Each item is iterated as the concrete CXPlmDocument type.
        For Each curDoc As CXPlmDocument In docColl

            ' Documents without a FileID are logged and skipped, and they do not set
            ' allPropertiesWritten to False.
            If Not String.IsNullOrEmpty(curDoc.ParameterList.FieldCollection.getItemByName2("FileID")) Then

                Dim propertyParams As IParameterList = Nothing
                Dim fieldColl As IFieldCollection

                ' Drawings take their fields from a title-block transaction. With the frame "A3",
                ' "UpdateTitleBlock_A3" is used if transactionExists finds it; otherwise the
                ' generic "UpdateTitleBlock" is used.
                If String.Equals(curDoc.ParameterList.FieldCollection.getItemByName2("ModelType"), "DRAWING") Then

                    log(System.Reflection.MethodBase.GetCurrentMethod, 6, "SD: calling GetCurrFrameName")

                    Dim currentFrameName As String = sde.GetCurrFrameName

                    If Not String.IsNullOrEmpty(currentFrameName) Then

                        Dim transName As String = "UpdateTitleBlock_" & currentFrameName

                        If (transactionExists(transName)) Then
                            propertyParams = utilities.GetXmlParameterList(transactionFile, transName, curDoc)
                        End If

                    End If

                    ' try to use the standard transaction
                    If propertyParams Is Nothing Then
                        propertyParams = utilities.GetXmlParameterList(transactionFile, "UpdateTitleBlock", curDoc)
                    End If

                    ' For drawings, the whole field collection of the title-block list is written.
                    fieldColl = propertyParams.FieldCollection

                Else

                    Dim stopWatchGetXmlParameterList As Stopwatch = Nothing
                    If doPerformanceMeasurement Then
                        stopWatchGetXmlParameterList = Stopwatch.StartNew()
                    End If

                    ' Other model types use the "UpdateProperties" transaction and write only the
                    ' fields of its "CustomProperties" structure; only this branch adds to the
                    ' parameter-list timing.
                    propertyParams = utilities.GetXmlParameterList(transactionFile, "UpdateProperties", curDoc)
                    fieldColl = propertyParams.getStructure("CustomProperties").FieldCollection

                    If doPerformanceMeasurement Then
                        stopWatchGetXmlParameterList.Stop()
                        secGetXmlParameterList += stopWatchGetXmlParameterList.Elapsed.TotalSeconds
                    End If

                End If

                ' Each backslash in a value is doubled before the value goes to SetSDProperties,
                ' so "C:\a" becomes "C:\\a"; the values are changed in place.
                For Each field As IField In fieldColl
                    field.Value = field.Value.ToString.Replace("\", "\\")
                Next

                ' #######################################

                Dim isReserved As Boolean = isReserverdInCurrentVault(curDoc.ParameterList.FieldCollection)
                ' The parcel path taken from the document's fields tells SetSDProperties which
                ' entry to update.
                Dim parcelPath As String = curDoc.ParameterList.FieldCollection.getItemByName2("ParcelPath")

                ' # update the history tree
                Try

                    Dim stopWatchSetSDProperties As Stopwatch = Nothing
                    If doPerformanceMeasurement Then
                        stopWatchSetSDProperties = Stopwatch.StartNew()
                    End If

                    log(System.Reflection.MethodBase.GetCurrentMethod, 6, "SD: calling SetSDProperties for parcel path " + parcelPath)

                    ' The modify flag is passed only when the caller asked for it and the document
                    ' is reserved in the current vault.
                    sde.SetSDProperties(parcelPath, Nothing, fieldColl, setModifyFlag And isReserved)

                    If doPerformanceMeasurement Then
                        stopWatchSetSDProperties.Stop()
                        secSetSDProperties += stopWatchSetSDProperties.Elapsed.TotalSeconds
                    End If

                Catch ex As Exception
                    ' A failing document is logged and the loop moves on to the next one; only the
                    ' overall result records the failure.
                    log(System.Reflection.MethodBase.GetCurrentMethod, 5, "SetSDProperties error for parcel path " + parcelPath + ": " + ex.Message)
                    allPropertiesWritten = False
                End Try

            Else

                log(System.Reflection.MethodBase.GetCurrentMethod, 5, "No File ID found")

            End If

        Next


        ' The overall timing goes through doPerformanceOutput. The two sums are sent as format
        ' commands with the text in Chr(34) quotes; for example, 2.36 seconds gives (format T
        ' "---> SetSDProperties: 2.4 sec. ~%").
        If doPerformanceMeasurement Then
            doPerformanceOutput(stopWatchUpdateProperties, "Update Properties", "Execute SD calls")

            Dim getPropertiesText As String = "---> getProperties via Transaction: " + secGetXmlParameterList.ToString("F1") + " sec. ~%"
            Dim getPropertiesCommand As String = "(format T " & Chr(34) & getPropertiesText & Chr(34) & ")"
            sde.SendCommand(getPropertiesCommand)

            Dim setPropertiesText As String = "---> SetSDProperties: " + secSetSDProperties.ToString("F1") + " sec. ~%"
            Dim setPropertiesCommand As String = "(format T " & Chr(34) & setPropertiesText & Chr(34) & ")"
            sde.SendCommand(setPropertiesCommand)
        End If

        ' True is returned once all documents have been visited, unless a single SetSDProperties
        ' call threw an exception.
        updatePropertiesDoer = allPropertiesWritten

        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 5)

    End Function


    Public Function InitializeTitleblockTextReferenceTypes() As Boolean

        ' The function returns False if initApplication fails or an exception occurs; otherwise it
        ' returns True, whether or not annotation is active.
        InitializeTitleblockTextReferenceTypes = False

        Try

            If Not initApplication() Then

                Exit Try

            End If

            logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)

            log(System.Reflection.MethodBase.GetCurrentMethod, 3, "SD: calling IsAnnotationActive")

            ' The title block is initialized only while annotation is active.
            If sde.IsAnnotationActive() Then

                ' Every field of the "InitializeTitleBlock" transaction is set to an empty string
                ' and written to "dummy.MI" without a modify flag.
                Dim paramList As IParameterList = utilities.GetXmlParameterList(transactionFile, "InitializeTitleBlock")
                For Each fld As CField In paramList.FieldCollection
                    fld.Value = ""
                Next

                log(System.Reflection.MethodBase.GetCurrentMethod, 3, "DS: Calling SetSDProperties for dummy.mi")
                sde.SetSDProperties("dummy.MI", Nothing, paramList.FieldCollection, False)
            End If

            InitializeTitleblockTextReferenceTypes = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 2)
        End Try

    End Function

    ''' <summary>
    ''' Updates the properties of one data card
    ''' </summary>
    ''' <returns></returns>
    Public Function updateTitleBlock() As Boolean

        updateTitleBlock = False

        Try


            logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)

            ' The function delegates with a new CParameterList and no modify flag, so
            ' updateProperties takes its current-model path when that list has no fields; the
            ' Finally block still runs after the Return.
            Return updateProperties(New CParameterList, False)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 2)
        End Try

    End Function


#End Region

End Module
