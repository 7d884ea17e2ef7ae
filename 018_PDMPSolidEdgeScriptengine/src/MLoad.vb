' Opens and reopens models through xplmSolidEdge.Open2 and keeps the vault connection matched to
' the load folder. reload passes the first document of a collection to doReload. doReload reopens
' that model unless an undo-checkout result is given that does not list it, and in that case it
' descends into the document's children. load3DModel and reload3DModel both end in
' loadIntoSolidEdge, which maps LoadMode to Open2's reload flag and shows a message when nothing
' opens. postProcessAfterLoad reconnects when the load folder lies outside the current local vault
' directory.
Imports CalroTec
Imports XPlmComService
Imports SolmeTro


Module MLoad

    Public Function postProcessAfterLoad(pInput As CParameterList) As Boolean
        postProcessAfterLoad = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)

            ' Slashes are turned into backslashes, so a folder written as a/b is compared as a\b
            ' in the Contains test below.
            Dim LoadToFolder As String = pInput.FieldCollection.getItemByName2("OptionLoadDir").Replace("/", "\")
            ' Connect to the vault
            If String.IsNullOrEmpty(LocalVaultDir) Then
                ' Fix: Sometimes the Add File dialog shows entries of the last Lock Connection 'IDS_VAULTNAME'
                If Not connect(LoadToFolder) Then
                    ' Only a failed first connection returns False; the reconnect in the Else
                    ' branch does not check connect's result.
                    postProcessAfterLoad = False
                    Exit Function
                End If
            Else
                ' The test is a case-insensitive substring match. With LocalVaultDir "D:\Vault",
                ' the folder "d:\vault\parts" counts as inside and keeps the current connection.
                If Not LoadToFolder.ToUpper.Contains(LocalVaultDir.ToUpper) Then
                    ' Disconnecting first lets connect attach to the vault that holds the new
                    ' folder.
                    disconnect()
                    connect(LoadToFolder)
                End If
            End If

            Dim pField As IField = pInput.FieldCollection.getItemByName("ModelSelItemDispatch")
            If pField IsNot Nothing Then
                Dim selItemDispatch As Object = pField.Value
            End If

            postProcessAfterLoad = True

        Catch e As Exception
            errorhandler(e)
        Finally
            logEnd(2)
        End Try
    End Function

    Private Sub load3DModel(aModelFullName As String, baseDirectory As String, postAction As LoadPostAction)
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)

        ' SimpleLoad makes Open2 run with its reload flag set to False.
        Dim aModelDoc As Object = loadIntoSolidEdge(aModelFullName, LoadMode.SimpleLoad)

        logEnd(3)
    End Sub

    '*****************************************************************************
    ' Reload function of document collection
    '*****************************************************************************
    Public Function reload(docColl As IXPlmDocumentCollection, baseDirectory As String, Optional undoCheckoutResult As IXPlmDocument = Nothing) As Boolean
        ' Only docColl.Item(1) is processed; other documents are reached only as Children of that
        ' document inside doReload. The function returns True whenever doReload returns without an
        ' exception, whether or not any model reopened.
        reload = False
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)

        ' The document to be loaded is in the first document
        Dim docToLoad As IXPlmDocument = docColl.Item(1)
        Dim modelType As String = docToLoad.ParameterList.FieldCollection.getItemByName2("ModelType")

        ' load document itself
        doReload(undoCheckoutResult, docToLoad, baseDirectory)

        reload = True

        logEnd(3)
    End Function

    '*****************************************************************************
    ' Reload function
    '*****************************************************************************
    Private Function doReload(undoCheckoutResult As IXPlmDocument, doc As IXPlmDocument, baseDirectory As String) As Boolean
        doReload = False
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 4)

        ' The document counts as undone when the first child of undoCheckoutResult lists its
        ' ModelFullName in Euflf_GetUndoLocked.
        Dim isUndoCheckoutPerformed As Boolean = undoCheckOutPerformed(doc, undoCheckoutResult)

        ' Without an undo result, only this document is reopened and nothing recurses. With an
        ' undo result, a listed document is reopened and its children are not visited. Example: a
        ' parent that is not listed with a listed child A means the parent stays as it is and A is
        ' reopened.
        If undoCheckoutResult Is Nothing OrElse isUndoCheckoutPerformed Then
            If reload3DModel(doc) Then
                ' successfully reloaded this document in Solid Edge
                Dim parcelPath As String = doc.ParameterList.FieldCollection.getItemByName2("ParcelPath")
            End If
        End If

        ' take over: reload only those Children whose LocalVersion has changed
        If (undoCheckoutResult IsNot Nothing) AndAlso (Not isUndoCheckoutPerformed) AndAlso (doc.Children IsNot Nothing) Then
            ' Each child is checked against the same undoCheckoutResult table, and the recursion
            ' continues only below children that are not listed.
            For Each docChild As IXPlmDocument In doc.Children
                doReload(undoCheckoutResult, docChild, baseDirectory)
            Next
        End If

        logEnd(4)
    End Function

    '*****************************************************************************
    ' Re-open model of doc in SolidEdge
    '*****************************************************************************
    Public Function reload3DModel(doc As IXPlmDocument) As Boolean
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 5)

        ' True only when loadIntoSolidEdge returns a document, which means Open2 returned a
        ' document and nothing threw.
        reload3DModel = False

        Dim parcelPath As String = doc.ParameterList.FieldCollection.getItemByName2("ParcelPath")
        If loadIntoSolidEdge(doc.ParameterList.FieldCollection.getItemByName2("ModelFullName"), LoadMode.Reload, parcelPath) IsNot Nothing Then
            reload3DModel = True
        End If

        logEnd(5)
    End Function

    '*****************************************************************************
    ' Check whether undo check-out has been performed for this document
    '*****************************************************************************
    Public Function undoCheckOutPerformed(doc As IXPlmDocument, pOutput As IXPlmDocument) As Boolean
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)

        undoCheckOutPerformed = False

        ' Each level is tested before Item(1) is used; a missing level leaves the result False.
        If (pOutput IsNot Nothing) AndAlso
            (pOutput.Children IsNot Nothing) AndAlso
            (pOutput.Children.Item(1) IsNot Nothing) AndAlso
            (pOutput.Children.Item(1).ParameterList IsNot Nothing) Then

            Dim undoCheckoutResultTable As ITable
            undoCheckoutResultTable = pOutput.Children.Item(1).ParameterList.getTable("Euflf_GetUndoLocked")

            If (undoCheckoutResultTable IsNot Nothing) AndAlso
                (undoCheckoutResultTable.FieldCollectionTable IsNot Nothing) Then

                Dim docModelFullName As String = doc.ParameterList.FieldCollection.getItemByName2("ModelFullName")

                For Each coll As IFieldCollection In undoCheckoutResultTable.FieldCollectionTable
                    Dim rowModelFullName As String = coll.getItemByName2("ModelFullName")

                    ' A blank name on either side never matches, so two empty paths do not count
                    ' as equal. A match sets True, and later rows cannot reset it.
                    If (String.IsNullOrEmpty(rowModelFullName) = False) AndAlso
                        (String.IsNullOrEmpty(docModelFullName) = False) AndAlso
                        stringEqualsIgnoreCase(docModelFullName, rowModelFullName) Then

                        undoCheckOutPerformed = True
                    End If
                Next
            End If
        End If

        log(10, "undoCheckOutPerformed returns " & undoCheckOutPerformed.ToString)

        logEnd(10)
    End Function

    '*****************************************************************************
    ' Open Model in SolidEdge or return running instance
    '*****************************************************************************
    Public Function loadIntoSolidEdge(aModelFullName As String, loadMode As LoadMode, Optional topParcelPath As String = Nothing) As Object
        ' Nothing is returned for a Nothing path, when Open2 returns Nothing (after the message
        ' box), or on an exception. An empty string is not caught by the check below and goes on
        ' to Open2.
        loadIntoSolidEdge = Nothing
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 7)

            If (aModelFullName Is Nothing) Then
                GoTo exit_function_ok
            End If

            Dim isReload As Boolean
            If loadMode = LoadMode.Reload Then
                isReload = True
            Else
                isReload = False
            End If

            ' measure performance of load
            Dim loadPerfWatch As Stopwatch
            If doPerformanceMeasurement Then ' measuring the performance creates quite some output during runtime and should not go into the release version
                loadPerfWatch = Stopwatch.StartNew()
            End If

            log(8, "SD: calling Open2 for " & aModelFullName & ", load mode = " & isReload.ToString)
            Dim solidEdgeDoc As Object = xplmSolidEdge.Open2(aModelFullName, isReload)

            If solidEdgeDoc Is Nothing Then
                ' The box is shown from inside the load, so a caller that opens many documents
                ' gets one box for each failed open.
                messageboxhandler( xplmApp.GetMessage("PDMP0083") , xplmApp.GetMessage("R0020") , vbInformation)
                GoTo exit_function_fails
            End If

            If loadMode = LoadMode.Reload Then
                'measure performance of load
                Dim reloadPerfWatch As Stopwatch
                If doPerformanceMeasurement Then ' measuring the performance creates quite some output during runtime and should not go into the release version
                    reloadPerfWatch = Stopwatch.StartNew()
                End If

                log(8, "SD: calling GetName")
            End If

            ' Reached only when Open2 returned a document. Both labels come after this assignment,
            ' so the failure path keeps Nothing.
            loadIntoSolidEdge = solidEdgeDoc
