''' <summary>
''' Runs the three vault access commands (check-in, check-out and undo check-out) for the drawing
''' open in AutoCAD. Each function follows the same path. It tests the drawing against the vault,
''' connects, and wraps the drawing as a document through the AutoCAD connector. It then checks the
''' drawing's checked-out state and collects the documents to act on. Next it builds a head
''' parameter list from the transaction file, adds one child list per document, and sends the result
''' through the PDMP connector. Afterwards the open documents are reopened. The functions share the
''' global connectors, utilities and transaction file name, and end with False at the first failed
''' step.
''' </summary>
Module MAccess

    ''' <summary>
    ''' Check-in a file in selected vault
    ''' </summary>
    ''' <param name="pInputData">Parameter list data holding the files to be checked in</param>
    ''' <returns></returns>
    Public Function checkin(pInputData As CalroTec.IXPlmDocument) As Boolean

        ' Early exits jump to Finalize with GoTo, and leaving the Try that way still runs the
        ' Finally block, so logEnd pairs with logStart on every path. Exceptions are logged and
        ' rethrown rather than turned into False.
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)

            Dim docs As CalroTec.IXPlmDocumentCollection = Nothing
            Dim currentDocForActiveWindow As Object
            Dim activeFile As CalroTec.IXPlmDocument = Nothing
            Dim isAutoCADCheckedOut As Boolean

            'check active document
            currentDocForActiveWindow = autoCADConnector.GetActiveDocument()

            ' A drawing outside the vault skips the whole body, and the function returns True
            ' without any vault call.
            If isDocumentInVault(currentDocForActiveWindow) Then

                ' The connection must exist before any document work; if it fails, the function
                ' returns False.
                If connect("") = False Then
                    checkin = False
                    GoTo Finalize
                End If

                'get document details
                If currentDocForActiveWindow Is Nothing = False Then
                    ' Wraps the AutoCAD drawing as a PDMP document so that its checked-out state
                    ' can be queried; a Nothing result ends with False.
                    activeFile = autoCADConnector.CreateDocument(currentDocForActiveWindow, 1)

                    If activeFile Is Nothing Then
                        checkin = False
                        GoTo Finalize
                    End If

                    ' Check-in needs the file to be checked out already; if it is not, the
                    ' function returns False and sends nothing.
                    If isCheckedOut(activeFile, isAutoCADCheckedOut) = False Then
                        checkin = False
                        GoTo Finalize
                    End If

                    ' Save is the only step here that can fill docs, through its third argument.
                    ' When pInputData is given, docs stays Nothing, the request below is skipped
                    ' and True is returned.
                    If pInputData Is Nothing Then
                        'get model details of this document
                        If save(currentDocForActiveWindow, Nothing, docs) = False Then
                            checkin = False
                            GoTo Finalize
                        End If
                    End If

                    'check if there is something to check-in
                    If docs Is Nothing = False Then

                        'build pdmp call
                        Dim doc As New CalroTec.CXPlmDocument
                        ' The checkinFiles head list describes the whole request. A Nothing result
                        ' means the transaction entry could not be built, so no partial request is
                        ' sent.
                        doc.ParameterList = utilities.GetXmlParameterList(transactionFile, "checkinFiles", Nothing)

                        If doc.ParameterList Is Nothing Then
                            checkin = False
                            GoTo Finalize
                        End If

                        log(3, "HEADDOCUMENT", doc)

                        ' Builds one checkinFile child per collected document from that document's
                        ' own fields. The head's Children collection is created on the first
                        ' child, and a single failing child aborts before anything reaches the
                        ' vault.
                        For Each document As CalroTec.IXPlmDocument In docs

                            Dim child As New CalroTec.CXPlmDocument
                            child.ParameterList = utilities.GetXmlParameterList(transactionFile, "checkinFile", document)

                            If child.ParameterList Is Nothing Then
                                checkin = False
                                GoTo Finalize
                            End If

                            log(3, "CHILDDOCUMENT", child)

                            If doc.Children Is Nothing Then doc.Children = New CalroTec.CXPlmDocumentCollection
                            doc.Children.Add(child)

                        Next

                        'check if there are files with view level to be opned to full level; for open files the view level 
                        ' cannot be modified
                        If FilterOpenDocuments(docs) = False Then GoTo Finalize

                        'get file details
                        If getFileDetailsBulk(docs) = False Then
                            ' This point is reached only after the open-document filter has
                            ' passed. A failed filter jumps out without assigning the result,
                            ' which leaves the default False.
                            checkin = False
                            GoTo Finalize
                        End If

                        'update model properties
                        If updateProperties(docs, True) = False Then
                            ' Properties are written for the collected documents before the
                            ' request is sent; if this fails, nothing is checked in.
                            checkin = False
                            GoTo Finalize
                        End If

                        'invoke PDMP function
                        Dim outDoc As CalroTec.IXPlmDocument = pdmpConnector.InvokeMethod(doc)
                        ' The reply is only logged, not inspected. A failed reopen afterwards
                        ' leaves the result at its default False even though the check-in request
                        ' has already been sent.
                        log(3, "OUTPUT", outDoc)

                        'reload files
                        If ReopenDocuments() = False Then GoTo Finalize

                    End If
                End If

            End If

            ' This is reached after a sent check-in, and also when the drawing is not in the vault
            ' or no documents were collected.
            checkin = True

        Catch ex As Exception
            log(2, ex)
            Throw
        Finally
            logEnd(2)
        End Try

' Every GoTo Finalize lands here after Finally has run, and the function returns the last value
' assigned to checkin, which is False on each of those paths.
Finalize:

    End Function

    ''' <summary>
    ''' Checkout a file from a vault 
    ''' </summary>
    ''' <param name="pInputData">Parameter list data holding the files to be checked out</param>
    ''' <returns></returns>
    Public Function checkout(pInputData As CalroTec.IXPlmDocument) As Boolean
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)

            Dim docs As CalroTec.IXPlmDocumentCollection = Nothing
            Dim currentDocForActiveWindow As Object
            Dim activeFile As CalroTec.IXPlmDocument

            Dim isAutoCADCheckedOut As Boolean

            'check active document
            If isDocumentInVault(Nothing) Then

                ' Unlike the other two commands, the vault test here receives Nothing instead of
                ' the active drawing. The drawing is fetched only after connecting, and a missing
                ' drawing returns False.
                If connect("") = False Then
                    checkout = False
                    GoTo Finalize
                End If

                currentDocForActiveWindow = autoCADConnector.GetActiveDocument()
                If currentDocForActiveWindow Is Nothing Then
                    checkout = False
                    GoTo Finalize
                End If

                activeFile = autoCADConnector.CreateDocument(currentDocForActiveWindow, 1)
                If activeFile Is Nothing Then
                    checkout = False
                    GoTo Finalize
                End If


                ' Check-out is refused when the file is already checked out, the reverse of the
                ' test in checkin and undoCheckout.
                If isCheckedOut(activeFile, isAutoCADCheckedOut) Then
                    checkout = False
                    GoTo Finalize
                End If

                ' Without input data, the documents come from the current AutoCAD selection. With
                ' input data, docs stays Nothing and no request is made.
                If pInputData Is Nothing Then
                    'add activeFile to docs
                    docs = getSelectedModels_AutoCAD()
                End If

                'check if there is something to checkout
                If docs Is Nothing = False Then

                    'build pdmp call
                    Dim doc As New CalroTec.CXPlmDocument
                    doc.ParameterList = utilities.GetXmlParameterList(transactionFile, "checkoutFiles", Nothing)

                    If doc.ParameterList Is Nothing Then
                        checkout = False
                        GoTo Finalize
                    End If

                    log(3, "HEADDOCUMENT", doc)

                    For Each document As CalroTec.IXPlmDocument In docs

                        ' Every document must sit in a vault directory. The first one that does
                        ' not shows a message naming its ModelFullName, titled with message
                        ' PDMP0023, and stops the whole check-out before the request is sent.
                        If isVaultDocument(document) = False Then
                            MsgBox("Can't process over file " & document.ParameterList.FieldCollection.getItemByName2("ModelFullName") & " because it's not saved in a vault directory.", , utilities.GetMessage("PDMP0023"))
                            checkout = False
                            GoTo Finalize
                        End If

                        Dim child As New CalroTec.CXPlmDocument
                        child.ParameterList = utilities.GetXmlParameterList(transactionFile, "checkoutFile", document)

                        If child.ParameterList Is Nothing Then
                            checkout = False
                            GoTo Finalize
                        End If

                        log(3, "CHILDDOCUMENT", child)
                        log(3, "ConnectorDocument", document)

                        If doc.Children Is Nothing Then doc.Children = New CalroTec.CXPlmDocumentCollection
                        doc.Children.Add(child)

                    Next

                    Dim allModels As CalroTec.IXPlmDocumentCollection = Nothing
                    ' traverse collects the models reachable from the active drawing. The
                    ' open-document filter below works on this full set rather than only on the
                    ' selected files, and an empty set counts as failure.
                    If traverse(currentDocForActiveWindow, allModels) = False Then
                        checkout = False
                        GoTo Finalize
                    End If

                    If allModels Is Nothing = True Then
                        checkout = False
                        GoTo Finalize
                    End If

                    'check if there are files with view level to be opned to full level; for open files the view level 
                    ' cannot be modified
                    If FilterOpenDocuments(allModels) = False Then GoTo Finalize

                    'invoke PDMP function
                    Dim outDoc As CalroTec.IXPlmDocument = pdmpConnector.InvokeMethod(doc)
                    ' As in checkin, the reply is only logged before the drawings are reopened.
                    log(3, "OUTPUT", outDoc)

                    'reload files
                    If ReopenDocuments() = False Then GoTo Finalize

                End If

            End If

            ' This is reached after a sent check-out, and also when the vault test fails or no
            ' documents were collected.
            checkout = True

        Catch ex As Exception
            log(2, ex)
            Throw
        Finally
            logEnd(2)
        End Try

