''' <summary>
''' Exposes the add-in's commands as public functions that each take an input and an output
''' parameter list and return a Boolean success flag. Most menu handlers follow the same sequence:
''' initApplication, logStart, MUtilities.connect, then a call into a helper module such as MAccess,
''' MSave, MLoad, MProperties, MHistory or MState. Errors go to errorhandler, and logEnd runs in
''' Finally. Several drawing commands read the model's full name from the sde session attribute
''' instead of from pInput. For conversion, one command per selected row is sent to sde naming
''' convert_doer as the callback; convert_doer records failures in a global error source that
''' convert_exProcToInproc then copies into pOutput.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CMainModule

    'Get the addin info
    Public Function info(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        ' Stays False if initApplication fails or the dialog throws; True means only that the
        ' about dialog was created and shown.
        Dim retVal As Boolean = False
        Try
            ' A False from initApplication ends the call at once; Exit Function returns the
            ' function's own default of False, and the Finally block still writes logEnd even
            ' though logStart was never reached. The same early-exit pattern recurs in most
            ' handlers below.
            If Not initApplication() Then
                Exit Function
            End If
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

            ' The dialog gets app as its argument; nothing from pInput or pOutput is read or
            ' written.
            Dim dlg As New XPlmComDialogs.CXPlmAboutDlg
            dlg.Show(app)

            ' Reached only if showing the dialog returned without throwing.
            retVal = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    'Connect to PDMP
    Public Function connect(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            If Not initApplication() Then
                Exit Function
            End If

            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

            ' Passing Nothing connects without naming a model; convert_doer is the one caller here
            ' that passes a model path instead. The connect result is returned unchanged.
            retVal = MUtilities.connect(Nothing)
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    'Disconnect from PDMP
    Public Function disconnect(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            If Not initApplication() Then
                Exit Function
            End If

            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

            ' The disconnect result becomes the method's result, but initApplication must succeed
            ' first, so a failed init reports False without disconnecting.
            retVal = MUtilities.disconnect()

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function


    '###########################################
    'File menu
    '###########################################

    'Open corresponding file in PDMP
    Public Function openPDMPVault(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        ' Starts False, so every early return below, and a missing vault directory, report
        ' False.
        Dim retVal As Boolean = False
        Try
            If Not initApplication() Then
                Return retVal
            End If
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

            ' A failed connect ends the call with False before the vault directory is even looked
            ' at.
            If Not MUtilities.connect(Nothing) Then
                Return retVal
            End If

            ' Every later step, the selection lookup included, sits inside this existence check,
            ' so nothing is launched without the directory.
            If System.IO.Directory.Exists(LocalVaultDir) Then
                '<VaultName>\.
                Dim fullname As String = LocalVaultDir & "\."

                ' The selection is examined only when pInput carries more than one field; AndAlso
                ' stops at a Nothing pInput or FieldCollection, and in those cases Explorer opens
                ' on the vault-directory default.
                If Not pInput Is Nothing AndAlso pInput.FieldCollection IsNot Nothing AndAlso pInput.FieldCollection.Count > 1 Then
                    ' The dispatch value of the selected item is turned into a base directory;
                    ' Nothing means the selection could not be resolved, which shows an error box
                    ' and returns False without opening Explorer.
                    Dim currentPath As String = MUtilities.getBaseDirectoryFromDispachPointer(pInput.FieldCollection.getItemByName("ModelSelItemDispatch").Value)
                    If currentPath Is Nothing Then
                        MUtilities.messageboxhandler(app.GetMessage("SDE0713"), app.GetMessage("SDE0709"), MsgBoxStyle.Critical)
                        Return retVal
                    End If

                    ' The document's ModelFullName replaces the default only when it is non-empty
                    ' and the file exists; either failure is just logged, and Explorer still opens
                    ' on the vault directory.
                    Dim doc As CalroTec.IXPlmDocument = getSelectedDocument(pInput, currentPath)
                    If Not doc Is Nothing Then
                        Dim ModelFullName As String = doc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                        If Not String.IsNullOrEmpty(ModelFullName) Then
                            If utilities.FileExist2(ModelFullName) Then
                                log(System.Reflection.MethodBase.GetCurrentMethod(), 2, "Open PDMP Vault for file " & ModelFullName)
                                fullname = ModelFullName
                            Else
                                log(System.Reflection.MethodBase.GetCurrentMethod(), 2, "Open PDMP Vault fails since file " & ModelFullName & " does not exist")
                            End If
                        Else
                            log(System.Reflection.MethodBase.GetCurrentMethod(), 2, "Open PDMP Vault fails since ModelFullName is NOTHING")
                        End If
                        doc = Nothing
                    End If

                End If
                ' Explorer's /select switch opens the folder holding fullname with that entry
                ' highlighted, and the quotes keep a path with spaces as one argument, e.g.
                ' explorer /select,"C:\V\a\p.pkg". Shell does not wait for Explorer, so True
                ' follows as soon as it is launched.
                Shell("explorer /select,""" & fullname & """", AppWinStyle.NormalFocus)
                retVal = True
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    'Open PDMP search UI
    Public Function openPdmpToolForSearching(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            If Not initApplication() Then
                Exit Function
            End If

            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

            ' Connect must succeed before any of the search fallbacks is tried; otherwise the
            ' default False is returned.
            If Not MUtilities.connect(Nothing) Then
                Exit Function
            End If

            ' show the search UI
            If Not ShowPDMPSearchUI() Then

                ' Fallbacks run in order: the built-in search UI first, then, when that returns
                ' False, this property decides. An empty PDMPPathToSearchTool leads to the
                ' showSearchTool datacard transaction, and a non-empty one leads to launching the
                ' named executable.
                Dim searchToolFullName As String = app.GetProperty("PDMPPathToSearchTool")
                If String.IsNullOrEmpty(searchToolFullName) Then

                    ' try to open with the datacard
                    Dim card As New CalroTec.CXPlmDocument
                    ' The card's parameter list comes from the showSearchTool entry of the global
                    ' transaction file, and pdmpConnector receives the whole card; retVal becomes
                    ' True without reading any result from InvokeMethod.
                    card.ParameterList = utilities.GetXmlParameterList(MGlobal.transactionFile, "showSearchTool", Nothing)
                    pdmpConnector.InvokeMethod(card)
                    retVal = True

                Else

                    ' A configured path that does not exist shows an error box and leaves the
                    ' result False; no other fallback is tried after that.
                    If Not My.Computer.FileSystem.FileExists(searchToolFullName) Then
                        MUtilities.messageboxhandler(app.GetMessage("SDE0726"), app.GetMessage("SDE0727"), MsgBoxStyle.Critical)
                    Else

                        ' start the search UI
                        Dim myProcess As New Process
                        myProcess.StartInfo.FileName = searchToolFullName
                        ' The arguments name the current vault, e.g. CurrentVaultName Main gives
                        ' /V:Main /HP.
                        myProcess.StartInfo.Arguments = String.Format("/V:{0} /HP", CurrentVaultName)
                        ' Start launches the tool and returns without waiting for it to exit.
                        myProcess.Start()
                        retVal = True

                    End If

                End If
            Else
                ' The search UI was shown; the showSearchTool and external tool fallbacks above
                ' return True too once they have started.
                retVal = True
            End If
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function


    '###########################################
    'Access menu
    '###########################################

    'Open corresponding file in PDMP drawing
    Public Function openPDMPVaultDrawing(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            If Not initApplication() Then
                Exit Function
            End If

            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

            If Not MUtilities.connect(Nothing) Then
                Exit Function
            End If

            '<VaultName>\.
            Dim fullname As String = LocalVaultDir & "\."
            log(System.Reflection.MethodBase.GetCurrentMethod(), 2, "SD: calling GetAttribute")
            ' The model name comes from the sde session attribute, not from pInput, which this
            ' method never reads.
            Dim modelFullName As String = sde.GetAttribute("1", "XPLM", ":MODELFULLNAME")
            ' An empty attribute keeps the vault-directory default. Unlike openPDMPVault, there is
            ' no check that the directory or file exists before Explorer is started, and True is
            ' returned once it has been launched.
            If Not String.IsNullOrEmpty(modelFullName) Then
                fullname = modelFullName
            End If

            Shell("explorer /select,""" & fullname & """", AppWinStyle.NormalFocus)
            retVal = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    'Check out model
    Public Function checkout(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            If Not initApplication() Then
                Exit Function
            End If

            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

            If Not MUtilities.connect(Nothing) Then
                Exit Function
            End If

            ' Unlike openPDMPVault, pInput and its ModelSelItemDispatch field are read here
            ' without Nothing checks; any exception from that lands in the Catch below, and the
            ' result stays False.
            Dim currentPath As String = MUtilities.getBaseDirectoryFromDispachPointer(pInput.FieldCollection.getItemByName("ModelSelItemDispatch").Value)
            If currentPath Is Nothing Then
                MUtilities.messageboxhandler(app.GetMessage("SDE0713"), app.GetMessage("R276"), MsgBoxStyle.Critical)
                Exit Function
            End If

            ' A Nothing object list skips the checkout and returns False with no message to the
            ' user.
            Dim selectedObjects As CalroTec.IXPlmDocumentCollection = getObjectList(pInput, currentPath)
            If Not selectedObjects Is Nothing Then
                ' A non-Nothing result from MAccess.checkout counts as success; the checkout alone
                ' makes the result True, whether or not the property refresh below runs.
                If Not MAccess.checkout(selectedObjects) Is Nothing Then

                    ' The property refresh is opt-in through a transaction setting whose default
                    ' is False. When it is on, the three MProperties calls run in this order on
                    ' the same collection, and then sde is told to rebuild the browser tree and
                    ' make the cursor interactive.
                    If MUtilities.getPropertyUpdateTransactionValue("AutomaticPropertyUpdateOnCheckOut", False) Then
                        MProperties.getFileDetailsBulk(selectedObjects)
                        MProperties.getLocalVersions(selectedObjects)
                        MProperties.updatePropertiesDoer(selectedObjects, False)

                        ' reload the properties on the model
                        sde.SendCommand("(g-browser::rebuild-browser-tree ""parcel-gbrowser"" )")
                        sde.SendCommand("(frame2::set-cursor-interactive)")
                    End If

                    retVal = True
                End If
                selectedObjects = Nothing
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    'Check out drawing on model level
    Public Function checkoutDrawing(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterLisT) As Boolean

        Dim retVal As Boolean = False
        ' Records whether the model file ended up checked out; the Finally block uses it both to
        ' pick the closing message and as the result.
        Dim drawingCheckedOut As Boolean = False
        Try
            If Not initApplication() Then
                Exit Function
            End If
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            If Not MUtilities.connect(Nothing) Then
                Exit Function
            End If
            log(System.Reflection.MethodBase.GetCurrentMethod(), 2, "SD: calling GetAttribute")
            ' An empty attribute skips all work, so drawingCheckedOut stays False and the failure
            ' message follows in Finally.
            Dim strModelFullName As String = sde.GetAttribute("1", "XPLM", ":MODELFULLNAME")

            If Not String.IsNullOrEmpty(strModelFullName) Then
                ' GetPathByFullname yielding Nothing shows an error box, and Exit Function leaves;
                ' Finally still adds the closing failure message afterwards.
                Dim strModelPath As String = utilities.GetPathByFullname(strModelFullName)
                If strModelPath Is Nothing Then
                    MUtilities.messageboxhandler(app.GetMessage("SDE0713"), app.GetMessage("SDE0016"), MsgBoxStyle.Critical)
                    Exit Function
                End If

                ' A drawing that is already reserved in the current vault is refused before any
                ' checkout is attempted.
                If MUtilities.isDrawingReservedInCurrentVault() Then
                    MUtilities.messageboxhandler(app.GetMessage("SDE0268"), app.GetMessage("SDE0016"), MsgBoxStyle.Critical)
                    Exit Function
                End If

                ' The object list is built from pInput's fields and the model path and includes
                ' the drawing; MAccess.checkout's result goes with strModelFullName to
                ' objectWasCheckedOut, whose Boolean alone decides success.
                drawingCheckedOut = MAccess.objectWasCheckedOut(MAccess.checkout(MTraverseUtilities.getObjectListWithDrawing(pInput.FieldCollection, strModelPath)), strModelFullName)
            End If
        Catch ex As Exception
            errorhandler(ex)

        Finally
            ' Finally runs on every path, including a failed init or connect, both early exits and
            ' any exception, so the user always sees exactly one of these two messages. Only
            ' success clears the annotation read-only flag in sde.
            If drawingCheckedOut = True Then
                sde.SendCommand("(xplm::set-anno-readonly-flag nil)")
                MUtilities.messageboxhandler(app.GetMessage("SDE0714"), app.GetMessage("SDE0216"), MsgBoxStyle.Information)
            Else
                MUtilities.messageboxhandler(app.GetMessage("SDE0715"), app.GetMessage("SDE0216"), MsgBoxStyle.Information)
            End If

            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            ' On the Exit Function paths the function returns its own default of False, not this
            ' value. That matches, because drawingCheckedOut is also False there.
            retVal = drawingCheckedOut
        End Try
        Return retVal
    End Function


    'Check in model
    Public Function checkin(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            If Not initApplication() Then
                Exit Function
            End If

            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

            If Not MUtilities.connect(Nothing) Then
                Exit Function
            End If

            ' A save in CheckIn3D mode is the whole check-in, and its Boolean is returned as is.
            retVal = MSave.save(pInput, SaveMode.CheckIn3D)
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    'Check in drawing
    Public Function checkinDrawing(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterLisT) As Boolean
        Dim retVal As Boolean = False
        Try
            If Not initApplication() Then
                Exit Function
            End If

            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

            ' After connecting, the drawing must be reserved in the current vault. Only then are
            ' model and drawing saved together, and the annotation read-only flag is set again
            ' only when the save returned True and a second reservation query shows the drawing is
            ' no longer reserved. And does not short-circuit, so that second query runs even after
            ' a failed save.
            If Not MUtilities.connect(Nothing) Then
                Exit Function
            End If

            ' is the drawing reserved?
            If isDrawingReservedInCurrentVault() Then
                ' yes .... check-in model and drawing
                retVal = MSave.save(pInput, SaveMode.CheckInDrawingAnd3D)
                ' Check-In was successful? Then Unreserve anno
                If retVal = True And isDrawingReservedInCurrentVault() = False Then sde.SendCommand("(xplm::set-anno-readonly-flag t)")

            Else
                ' Drawing not checked-out from active vault (e.g. originally created in this vault or removed via "Execute command without tracking")
                MUtilities.messageboxhandler(app.GetMessage("SDE0259"), app.GetMessage("SDE0005"), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    'Undo check out model
    Public Function undoCheckout(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            If Not initApplication() Then
                Exit Function
            End If

            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

            If Not MUtilities.connect(Nothing) Then
                Exit Function
            End If

            ' pInput and its field are read without Nothing checks, as in checkout.
            Dim currentPath As String = MUtilities.getBaseDirectoryFromDispachPointer(pInput.FieldCollection.getItemByName("ModelSelItemDispatch").Value)
            If currentPath Is Nothing Then
                MUtilities.messageboxhandler(app.GetMessage("SDE0713"), app.GetMessage("SDE0707"), MsgBoxStyle.Critical)
                Exit Function
            End If

            ' getSelectedDocuments is called with False as its third argument; a Nothing list ends
            ' the call with False and no message.
            Dim selectedDocuments As CalroTec.IXPlmDocumentCollection = getSelectedDocuments(pInput, currentPath, False)
            If Not selectedDocuments Is Nothing Then
                ' undoCheckOut yields a document or Nothing, and only a document leads to the
                ' reload. The reload's result becomes the method's result, so a successful undo
                ' followed by a failed reload reports False.
                Dim doc As CalroTec.IXPlmDocument = MAccess.undoCheckOut(selectedDocuments)
                If Not doc Is Nothing Then
                    retVal = MLoad.reload(selectedDocuments, currentPath, doc)
                End If
                selectedDocuments = Nothing
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    'Undo check out drawing
    Public Function undoCheckoutDrawing(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            If Not initApplication() Then
                Exit Function
            End If
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            If Not MUtilities.connect(Nothing) Then
                Exit Function
            End If
            log(System.Reflection.MethodBase.GetCurrentMethod(), 2, "SD: calling GetAttribute")
            ' As in checkoutDrawing, the model comes from the sde attribute; an empty value
            ' returns False without any message.
            Dim ModelFullname As String = sde.GetAttribute("1", "XPLM", ":MODELFULLNAME")

            If Not String.IsNullOrEmpty(ModelFullname) Then
                Dim currentPath As String = utilities.GetPathByFullname(ModelFullname)
                If currentPath Is Nothing Then
                    MUtilities.messageboxhandler(app.GetMessage("SDE0713"), app.GetMessage("SDE0707"), MsgBoxStyle.Critical)
                    Exit Function
                End If
                If MUtilities.isDrawingReservedInCurrentVault() Then
                    ' The collection comes from traversing both drawing and model from pInput's
                    ' fields. It then follows the same undo-and-reload sequence as undoCheckout.
                    Dim listOfSelectedDocuments As CalroTec.IXPlmDocumentCollection = MTraverseUtilities.TraverseDrawingAndModel(pInput.FieldCollection, False, currentPath)
                    If Not listOfSelectedDocuments Is Nothing Then
                        Dim doc As CalroTec.IXPlmDocument = MAccess.undoCheckOut(listOfSelectedDocuments)
                        If Not doc Is Nothing Then
                            retVal = MLoad.reload(listOfSelectedDocuments, currentPath, doc)
                        End If
                        listOfSelectedDocuments = Nothing
                    End If
                Else
                    'SD drawing does not correspond to PDMP vault
                    MUtilities.messageboxhandler(app.GetMessage("SDE0259"), app.GetMessage("SDE0707"), MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    'Update properties
    Public Function updateProperties(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            If Not initApplication() Then
                Exit Function
            End If

            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

            If Not MUtilities.connect(Nothing) Then
                Exit Function
            End If

            ' The second argument is read from a transaction setting with default False and says
            ' whether changed properties should mark the object modified; the update's result is
            ' returned.
            retVal = MProperties.updateProperties(pInput, MUtilities.getPropertyUpdateTransactionValue("SetObjectModifiedWhenChangedPropertiesOnUpdateProperties", False))
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    Public Function updateTitleBlock(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            If Not initApplication() Then
                Exit Function
            End If

            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

            If Not MUtilities.connect(Nothing) Then
                Exit Function
            End If

            ' The title block refresh takes nothing from pInput, and its result is the method's
            ' result.
            retVal = MProperties.updateTitleBlock()
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    'Show data card
    Public Function showDataCard(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            If Not initApplication() Then
                Exit Function
            End If

            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

            If Not MUtilities.connect(Nothing) Then
                Exit Function
            End If

            ' The data card is driven entirely by pInput, and its result is returned unchanged.
            retVal = MProperties.showProperties(pInput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    'Show data card drawing 
    Public Function showDataCardDrawing(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            If Not initApplication() Then
                Exit Function
            End If
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            If Not MUtilities.connect(Nothing) Then
                Exit Function
            End If
            log(System.Reflection.MethodBase.GetCurrentMethod(), 2, "SD: calling GetAttribute")
            ' The model is again taken from the sde attribute; an empty value is only logged and
            ' returns False.
            Dim modelFullName As String = sde.GetAttribute("1", "XPLM", ":MODELFULLNAME")
            If Not String.IsNullOrEmpty(modelFullName) Then
                ' A minimal document holding just a ModelFullName field is built so ShowDataCard
                ' can be given the model shown in the session. No result of ShowDataCard is read;
                ' the title block refresh afterwards supplies the return value.
                Dim doc As New CalroTec.CXPlmDocumentClass()
                Dim params As CalroTec.IParameterList = New CalroTec.CParameterListClass()
                Dim prop As CalroTec.IField = New CalroTec.CFieldClass()
                prop.Name = "ModelFullName"
                prop.Value = modelFullName
                params.FieldCollection.Add(prop)
                doc.ParameterList = params
                MProperties.ShowDataCard(doc)
                retVal = MProperties.updateTitleBlock()
            Else
                log(System.Reflection.MethodBase.GetCurrentMethod(), 2, "Show Data Card fails, because there is no ModelFullName")
            End If
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    '###########################################
    'History menu
    '###########################################

    'Select this version
    Public Function replaceByVersion(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            If Not initApplication() Then
                Exit Function
            End If

            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

            If Not MUtilities.connect(Nothing) Then
                Exit Function
            End If

            ' replaceDrawingByVersion makes this same MHistory call; only the ReloadMode differs,
            ' Reload3D here and ReloadDrawing there.
            retVal = MHistory.replaceByVersion(pInput, ReloadMode.Reload3D)
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    'Select latest version
    Public Function replaceByLatestVersion(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            If Not initApplication() Then
                Exit Function
            End If

            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

            If Not MUtilities.connect(Nothing) Then
                Exit Function
            End If

            ' Pairs with replaceDrawingByLatestVersion in the same way, differing only in
            ' ReloadMode.
            retVal = MHistory.replaceByLatestVersion(pInput, ReloadMode.Reload3D)
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    'Select version of drawing
    Public Function replaceDrawingByVersion(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            If Not initApplication() Then
                Exit Function
            End If

            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

            If Not MUtilities.connect(Nothing) Then
                Exit Function
            End If

            ' Same MHistory.replaceByVersion call as replaceByVersion, with ReloadDrawing as the
            ' mode.
            retVal = MHistory.replaceByVersion(pInput, ReloadMode.ReloadDrawing)
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    'Select latest version of drawing
    Public Function replaceDrawingByLatestVersion(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            If Not initApplication() Then
                Exit Function
            End If

            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

            If Not MUtilities.connect(Nothing) Then
                Exit Function
            End If

            ' Same MHistory.replaceByLatestVersion call as replaceByLatestVersion, with
            ' ReloadDrawing as the mode.
            retVal = MHistory.replaceByLatestVersion(pInput, ReloadMode.ReloadDrawing)
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    'Change state
    Public Function changeState(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            If Not initApplication() Then
                Exit Function
            End If

            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

            If Not MUtilities.connect(Nothing) Then
                Exit Function
            End If

            ' A property update follows only a successful state change with the
            ' AutomaticPropertyUpdateOnChangeState setting on. The update's own result is ignored,
            ' so retVal reflects the state change alone.
            retVal = MState.changeState(pInput)
            If retVal AndAlso getPropertyUpdateTransactionValue("AutomaticPropertyUpdateOnChangeState", False) Then
                Dim updateModifiedAttribute As Boolean = getPropertyUpdateTransactionValue("SetObjectModifiedWhenChangedPropertiesOnChangeState", False)
                ' Without a FieldCollection, or without a ModelSelItemDispatch field, the drawing
                ' owners are updated from the fields, and FieldCollection may be Nothing there.
                ' Otherwise the selection is updated through updateProperties.
                If pInput.FieldCollection Is Nothing OrElse pInput.FieldCollection.getItemByName("ModelSelItemDispatch") Is Nothing Then
                    MProperties.updatePropertiesOfDrawingOwners(pInput.FieldCollection, updateModifiedAttribute)
                Else
                    MProperties.updateProperties(pInput, updateModifiedAttribute)
                End If
            End If
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function


    '###########################################
    'Convert Model
    '###########################################
    Public Function exProcToInProc(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        ' Unlike the menu commands, this one never connects; it forwards each selected row to the
        ' sde session as a command naming the MethodName callback. Finally releases the
        ' application on every path, including a failed initApplication.
        Dim retVal As Boolean = False

        Try
            If Not initApplication() Then
                Exit Function
            End If

            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

            ' Vault and MethodName are read once and repeated in the command for every row.
            Dim vault As String = pInput.FieldCollection.getItemByName2("Vault")
            Dim Method As String = pInput.FieldCollection.getItemByName2("MethodName")
            ' A missing table throws when the loop starts, which lands in the outer Catch before
            ' any command is sent and leaves the result False.
            Dim cmdDataTable As CalroTec.ITable = pInput.getTable("EdmCmdDataCollection")
            'Go thru all selected FolderId FileId ModelFullNames
            For Each rowFields As CalroTec.IFieldCollection In cmdDataTable.FieldCollectionTable
                Dim FileId As String = rowFields.getItemByName2("FileID")
                Dim FolderId As String = rowFields.getItemByName2("FolderID")
                Dim modelFullName As String = rowFields.getItemByName2("ModelFullName")
                ' Backslashes are doubled because the path goes inside a double-quoted string in
                ' the command text, where a backslash escapes the next character; C:\v\a.pkg
                ' becomes C:\\v\\a.pkg.
                modelFullName = modelFullName.Replace("\", "\\")

                ' The inner Try keeps one failing row from stopping the rest: the failure is
                ' logged and passed to errorhandler, and the loop continues. Such failures do not
                ' change the final True.
                Try
                    log(System.Reflection.MethodBase.GetCurrentMethod(), 2, "SD: calling SendCommand with xplm_executeFromPDMPClient. Parameter:")
                    log(System.Reflection.MethodBase.GetCurrentMethod(), 2, "SD: Method: " & Method & " FolderId: " & FolderId & "FileId: " & FileId & "Vault: " & vault & "ModelFullName: " & modelFullName)
                    ' The command names this add-in's script engine and passes Method as the
                    ' callback, along with folder id, file id, vault and model name as quoted
                    ' keyword arguments.
                    sde.SendCommand("(xplm::xplm_executeFromPDMPClient :ScriptEngineId ""TelviDex.CScriptEngine"" " & _
                                     ":ScriptEngineCallback " & """" & Method & """" & _
                                     " :Folder_id  " & """" & FolderId & """" & _
                                     " :File_id  " & """" & FileId & """" & _
                                     " :Vault  " & """" & vault & """" & _
                                     " :Model_full_name " & """" & modelFullName & """)")
                Catch ex As Exception
                    log(System.Reflection.MethodBase.GetCurrentMethod(), 1, "Error while sending command xplm_executeFromPDMPClient to SD")
                    errorhandler(ex)
                End Try

            Next
            log(System.Reflection.MethodBase.GetCurrentMethod(), 2, "SD: calling sd-raise-application")
            ' After all rows, the sde application is raised once; True means the commands were
            ' sent, not that the callbacks succeeded.
            sde.SendCommand("(oli::sd-raise-application)")

            retVal = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            releaseApplication()
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    Public Function loadFromPDMP(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            ' The two load entry points skip initApplication and connect. They only check that
            ' pInput and its FieldCollection exist, returning False otherwise, and leave the rest
            ' to MLoad.loadFromPDMP.
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            If pInput Is Nothing Then Exit Function
            Dim fieldCollection As CalroTec.IFieldCollection = pInput.FieldCollection
            If fieldCollection Is Nothing Then Exit Function
            retVal = MLoad.loadFromPDMP(fieldCollection, LoadPostAction.None)
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    Public Function editFromPDMP(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            If pInput Is Nothing Then Exit Function
            Dim fieldCollection As CalroTec.IFieldCollection = pInput.FieldCollection
            If fieldCollection Is Nothing Then Exit Function
            ' Same as loadFromPDMP except that LoadPostAction.Checkout is passed as the follow-up
            ' action.
            retVal = MLoad.loadFromPDMP(fieldCollection, LoadPostAction.Checkout)
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    Public Function convert(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        ' logStart runs before the Try, so it is the one call in this method that its own Catch
        ' does not cover.
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

        Try

            ' start convert
            retVal = convert_exProcToInproc(pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' Drives a batch conversion. It clears the global error source, sends one convert_doer command
    ''' per selected row together with the TargetFormat value, then copies any recorded messages
    ''' into pOutput's ErrorMessage field and either quits or raises the session.
    ''' </summary>
    Private Function convert_exProcToInproc(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        ' Starts True. A missing pInput or a failed initApplication returns False without
        ' logging and without releasing the application.
        Dim retVal As Boolean = True

        ' connect to PDMP
        If pInput Is Nothing OrElse Not initApplication() Then Return False

        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 2)
        Try
            ' Clearing first keeps messages from an earlier batch out of this batch's ErrorMessage
            ' output.
            resetErrorMessageInGlobalSource()

            ' The format is sent as :parameter1, and convert_doer reads its target format from a
            ' field named Parameter1.
            Dim targetFormat As String = pInput.FieldCollection.getItemByName2("TargetFormat")

            'Prepare new sub
            Dim Method As String = "convert_doer"

            'Go thru all selected ModelFullNames

            Dim cmdDataTable As CalroTec.ITable = pInput.getTable("EdmCmdDataCollection")
            For Each rowFields As CalroTec.IFieldCollection In cmdDataTable.FieldCollectionTable
                Dim ModelFullName As String = rowFields.getItemByName2("ModelFullName")
                ' Backslashes are doubled as in exProcToInProc; unlike there, a row whose send
                ' fails makes the overall result False.
                ModelFullName = ModelFullName.Replace("\", "\\")

                Try
                    log(System.Reflection.MethodBase.GetCurrentMethod(), 2, "SD: calling SendCommand with xplm_executeFromPDMPClient. Parameter:")
                    log(System.Reflection.MethodBase.GetCurrentMethod(), 2, "SD: Method: " & Method & " ModelFullName: " & ModelFullName)
                    sde.SendCommand("(xplm::xplm_executeFromPDMPClient :ScriptEngineId ""TelviDex.CScriptEngine"" " & _
                                        ":ScriptEngineCallback " & """" & Method & """" & _
                                        " :parameter1 " & """" & targetFormat & """" & _
                                        " :Model_full_name " & """" & ModelFullName & """)")
                Catch ex As Exception
                    log(System.Reflection.MethodBase.GetCurrentMethod(), 2, "Error while sending command xplm_executeFromPDMPClient to SD")
                    errorhandler(ex)
                    ' Any failed send marks the batch as failed, but later rows are still sent.
                    retVal = False
                End Try
            Next

            ' The messages read here are those recorded through setErrorMessageToGlobalSource, as
            ' convert_doer does for each model it fails to convert. A conversion failure is
            ' therefore reported even when every send succeeded.
            Dim errMessage As String = getErrorMessageFromGlobalSource()
            If Not String.IsNullOrEmpty(errMessage) Then
                ' An existing ErrorMessage field is extended rather than replaced: A plus new
                ' message B becomes A, a line break, then B. pOutput and its FieldCollection are
                ' used without checks, so they must exist whenever a message is present.
                Dim errField As CalroTec.IField = pOutput.FieldCollection.getItemByName("ErrorMessage")
                If (errField Is Nothing) Then
                    ' create new field
                    errField = New CalroTec.CField
                    errField.Name = "ErrorMessage"
                    errField.Value = errMessage
                    pOutput.FieldCollection.Add(errField)
                Else
                    ' copy error message to existing field
                    errField.Value = errField.StringValue & System.Environment.NewLine & errMessage
                End If
                retVal = False
            End If


            ' When the configuration asks to close, the sde session is quit and any error from
            ' Quit is ignored; otherwise the application window is raised.
            If MConvert.getCloseSolidDesigner() Then
                Try
                    sde.Quit()
                Catch ex As Exception

                End Try
            Else
                'raise Solid Designer
                log(System.Reflection.MethodBase.GetCurrentMethod(), 2, "SD: calling sd-raise-application")
                sde.SendCommand("(oli::sd-raise-application)")
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            'release application
            releaseApplication()
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 2)
        End Try
        Return retVal
    End Function


    Public Function convert_doer(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        ' disable error handler in this function to avoid many error message popups in case of multiple models go wrong during conversion
        Dim configuredErrorHandlerType As Integer = getErrorHandlerType()
        ' errorHandlerType is shared state. It is set to 1 for the duration of this call, and
        ' Finally restores the saved value, so the change does not outlive the call, even on the
        ' Exit Function paths.
        errorHandlerType = 1
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 5)

            If pInput Is Nothing Then Exit Function
            Dim fieldCollection As CalroTec.IFieldCollection = pInput.FieldCollection
            If fieldCollection Is Nothing Then Exit Function

            Dim modelFullName As String = fieldCollection.getItemByName2("ModelFullName")
            ' When a local vault directory is known and the model lies outside it, the current
            ' connection is dropped first. Connect is then always called with the model's path,
            ' and its result is not checked.
            If Not String.IsNullOrEmpty(LocalVaultDir) AndAlso Not isInLocalVault(modelFullName) Then
                MUtilities.disconnect()
            End If
            MUtilities.connect(modelFullName)

            Dim targetFormat As String = fieldCollection.getItemByName2("Parameter1")

            ' Both the model name and the target format must be non-empty; otherwise no conversion
            ' runs, retVal stays False, and the error message below is recorded.
            If Not String.IsNullOrEmpty(modelFullName) AndAlso Not String.IsNullOrEmpty(targetFormat) Then
                retVal = MConvert.convert(modelFullName, targetFormat)
            End If

            ' set error message in case of convert failure
            If Not retVal Then
                ' The recorded text is two looked-up messages placed around the model path and
                ' target format, ending with a period and a space; convert_exProcToInproc reads
                ' this source after its loop.
                setErrorMessageToGlobalSource(app.GetMessage("SDE0738") & " " & modelFullName & " " & app.GetMessage("SDE0739") & " " & targetFormat & ". ")
            End If
        Catch ex As Exception
            errorhandler(ex)
        Finally
            errorHandlerType = configuredErrorHandlerType
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 5)
        End Try
        Return retVal
    End Function

    Public Function postProcessAfterLoad(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            If Not initApplication() Then
                Exit Function
            End If

            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

            If pInput Is Nothing Then Exit Function
            ' Forward slashes become backslashes before the vault test, e.g. C:/w/x becomes
            ' C:\w\x; an empty value ends the call with False.
            Dim directoryName As String = pInput.FieldCollection.getItemByName2("OptionLoadDir").Replace("/", "\")
            If String.IsNullOrEmpty(directoryName) Then Exit Function
            ' Only a load directory inside a vault gets post-processing; any other directory
            ' returns False.
            If isDirectoryInAVault(directoryName) Then
                retVal = MLoad.postProcessAfterLoad(pInput)
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    Public Function SolidDesigner_Exit(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            ' The exit handler skips initApplication and just releases the application, returning
            ' that result.
            retVal = releaseApplication()
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    Public Function handleEvent(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            ' The event name is found as field EventName in the Events structure collection.
            ' Without it nothing is dispatched and False is returned, while pInput itself is used
            ' unchecked.
            Dim eventName As CalroTec.IField = pInput.getFieldFromStructureCollection("EventName", "Events")
            If Not eventName Is Nothing Then
                retVal = MEvent.HandleEvent(eventName.StringValue, pInput, pOutput)
            End If
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    Public Function SolidDesignerEvent_StartNotify(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            ' The start and exit notifications share MEvent.HandleEvent with handleEvent, passing
            ' a fixed event name instead of reading one from pInput.
            retVal = MEvent.HandleEvent("SolidDesignerEvent_StartNotify", pInput, pOutput)
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    Public Function SolidDesignerEvent_ExitNotify(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            ' Same routing as the start notification, with the exit event name.
            retVal = MEvent.HandleEvent("SolidDesignerEvent_ExitNotify", pInput, pOutput)
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    Public Function InitializeTitleblockTextReferenceTypes(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Dim retVal As Boolean = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            ' No init or connect happens here; the result comes straight from MProperties.
            retVal = MProperties.InitializeTitleblockTextReferenceTypes()
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        End Try
        Return retVal
    End Function

    '#######################################################################
    'No longer relevant methods
    '#######################################################################
#Region "NOT RELAVENT"

    ''' <summary>
    ''' Each method in this region returns True without touching pInput or pOutput, so the caller
    ''' sees success for every such hook.
    ''' </summary>
    Public Function OnMenu(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' CalroTec.cParameterList and CParameterList name the same type, since Visual Basic
    ''' identifiers ignore case.
    ''' </summary>
    Public Function OnCardButton(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnCardInput(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnCardListSrc(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function


    ''' <summary>
    ''' The install hook reports success and does nothing else.
    ''' </summary>
    Public Function OnInstallAddin(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' The OnPost hooks from here on all return True with no work done.
    ''' </summary>
    Public Function OnPostAdd(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPostAddFolder(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPostCopy(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPostCopyFolder(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPostDelete(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPostDeleteFolder(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPostGet(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPostLabel(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPostLabelAddItem(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPostLabelDelete(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPostLabelModify(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPostLock(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPostMove(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPostMoveFolder(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPostRename(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPostRenameFolder(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPostShare(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPostState(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPostUndoLock(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPostUnlock(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Every OnPre hook likewise returns True, so none of them reports a failure to its caller.
    ''' </summary>
    Public Function OnPreAdd(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPreAddFolder(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPreCopy(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPreCopyFolder(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPreDelete(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPreDeleteFolder(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPreGet(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPreLabel(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function

    Public Function OnPreLabelAddItem(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function
    Public Function OnPreLabelDelete(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function
    Public Function OnPreLabelModify(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function
    Public Function OnPreLock(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function
    Public Function OnPreMove(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function
    Public Function OnPreMoveFolder(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function
    Public Function OnPreRename(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function
    Public Function OnPreRenameFolder(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function
    Public Function OnPreShare(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function
    Public Function OnPreState(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function
    Public Function OnPreUndoLock(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function
    Public Function OnPreUnlock(ByRef pInput As CalroTec.cParameterList, ByRef pOutput As CalroTec.cParameterList) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' The serial number and task hooks also return True without any action.
    ''' </summary>
    Public Function OnSerialNo(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Return True
    End Function
    Public Function OnTaskDetail(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Return True
    End Function
    Public Function OnTaskLaunch(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Return True
    End Function
    Public Function OnTaskLaunchButton(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Return True
    End Function
    Public Function OnTaskRun(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Return True
    End Function
    Public Function OnTaskSetup(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Return True
    End Function
    Public Function OnTaskSetupButton(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The uninstall hook matches OnInstallAddin, returning True with no action.
    ''' </summary>
    Public Function OnUninstallAddin(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList) As Boolean
        Return True
    End Function

#End Region
End Class