exit_function_ok:
exit_function_fails:
        Catch e As Exception
            errorhandler(e)
        Finally
            logEnd(7)
        End Try
    End Function

    Private Sub makeFileWritable(modelFullName As String)
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)
        ' A missing file makes GetAttributes throw; the Catch logs the error and the attributes
        ' stay unchanged.
        Try
            If ((System.IO.File.GetAttributes(modelFullName) And System.IO.FileAttributes.ReadOnly) = System.IO.FileAttributes.ReadOnly) Then
                ' Setting Normal replaces the whole attribute set, so flags such as Hidden are
                ' cleared along with ReadOnly.
                System.IO.File.SetAttributes(modelFullName, System.IO.FileAttributes.Normal)
            End If
        Catch e As Exception
            errorhandler(e)
        Finally
            logEnd(10)
        End Try
    End Sub

    Private Sub makeFileReadonly(modelFullName As String)
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)
        Try
            ' Setting ReadOnly likewise replaces the whole set and leaves only ReadOnly; a file
            ' that is already read-only is not touched.
            If ((System.IO.File.GetAttributes(modelFullName) And System.IO.FileAttributes.ReadOnly) <> System.IO.FileAttributes.ReadOnly) Then
                System.IO.File.SetAttributes(modelFullName, System.IO.FileAttributes.ReadOnly)
            End If
        Catch e As Exception
            errorhandler(e)
        Finally
            logEnd(10)
        End Try
    End Sub

#Region "Post process after load helper functions"

    ''' <summary>
    ''' Postprocess after load
    ''' </summary>
    Private Function postProcess(docColl As IXPlmDocumentCollection, aLoadMode As LoadMode) As Boolean
        postProcess = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 5)

            ' Runs both detail passes on the same collection and ignores their results, so True
            ' means only that neither call threw.
            getFileDetailsBulk(docColl)
            getLocalVersions(docColl)

            postProcess = True
exit_function_ok:
exit_function_fails:
        Catch e As Exception
            errorhandler(e)
        Finally
            logEnd(5)
        End Try
    End Function

#End Region

End Module