' Each GoTo lands here with checkout False, either assigned or left at its default.
Finalize:

    End Function

    ''' <summary>
    ''' Undo check-out performed on selected files
    ''' </summary>
    ''' <param name="pInputData">Parameter list data holding the files to be undo check-out</param>
    ''' <returns></returns>
    Public Function undoCheckout(pInputData As CalroTec.IXPlmDocument) As Boolean
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)

            Dim docs As CalroTec.IXPlmDocumentCollection = Nothing
            Dim currentDocForActiveWindow As Object
            Dim activeFile As CalroTec.IXPlmDocument

            Dim isAutoCADCheckedOut As Boolean

            'check active document
            currentDocForActiveWindow = autoCADConnector.GetActiveDocument()

            ' Unlike checkout, the vault test here receives the active drawing itself.
            If isDocumentInVault(currentDocForActiveWindow) Then

                If connect("") = False Then
                    undoCheckout = False
                    GoTo Finalize
                End If

                activeFile = autoCADConnector.CreateDocument(currentDocForActiveWindow, 1)
                If activeFile Is Nothing Then
                    undoCheckout = False
                    GoTo Finalize
                End If

                ' Undo needs the file to be checked out. The active drawing is then saved before
                ' the request is built.
                If isCheckedOut(activeFile, isAutoCADCheckedOut) = False Then
                    undoCheckout = False
                    GoTo Finalize
                End If

                'first save the model
                autoCADConnector.Save(currentDocForActiveWindow)

                ' As in checkout, only the AutoCAD selection fills docs; with input data given,
                ' nothing is requested and True is returned.
                If pInputData Is Nothing Then
                    'add activeFile to docs
                    docs = getSelectedModels_AutoCAD()
                End If

                'check if there is something to undo check-out
                If docs Is Nothing = False Then

                    'build pdmp call
                    Dim doc As New CalroTec.CXPlmDocument
                    ' The undoCheckoutFiles head gets one undoCheckoutFile child per document,
                    ' assembled the same way as in checkin; a Nothing list at either level aborts
                    ' before the request.
                    doc.ParameterList = utilities.GetXmlParameterList(transactionFile, "undoCheckoutFiles", Nothing)

                    If doc.ParameterList Is Nothing Then
                        undoCheckout = False
                        GoTo Finalize
                    End If

                    log(3, "HEADDOCUMENT", doc)

                    For Each document As CalroTec.IXPlmDocument In docs

                        Dim child As New CalroTec.CXPlmDocument
                        child.ParameterList = utilities.GetXmlParameterList(transactionFile, "undoCheckoutFile", document)

                        If child.ParameterList Is Nothing Then
                            undoCheckout = False
                            GoTo Finalize
                        End If

                        log(3, "CHILDDOCUMENT", child)

                        If doc.Children Is Nothing Then doc.Children = New CalroTec.CXPlmDocumentCollection
                        doc.Children.Add(child)

                    Next

                    'check if there are files with view level to be opned to full level; for open files the view level 
                    ' cannot be modified
                    If FilterOpenDocuments() = False Then GoTo Finalize

                    'invoke PDMP function
                    Dim outDoc As CalroTec.IXPlmDocument = pdmpConnector.InvokeMethod(doc)
                    ' The reply's first child may carry the table Euflf_GetUndoLocked, whose rows
                    ' are the undo-locked files. Only when that table has rows is the local cache
                    ' cleared and are the drawings reopened.
                    log(3, "OUTPUT", outDoc)

                    'check output
                    Dim outFieldTable As CalroTec.ITable = outDoc.Children(1).ParameterList.TableCollection.getItemByName("Euflf_GetUndoLocked")

                    ' docs is reused here: the selection collected above is dropped and replaced
                    ' by one document per returned row.
                    docs = Nothing
                    If outFieldTable Is Nothing = False AndAlso outFieldTable.FieldCollectionTable.Count > 0 Then
                        'collect undo locked files
                        Dim changedFile As CalroTec.IXPlmDocument
                        ' Each row becomes a bare document whose new parameter list holds only
                        ' that row's fields. The cache request below is therefore built from the
                        ' returned rows, not from the original selection.
                        For Each fieldCollection As CalroTec.IFieldCollection In outFieldTable.FieldCollectionTable
                            Dim changedPath As String = fieldCollection.getItemByName2("ModelFullName").ToLower()
                            changedFile = New CalroTec.CXPlmDocument

                            changedFile.ParameterList = New CalroTec.CParameterList

                            changedFile.ParameterList.FieldCollection.Add2(fieldCollection)
                            'write in the file collection

                            If docs Is Nothing Then docs = New CalroTec.CXPlmDocumentCollection
                            docs.Add(changedFile)
                        Next

                        'removes also undo locked files from workspace
                        Dim locale As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
                        ' A getFilesInLocalCache head receives one getFileInLocalCache child per
                        ' undo-locked file. The reply to this request is not read; only the reopen
                        ' result decides whether the function goes on to return True.
                        locale.ParameterList = utilities.GetXmlParameterList(transactionFile, "getFilesInLocalCache", Nothing)

                        For Each documentCached As CalroTec.IXPlmDocument In docs
                            Dim documentInCache As New CalroTec.CXPlmDocument
                            Dim cacheParameters As CalroTec.IParameterList = utilities.GetXmlParameterList(transactionFile, "getFileInLocalCache", documentCached)
                            documentInCache.ParameterList = cacheParameters

                            If locale.Children Is Nothing Then locale.Children = New CalroTec.CXPlmDocumentCollection
                            locale.Children.Add(documentInCache)
                        Next

                        'just remove it from cache
                        pdmpConnector.InvokeMethod(locale)

                        'reopen but before that check document view mode level
                        If ReopenDocuments() = False Then GoTo Finalize

                        log(3, "model was complete reloaded")
                        log(3, "workspace was updated")
                    Else
                        ' With no table or no rows, the undo request has still been sent, but the
                        ' cache and the open drawings are left alone and True is returned.
                        log(3, "no undo was executed")
                    End If

                End If
            End If

            ' This is also reached when the drawing is not in the vault or no documents were
            ' selected.
            undoCheckout = True

        Catch ex As Exception
            log(2, ex)
            Throw
        Finally
            logEnd(2)
        End Try

' Each GoTo lands here with undoCheckout False, either assigned or left at its default.
Finalize:

    End Function


End Module
