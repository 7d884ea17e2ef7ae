' Routes commands and CAD application events from a host framework to the vault connector modules,
' with one public Boolean function per entry point. Most command functions first call
' initApplication, then open a log scope, pick the target document (the RootDocument input field,
' else the active document), hand the work to a module such as MAccess, MSave, MHistory, MState or
' MProperties, and show g_sErrorMsg in a message box when it fails. Each overload taking
' CXPlmDocument reads that document's ParameterList, usually stores its child at index 1 as
' RootDocument, and calls the matching CParameterList overload. The event functions skip
' initialisation and pass a fixed or supplied event name to MEvent.HandleEvent. The functions
' share global state: g_sErrorMsg carries failure text back from the modules, and errorHandlerType
' is raised to 1 during the data-exchange calls, several of which set it back to 0 in Finally.
Imports CalroTec
Imports XPlmSolidEdgeConnector
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Reflection
Imports XPlmConnectorToolBox

''' <summary>
''' ComVisible(False) hides this class and its members from COM clients, whatever COM visibility the
''' rest of the assembly declares.
''' </summary>
<ComVisible(False)>
Public Class CMainModule
    ''' <summary>
    ''' Shows the about dialog with xplmApp as its owner. Both parameter lists are ignored, and the
    ''' result is True once Show returns without throwing.
    ''' </summary>
    Public Function info(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        Dim bRetVal As Boolean = False
        Try

            ' initApplication must succeed before anything touches xplmApp, xplmSolidEdge or the
            ' modules. On failure the command returns False at once, and the Finally block still
            ' runs logEnd because Return leaves through Finally.
            If initApplication() = False Then
                Return False
            End If

            ' logStart opens a log scope named after this method. The logEnd in Finally closes it
            ' on every way out of the Try, including early returns and exceptions.
            logStart(MethodBase.GetCurrentMethod(), 1)

            Dim aboutDlg As XPlmComDialogs.CXPlmAboutDlg
            aboutDlg = New XPlmComDialogs.CXPlmAboutDlg

            aboutDlg.Show(xplmApp)

            bRetVal = True

        Catch ex As Exception
            ' errorhandler receives any exception. bRetVal is set to True only as the last step,
            ' so an exception anywhere earlier makes the function return False.
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    ''' <summary>
    ''' Rebuilds the tree list view for the document that is active in the CAD application. The
    ''' input is not read.
    ''' </summary>
    Public Function refreshWorkspaceBrowser(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        Dim bRetVal As Boolean = False
        Try

            If initApplication() = False Then
                Return False
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)
            setDataTreeListView(xplmSolidEdge.GetActiveDocument())

            bRetVal = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    ''' <summary>
    ''' Opens the properties dialog for the target document through MProperties.showProperties.
    ''' </summary>
    Public Function showProperties(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        Dim bRetVal As Boolean = False
        Try

            If initApplication() = False Then
                Return False
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            ' The target document is the RootDocument field's value when the caller supplies that
            ' field; otherwise it is the active document from GetActiveDocument2. showDataCard,
            ' checkout, undoCheckout, the two replace commands and changeState pick their target
            ' the same way.
            Dim oRootDocument As IXPlmDocument = Nothing
            If pInput.FieldCollection.getItemByName("RootDocument") Is Nothing Then
                oRootDocument = xplmSolidEdge.GetActiveDocument2
            Else
                oRootDocument = pInput.FieldCollection.getItemByName("RootDocument").Value
            End If

            ' A failure counts only if g_sErrorMsg holds text. When MProperties.showProperties
            ' returns False with an empty message, the Else branch still sets True. Example: False
            ' with an empty message gives True and no box; False with a message shows it and gives
            ' False.
            If MProperties.showProperties(oRootDocument) = False AndAlso Not String.IsNullOrEmpty(g_sErrorMsg) Then
                messageboxhandler(g_sErrorMsg, , MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
            Else
                bRetVal = True
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal

    End Function

    '<summary>Callback function for Empower</summary>
    'INpag
    '- RootDocument, IXPlmDocument, input
    '
    'OUTPUT
    '
    '<returns>True on success, false on error</returns>
    Public Function showProperties(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        Dim bRetVal As Boolean = False

        Try

            If initApplication() = False Then
                Return False
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            ' Uses the document's ParameterList as the input and stores the child at index 1 under
            ' RootDocument through Update2. The CParameterList overload then targets that child
            ' instead of falling back to the active document.
            Dim oInputPl As CParameterList = pInput.ParameterList
            Dim oOutputPl As CParameterList = Nothing

            Dim rootDocumentField As CField = New CField
            rootDocumentField.Name = "RootDocument"
            rootDocumentField.Value = pInput.Children.Item(1)
            oInputPl.FieldCollection.Update2(rootDocumentField)

            ' Calls the CParameterList overload. The output list passed in is Nothing, so nothing
            ' is written back to pOutput.
            bRetVal = showProperties(oInputPl, oOutputPl)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function


    ''' <summary>
    ''' Connects to the vault through MUtilities.connect with no file argument and returns its
    ''' result unchanged.
    ''' </summary>
    Public Function connect(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        Dim bRetVal As Boolean = False
        Try

            If initApplication() = False Then
                Return False
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            bRetVal = MUtilities.connect()

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    ''' <summary>
    ''' Disconnects through MUtilities.disconnect and returns its result. Like connect, it reads
    ''' neither parameter list.
    ''' </summary>
    Public Function disconnect(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        Dim bRetVal As Boolean = False
        Try

            If initApplication() = False Then
                Return False
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            bRetVal = MUtilities.disconnect()

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function


    '<summary>Callback function for Empower</summary>
    'INPUT
    '- RootDocument, IXPlmDocument, input
    '
    'OUTPUT
    '
    '<returns>True on success, false on error</returns>
    Public Function openPDMPVault(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' bRetVal starts True here, unlike the other commands. The early exits for an
        ' initialisation failure, a model outside the vault or a failed connect therefore all
        ' report success, and only an exception that reaches errorhandler yields False.
        Dim bRetVal As Boolean = True
        Try
            Dim sFullname As String = String.Empty
            Dim iProcID As Integer = 0

            If initApplication() = False Then
                Return bRetVal
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            Dim oRootDocument As IXPlmDocument = Nothing
            If pInput.FieldCollection.getItemByName("RootDocument") Is Nothing Then
                oRootDocument = xplmSolidEdge.GetActiveDocument2
            Else
                oRootDocument = pInput.FieldCollection.getItemByName("RootDocument").Value
            End If

            ' With a target document, the file path comes from the ModelFullName field of its
            ' parameter list. Every later step uses that path.
            If Not oRootDocument Is Nothing Then
                sFullname = oRootDocument.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            Else
                Dim oView As Object = Nothing
                ' An exception from GetActiveDocument is swallowed and treated the same as having
                ' no open view.
                Try
                    oView = xplmSolidEdge.GetActiveDocument()
                Catch ex As Exception
                End Try
                ' The vault root is shown only when no view exists. If a view is open but no
                ' target document was resolved, nothing is opened, and the function still returns
                ' True.
                If oView Is Nothing Then
                    ' no document in SE open - open root folder of vault
                    MUtilities.connect()
                    ' The folder path is wrapped in quotes so spaces in LocalVaultDir stay one
                    ' Explorer argument. The process id is not used on this path.
                    iProcID = Shell("explorer /select,""" & LocalVaultDir & "\.""", vbNormalFocus)
                End If
                bRetVal = True
                Return bRetVal
            End If

            ' modelInVault filters out files outside the vault. Such a file is logged, and the
            ' function returns True without opening Explorer.
            If modelInVault(sFullname) = False Then
                log(2, "Open of (" & sFullname & ") from outside SW PDM")
                Return bRetVal
            End If

            ' Connecting with the file name happens before LocalVaultDir is read below, so the
            ' vault directory is only used after this connect succeeds.
            If MUtilities.connect(sFullname) = False Then
                log(2, "Connect(" & sFullname & ") fails")
                Return bRetVal
            End If

            'check if vault directory exists
            If Directory.Exists(LocalVaultDir) = True Then
                ' sPath defaults to the vault folder and is replaced by the model path only if
                ' that file exists, in which case Explorer selects the file. Example: a model
                ' whose local file was removed opens the vault folder instead, with a log entry
                ' naming the missing file.
                Dim sPath As String = LocalVaultDir & "\."
                If Not String.IsNullOrEmpty(sFullname) Then
                    If pUtilities.FileExist2(sFullname) = True Then
                        log(2, "Open PDMP Vault for file " & sFullname)
                        sPath = sFullname
                    Else
                        log(2, "Open PDMP Vault fails since file " & sFullname & " does not exist")
                    End If
                Else
                    log(2, "Open PDMP Vault ")
                End If

                ' Quotes keep a path with spaces as a single argument after /select. The process
                ' id that Shell returns is logged only at level 10.
                iProcID = Shell("explorer /select,""" & sPath & """", vbNormalFocus)
                log(10, "Shell proc id = " & iProcID.ToString)
            Else
                ' A missing vault directory is only logged. No window opens, and the result is
                ' still True.
                log(2, "LocalVaultDir: " & LocalVaultDir & " does not exist")
            End If

            bRetVal = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    '<summary>Callback function for Empower</summary>
    'INpag
    '- RootDocument, IXPlmDocument, input
    '
    'OUTPUT
    '
    '<returns>True on success, false on error</returns>
    Public Function openPDMPVault(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        Dim bRetVal As Boolean = False

        Try

            If initApplication() = False Then
                Return False
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            ' Same unwrapping as the other document overloads: the child at index 1 becomes
            ' RootDocument, and the parameter-list overload does the work.
            Dim oInputPl As CParameterList = pInput.ParameterList
            Dim oOutputPl As CParameterList = Nothing

            Dim rootDocumentField As CField = New CField
            rootDocumentField.Name = "RootDocument"
            rootDocumentField.Value = pInput.Children.Item(1)
            oInputPl.FieldCollection.Update2(rootDocumentField)

            bRetVal = openPDMPVault(oInputPl, oOutputPl)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    ''' <summary>
    ''' Opens a vault search for the user. The search itself is chosen in the branch below, after a
    ''' connect that takes no file argument.
    ''' </summary>
    Public Function openPdmpToolForSearching(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        Dim bRetVal As Boolean = False
        Try
            If initApplication() = False Then
                Return False
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            ' If connect fails, Exit Function returns the function's default value of False, and
            ' Finally still closes the log scope.
            If MUtilities.connect() = False Then
                Exit Function
            End If

            ' When the vault search UI cannot be shown, the connector's own search tool is opened
            ' instead, and its result is the command's result.
            If ShowPDMPSearchUI() Then
                bRetVal = True
            Else
                bRetVal = MUtilities.openPdmpToolForSearching(pInput, pOutput)
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function


    ''' <summary>
    ''' Passes the document's parameter list on unchanged. Unlike the other document overloads, this
    ''' one adds no RootDocument field, because the search does not act on a document.
    ''' </summary>
    Public Function openPdmpToolForSearching(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        Dim bRetVal As Boolean = False
        Try
            If initApplication() = False Then
                Return False
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            Dim oInputPl As CParameterList = pInput.ParameterList
            Dim oOutputPl As CParameterList = Nothing

            bRetVal = openPdmpToolForSearching(oInputPl, oOutputPl)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    '<summary>Callback function for Empower</summary>
    'INpag
    '- RootDocument, IXPlmDocument, input
    '
    'OUTPUT
    '
    '<returns>True on success, false on error</returns>
    Public Function checkout(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' Checks out the target document with MAccess.checkout, and that result is the command's
        ' result.
        Dim bRetVal As Boolean = False
        Try
            If initApplication() = False Then
                Return False
            End If
            logStart(MethodBase.GetCurrentMethod(), 1)

            Dim oRootDocument As IXPlmDocument = Nothing
            If pInput.FieldCollection.getItemByName("RootDocument") Is Nothing Then
                oRootDocument = xplmSolidEdge.GetActiveDocument2
            Else
                oRootDocument = pInput.FieldCollection.getItemByName("RootDocument").Value
            End If

            bRetVal = MAccess.checkout(oRootDocument)
            If bRetVal = False Then
                ' A box appears only when g_sErrorMsg has text. A failure without a message
                ' returns False silently.
                If Not String.IsNullOrEmpty(g_sErrorMsg) Then
                    messageboxhandler(g_sErrorMsg, , MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                End If
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    '<summary>Callback function for Empower</summary>
    'INpag
    '- RootDocument, IXPlmDocument, input
    '
    'OUTPUT
    '
    '<returns>True on success, false on error</returns>
    Public Function checkout(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        ' Stores the child at index 1 as RootDocument, then runs the parameter-list checkout.
        Dim bRetVal As Boolean = False

        Try

            If initApplication() = False Then
                Return False
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            Dim oInputPl As CParameterList = pInput.ParameterList
            Dim oOutputPl As CParameterList = Nothing

            Dim rootDocumentField As CField = New CField
            rootDocumentField.Name = "RootDocument"
            rootDocumentField.Value = pInput.Children.Item(1)
            oInputPl.FieldCollection.Update2(rootDocumentField)

            bRetVal = checkout(oInputPl, oOutputPl)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    '<summary>Callback function for Empower</summary>
    'INpag
    '- RootDocument, IXPlmDocument, input
    '
    'OUTPUT
    '
    '<returns>True on success, false on error</returns>
    Public Function checkin(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' Checks in by passing the whole input parameter list, with a second argument of 0, to
        ' MSave.save. The function does not read RootDocument itself; that is left to the save
        ' module.
        Dim bRetVal As Boolean = False
        Try
            If initApplication() = False Then
                Return False
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            Dim sMessage As String
            ' The localised PDMP0029 text is fetched before saving and is shown only when the save
            ' fails and leaves g_sErrorMsg empty. When the module supplies its own message, that
            ' message wins.
            sMessage = xplmApp.GetMessage("PDMP0029")

            bRetVal = MSave.save(pInput, 0)
            If bRetVal = False Then
                If String.IsNullOrEmpty(g_sErrorMsg) Then
                    messageboxhandler(sMessage, , MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                Else
                    messageboxhandler(g_sErrorMsg, , MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                End If
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    '<summary>Callback function for Empower</summary>
    'INpag
    '- RootDocument, IXPlmDocument, input
    '
    'OUTPUT
    '
    '<returns>True on success, false on error</returns>
    Public Function checkin(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        ' Unlike the other wrappers, this one builds a field collection before delegating.
        ' doTraverse is set to the text "false", RootDocument to the child at index 1, and
        ' Documents to the whole child collection. All three are merged into the parameter list
        ' with Update, so MSave.save receives every child and not just the first.
        Dim bRetVal As Boolean = False

        Try

            If initApplication() = False Then
                Return False
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)
            Dim sMessage As String
            sMessage = xplmApp.GetMessage("PDMP0029")


            Dim oInputPl As CParameterList = pInput.ParameterList
            Dim oOutputPl As CParameterList = Nothing

            Dim oFcInput As CFieldCollection = New CFieldCollection


            oFcInput.AddField("doTraverse", "false")

            oFcInput.AddField("RootDocument", pInput.Children.Item(1))
            oFcInput.AddField("Documents", pInput.Children)
            oInputPl.FieldCollection.Update(oFcInput)

            ' Delegates to the parameter-list checkin, which shows any failure message itself.
            bRetVal = checkin(oInputPl, oOutputPl)


        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    ''' <summary>
    ''' logStart runs before initApplication here, so the log scope opens even when initialisation
    ''' then fails and returns False.
    ''' </summary>
    Public Function undoCheckout(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        Dim bRetVal As Boolean = False
        Try
            logStart(MethodBase.GetCurrentMethod(), 1)

            If initApplication() = False Then
                Return False
            End If

            Dim oRootDocument As IXPlmDocument = Nothing
            If pInput.FieldCollection.getItemByName("RootDocument") Is Nothing Then
                oRootDocument = xplmSolidEdge.GetActiveDocument2
            Else
                oRootDocument = pInput.FieldCollection.getItemByName("RootDocument").Value
            End If

            ' A failed undo shows g_sErrorMsg when it has text, but the command still sets True
            ' afterwards. Only an initialisation failure or an exception gives False.
            If MAccess.undoCheckOut(oRootDocument) = False Then
                If Not String.IsNullOrEmpty(g_sErrorMsg) Then
                    messageboxhandler(g_sErrorMsg, , MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                End If
            End If

            bRetVal = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    '<summary>Callback function for Empower</summary>
    'INPUT
    '- RootDocument, IXPlmDocument, input
    '
    'OUTPUT
    '
    '<returns>True on success, false on error</returns>
    Public Function undoCheckout(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        ' Stores the child at index 1 as RootDocument and runs the parameter-list undoCheckout,
        ' which returns True even when the undo itself fails.
        Dim bRetVal As Boolean = False

        Try

            If initApplication() = False Then
                Return False
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            Dim oInputPl As CParameterList = pInput.ParameterList
            Dim oOutputPl As CParameterList = Nothing

            Dim rootDocumentField As CField = New CField
            rootDocumentField.Name = "RootDocument"
            rootDocumentField.Value = pInput.Children.Item(1)
            oInputPl.FieldCollection.Update2(rootDocumentField)

            bRetVal = undoCheckout(oInputPl, oOutputPl)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    '<summary>Callback function for Empower</summary>
    'INPUT
    'Events, dictionary
    '|-EventName, string, input/output
    '
    '<returns>True on success, false on error</returns>
    Public Function updateProperties(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' Gathers metadata for the active document into a new document built on pInput, then
        ' pushes it into every property grid page named in the EdgeBarPageIdentifier structure.
        Dim bRetVal As Boolean = False
        Try
            If initApplication() = False Then
                Return False
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)
            log(2, "", pInput)

            Dim bActiveDocument As Boolean = True
            ' The page structure is required. Without it a message box is shown, and Exit Function
            ' returns the default False before any metadata is read.
            If pInput.getStructure("EdgeBarPageIdentifier") Is Nothing Then
                messageboxhandler("EdgeBarPageIdentifier not set", , MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                Exit Function
            End If

            Dim oView As Object = xplmSolidEdge.GetActiveDocument()
            ' The new document gets pInput as its parameter list before GetMetaDataActiveDocument
            ' fills it, so the field and structure lookups below read the caller's input.
            Dim oRootDocument As IXPlmDocument = New CXPlmDocument
            oRootDocument.ParameterList = pInput
            ' When gathering metadata fails, the box shows g_sErrorMsg if it has text, otherwise
            ' the fixed "Update Properties fails". The function then returns False.
            If MAddin.GetMetaDataActiveDocument(oRootDocument, bActiveDocument) = False Then
                Dim sMsg As String = "Update Properties fails"
                If Not String.IsNullOrEmpty(g_sErrorMsg) Then
                    sMsg = g_sErrorMsg
                End If
                log(1, "MAddin.GetMetaDataActiveDocument() failed")
                messageboxhandler(sMsg, , MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                Exit Function
            End If

            Dim sAddin As String = "XPlmSolidEdgeAddin.XPlmAddIn"

            ' The add-in is looked up by its ProgID string. If it is not loaded, a box names the
            ' ProgID and the command returns False.
            Dim oAddinObj As Object = xplmSolidEdge.GetAddInObject(sAddin)
            If oAddinObj Is Nothing Then
                messageboxhandler(sAddin & " not found", , MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                Exit Function
            End If
            ' Object and SetDataPropertyGrid are resolved at run time on an Object variable. A
            ' wrong member name only fails when this line runs, and the exception goes to
            ' errorhandler.
            Dim oXPlmAddIn As Object = oAddinObj.Object
            If Not oXPlmAddIn Is Nothing Then
                Dim edgeBarField As CField
                ' Each field in the structure names one page. Example: fields EdgeBar_0 and
                ' EdgeBar_1 give two SetDataPropertyGrid calls with the same view and the same
                ' document.
                For Each edgeBarField In pInput.getStructure("EdgeBarPageIdentifier").FieldCollection
                    Dim sEdgeBarIdentifier As String = edgeBarField.StringValue
                    log(2, "SetDataProperty for EdgeBar=" & sEdgeBarIdentifier)
                    oXPlmAddIn.SetDataPropertyGrid(oView, sEdgeBarIdentifier, oRootDocument)
                Next edgeBarField
            End If

            bRetVal = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    '<summary>Callback function for Empower</summary>
    'INPUT
    'Events, dictionary
    '|-EventName, string, input/output
    '
    '<returns>True on success, false on error</returns>
    Public Function updateTitlebox(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' A more forgiving form of updateProperties. It updates only the page named by the
        ' EdgeBar_0 field, logs instead of failing when the structure is missing, and skips the
        ' grid when there is no identifier or the add-in is absent, still returning True.
        Dim bRetVal As Boolean = False
        Dim bActiveDocument As Boolean = True
        Dim sEdgeBarIdentifier As String = String.Empty

        Try
            logStart(MethodBase.GetCurrentMethod(), 1)
            If initApplication() = False Then
                Return False
            End If

            log(2, "Input= ", pInput)

            If pInput.getStructure("EdgeBarPageIdentifier") Is Nothing Then
                log(1, "EdgeBarPageIdentifier not set")
            Else
                sEdgeBarIdentifier = pInput.getStructure("EdgeBarPageIdentifier").FieldCollection.getItemByName2("EdgeBar_0")
            End If

            Dim oView As Object = Nothing
            oView = xplmSolidEdge.GetActiveDocument()
            Dim oRootDocument As IXPlmDocument = New CXPlmDocument
            oRootDocument.ParameterList = pInput

            ' A metadata failure stops the command only if g_sErrorMsg has text. With an empty
            ' message, execution continues to the grid update with whatever the document holds.
            If GetMetaDataActiveDocument(oRootDocument, bActiveDocument) = False Then
                If Not String.IsNullOrEmpty(g_sErrorMsg) Then
                    log(1, "MAddin.GetMetaDataActiveDocument() failed")
                    messageboxhandler(g_sErrorMsg, , MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                    Exit Function
                End If
            End If

            If Not String.IsNullOrEmpty(sEdgeBarIdentifier) Then
                Dim sAddin As String = "XPlmSolidEdgeAddin.XPlmAddIn"
                Dim oAddinObj As Object = xplmSolidEdge.GetAddInObject(sAddin)
                If Not oAddinObj Is Nothing Then
                    Dim oXPlmAddIn As Object = oAddinObj.Object
                    oXPlmAddIn.GetType()
                    oXPlmAddIn.SetDataPropertyGrid(oView, sEdgeBarIdentifier, oRootDocument)
                End If
            End If

            bRetVal = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    Public Function showDataCard(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' Opens the same properties dialog as showProperties through MProperties.showProperties,
        ' with the same rule: a failure with no message text still returns True.
        Dim bRetVal As Boolean = False
        Try
            If initApplication() = False Then
                Return False
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            Dim oRootDocument As IXPlmDocument = Nothing
            If pInput.FieldCollection.getItemByName("RootDocument") Is Nothing Then
                oRootDocument = xplmSolidEdge.GetActiveDocument2
            Else
                oRootDocument = pInput.FieldCollection.getItemByName("RootDocument").Value
            End If

            If MProperties.showProperties(oRootDocument) = False AndAlso Not String.IsNullOrEmpty(g_sErrorMsg) Then
                messageboxhandler(g_sErrorMsg, , MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
            Else
                bRetVal = True
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal

    End Function

    '<summary>Callback function for Empower</summary>
    'INPUT
    'Events, dictionary
    '|-EventName, string, input/output
    '
    '<returns>True on success, false on error</returns>
    Public Function replaceByVersion(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' Replaces the target document with a chosen version through MHistory.replaceByVersion. A
        ' False result leaves bRetVal False only when g_sErrorMsg has text to show.
        Dim bRetVal As Boolean = False
        Try
            If initApplication() = False Then
                Return False
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            Dim oRootDocument As IXPlmDocument = Nothing
            If pInput.FieldCollection.getItemByName("RootDocument") Is Nothing Then
                oRootDocument = xplmSolidEdge.GetActiveDocument2
            Else
                oRootDocument = pInput.FieldCollection.getItemByName("RootDocument").Value
            End If

            If MHistory.replaceByVersion(oRootDocument) = False AndAlso Not String.IsNullOrEmpty(g_sErrorMsg) Then
                messageboxhandler(g_sErrorMsg, , MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
            Else
                bRetVal = True
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal

    End Function

    '<summary>Callback function for Empower</summary>
    'INPUT
    'Events, dictionary
    '|-EventName, string, input/output
    '
    '<returns>True on success, false on error</returns>
    Public Function replaceByVersion(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        ' Stores the child at index 1 as RootDocument and runs the parameter-list
        ' replaceByVersion.
        Dim bRetVal As Boolean = False
        Try
            If initApplication() = False Then
                Return False
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            Dim oInputPl As CParameterList = pInput.ParameterList
            Dim oOutputPl As CParameterList = Nothing

            Dim rootDocumentField As CField = New CField
            rootDocumentField.Name = "RootDocument"
            rootDocumentField.Value = pInput.Children.Item(1)
            oInputPl.FieldCollection.Update2(rootDocumentField)

            bRetVal = replaceByVersion(oInputPl, oOutputPl)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal

    End Function

    Public Function replaceByLatestVersion(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' Replaces the target document with its latest version through
        ' MHistory.replaceByLatestVersion, following the same message and result rule as
        ' replaceByVersion.
        Dim bRetVal As Boolean = False
        Try
            If initApplication() = False Then
                Return False
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            Dim oRootDocument As IXPlmDocument = Nothing
            If pInput.FieldCollection.getItemByName("RootDocument") Is Nothing Then
                oRootDocument = xplmSolidEdge.GetActiveDocument2
            Else
                oRootDocument = pInput.FieldCollection.getItemByName("RootDocument").Value
            End If

            If MHistory.replaceByLatestVersion(oRootDocument) = False AndAlso Not String.IsNullOrEmpty(g_sErrorMsg) Then
                messageboxhandler(g_sErrorMsg, , MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
            Else
                bRetVal = True
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal

    End Function

    '<summary>Callback function for Empower</summary>
    'INPUT
    'Events, dictionary
    '|-EventName, string, input/output
    '
    '<returns>True on success, false on error</returns>
    Public Function replaceByLatestVersion(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        ' Stores the child at index 1 as RootDocument and runs the parameter-list
        ' replaceByLatestVersion.
        Dim bRetVal As Boolean = False
        Try

            If initApplication() = False Then
                Return False
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            Dim oInputPl As CParameterList = pInput.ParameterList
            Dim oOutputPl As CParameterList = Nothing

            Dim rootDocumentField As CField = New CField
            rootDocumentField.Name = "RootDocument"
            rootDocumentField.Value = pInput.Children.Item(1)
            oInputPl.FieldCollection.Update2(rootDocumentField)

            bRetVal = replaceByLatestVersion(oInputPl, oOutputPl)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal

    End Function

    Public Function changeState(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' Changes the lifecycle state of the target document through MState.changeState. The
        ' result of that call is the command's result.
        Dim bRetVal As Boolean = False
        Try
            If initApplication() = False Then
                Return False
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            Dim oRootDocument As IXPlmDocument = Nothing
            If pInput.FieldCollection.getItemByName("RootDocument") Is Nothing Then
                oRootDocument = xplmSolidEdge.GetActiveDocument2
            Else
                oRootDocument = pInput.FieldCollection.getItemByName("RootDocument").Value
            End If

            bRetVal = MState.changeState(oRootDocument)
            If bRetVal = False Then
                If Not String.IsNullOrEmpty(g_sErrorMsg) Then
                    messageboxhandler(g_sErrorMsg, , MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                End If
            End If

            ' The tree list view is rebuilt whether or not the state change worked. An exception
            ' thrown here goes to errorhandler but leaves bRetVal at the changeState result.
            setDataTreeListView(xplmSolidEdge.GetActiveDocument())

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal

    End Function

    Public Function changeState(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        ' Stores the child at index 1 as RootDocument and runs the parameter-list changeState.
        Dim bRetVal As Boolean = False
        Try

            If initApplication() = False Then
                Return False
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            Dim oInputPl As CParameterList = pInput.ParameterList
            Dim oOutputPl As CParameterList = Nothing

            Dim rootDocumentField As CField = New CField
            rootDocumentField.Name = "RootDocument"
            rootDocumentField.Value = pInput.Children.Item(1)
            oInputPl.FieldCollection.Update2(rootDocumentField)

            bRetVal = changeState(oInputPl, oOutputPl)


        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function
    ''' <summary>
    ''' Passes the document's parameter list to the IParameterList overload; the declared type
    ''' IParameterList is what selects that overload.
    ''' </summary>
    Public Function updateCADBOM(ByRef pInput As IXPlmDocument, ByRef pOutput As IXPlmDocument) As Boolean
        Dim bRetVal As Boolean = False
        Try
            If initApplication() = False Then
                Return False
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            Dim oInputPl As IParameterList = pInput.ParameterList
            Dim oOutputPl As IParameterList = Nothing
            bRetVal = updateCADBOM(oInputPl, oOutputPl)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    Public Function updateCADBOM(ByRef pInput As IParameterList, ByRef pOutput As IParameterList) As Boolean
        Dim bRetVal As Boolean = False
        Try
            If initApplication() = False Then
                Return False
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            ' MBom.createCADBOM takes no arguments, so neither parameter list affects which bill
            ' of materials is built.
            bRetVal = MBom.createCADBOM()

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal

    End Function

    ''' <summary>
    ''' Sets errorHandlerType to 1 for this call and back to 0 in Finally, so any errorhandler call
    ''' made while the traversal runs sees mode 1.
    ''' </summary>
    Public Function RefGetAll(ByRef pInput As IXPlmDocument, ByRef pOutput As IXPlmDocument) As Boolean
        Dim bRetVal As Boolean = False
        Try
            errorHandlerType = 1
            If initApplication() = False Then
                Return False
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            ' MSave.RefGetAll builds the reference data for the input document. If the result or
            ' its ParameterList is Nothing, the failure is only logged and False is returned.
            Dim oOutput As IXPlmDocument = MSave.RefGetAll(pInput)

            If oOutput Is Nothing OrElse oOutput.ParameterList Is Nothing Then
                log(2, "Error: Traverse SolidEdge")
            Else
                ' pOutput is ByRef, so a document created here reaches the caller. Its Children
                ' are then replaced, so whatever children the caller set are dropped and the
                ' output holds exactly one child, the traversal result.
                If pOutput Is Nothing Then
                    pOutput = New CXPlmDocument
                    pOutput.ParameterList = New CParameterList
                    log(3, "Warning: Output document was not set")
                End If
                pOutput.Children = New CXPlmDocumentCollection
                pOutput.Children.Add(oOutput)
                bRetVal = True
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
            errorHandlerType = 0
        End Try

        Return bRetVal
    End Function


    Public Function RefSetPath(pInput As IXPlmDocument, pOutput As IXPlmDocument) As Boolean

        ' Uses On Error GoTo instead of Try: any run-time error jumps to ErrorHandler, which calls
        ' errorhandler with no exception argument, and the result keeps its earlier False.
        On Error GoTo ErrorHandler
        RefSetPath = False

        If initApplication() = False Then
            Exit Function
        End If

        Dim iPrevErrHandlerType As Integer
        ' The previous errorHandlerType is saved here and written back on the success path, after
        ' MSave.RefSetPath returns True.
        iPrevErrHandlerType = errorHandlerType
        errorHandlerType = 1

        If MSave.RefSetPath(pInput, pOutput) Then
            errorHandlerType = iPrevErrHandlerType
            RefSetPath = True
            Exit Function
        End If

        ' Reaching this line means MSave.RefSetPath returned False, so the function result stays
        ' False.
        Exit Function
' The label sits after Exit Function, so normal flow never falls into the handler; only a raised
' error reaches it.
ErrorHandler: errorhandler()
    End Function

    Public Function GetRefConfigInfo(pInput As IXPlmDocument, pOutput As IXPlmDocument) As Boolean

        ' Same shape as RefSetPath, passing both documents to MSave.GetRefConfigInfo and returning
        ' True only when that call does.
        On Error GoTo ErrorHandler
        GetRefConfigInfo = False

        If initApplication() = False Then
            Exit Function
        End If

        Dim lPrevErrHandlerType As Long
        lPrevErrHandlerType = errorHandlerType
        errorHandlerType = 1

        ' On success the saved errorHandlerType is written back before the result is set to True.
        If MSave.GetRefConfigInfo(pInput, pOutput) Then
            errorHandlerType = lPrevErrHandlerType
            GetRefConfigInfo = True
            Exit Function
        End If

        Exit Function
ErrorHandler: errorhandler()
    End Function

    Public Function GetConfigurations(pInput As IXPlmDocument, pOutput As IXPlmDocument) As Boolean
        ' Wraps MProperties.getConfigurations the way RefGetAll wraps its traversal: the result
        ' becomes the only child of pOutput. No warning is logged when pOutput has to be created.
        Dim bRetVal As Boolean = False
        Try
            errorHandlerType = 1
            If initApplication() = False Then
                Return False
            End If
            logStart(MethodBase.GetCurrentMethod(), 1)


            Dim oOutput As IXPlmDocument = MProperties.getConfigurations(pInput)

            If oOutput Is Nothing OrElse oOutput.ParameterList Is Nothing Then
                log(2, "Error getConfigurations SolidEdge")
            Else
                If pOutput Is Nothing Then
                    pOutput = New CXPlmDocument
                    pOutput.ParameterList = New CParameterList
                End If
                pOutput.Children = New CXPlmDocumentCollection
                pOutput.Children.Add(oOutput)
                bRetVal = True
            End If
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
            errorHandlerType = 0
        End Try

        Return bRetVal
    End Function

    '<summary>Callback function for Empower</summary>
    'INpag
    Public Function AttribGet(pInput As IXPlmDocument, pOutput As IXPlmDocument) As Boolean
        ' Reads the attributes of the file named by ModelFullName after connecting to its vault,
        ' and returns them as the only child of pOutput.
        Dim bRetVal As Boolean = False

        Try
            errorHandlerType = 1

            If initApplication() = False Then
                ' Exit Function inside Try returns the function's own default False, not bRetVal.
                ' Finally still runs logEnd and resets errorHandlerType to 0.
                Exit Function
            End If

            Dim oAttributesDocument As IXPlmDocument = Nothing

            logStart(MethodBase.GetCurrentMethod(), 1)

            Dim sFullName As String
            ' An empty ModelFullName ends the call before any connect, because every later step
            ' needs a file path.
            sFullName = (pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName"))
            If String.IsNullOrEmpty(sFullName) Then
                log(2, "Model FullName not set")
                Exit Function
            Else
                log(2, "ModelFullName: " & sFullName)

                If MUtilities.connect(sFullName) = False Then
                    log(2, "Connect(" & sFullName & ") fails")
                    Exit Function
                End If

            End If

            oAttributesDocument = MProperties.getAttributes(sFullName)


            ' A missing attribute document or parameter list is logged and gives False, leaving
            ' pOutput untouched.
            If oAttributesDocument Is Nothing OrElse oAttributesDocument.ParameterList Is Nothing Then
                log(2, "Error SolidEdge getAttributes")
            Else
                If pOutput Is Nothing Then
                    pOutput = New CXPlmDocument
                    pOutput.ParameterList = New CParameterList
                End If
                pOutput.Children = New CXPlmDocumentCollection
                pOutput.Children.Add(oAttributesDocument)
                bRetVal = True
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
            errorHandlerType = 0
        End Try

        Return bRetVal
    End Function


    Public Function AttribSet(pInput As IXPlmDocument, pOutput As IXPlmDocument) As Boolean
        ' Writes every structure in the input's StructureCollection as attributes of the
        ' ModelFullName file through MProperties.setAttribute.
        Dim bRetVal As Boolean = False

        Try
            ' The refusal comes before initialisation and before errorHandlerType changes. The
            ' PDMP0125 text, with both placeholders filled by line breaks, is logged and also left
            ' in g_sErrorMsg so the caller can show it, and the result is False.
            If g_ContextIdentifier = g_ContextIdentifierEnum.changeStateContext Then
                ' this function is not allowed in changeState context
                log(2, String.Format(xplmApp.GetMessage("PDMP0125"), vbNewLine, vbNewLine))
                g_sErrorMsg = String.Format(xplmApp.GetMessage("PDMP0125"), vbNewLine, vbNewLine)
                Exit Function
            End If

            errorHandlerType = 1

            If initApplication() = False Then
                Exit Function
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            Dim sFullName As String
            sFullName = (pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName"))
            If String.IsNullOrEmpty(sFullName) Then
                log(2, "Model FullName not set")
                Exit Function
            Else
                log(2, "ModelFullName: " & sFullName)

                If MUtilities.connect(sFullName) = False Then
                    log(2, "Connect(" & sFullName & ") fails")
                    Exit Function
                End If

            End If

            ' A missing StructureCollection ends the call with False before any attribute is
            ' written.
            If pInput.ParameterList Is Nothing OrElse pInput.ParameterList.StructureCollection Is Nothing Then
                log(2, "pInput is nothing ")
                Exit Function
            End If

            ' A False from setAttribute is logged with the file name and returns False. Only a
            ' full pass through setAttribute sets True.
            If MProperties.setAttribute(sFullName, pInput.ParameterList.StructureCollection) = False Then
                log(2, "setAttribute failed: " & sFullName)
                Exit Function
            End If

            bRetVal = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
            errorHandlerType = 0
        End Try

        Return bRetVal

    End Function

    '<summary>Callback function for Empower</summary>
    'INPUT
    'Events, dictionary
    '|-EventName, string, input/output
    Public Function PreviewCreate(ByRef pInput As IXPlmDocument, ByRef pOutput As IXPlmDocument) As Boolean
        ' Creates a preview bitmap for the ModelFullName file. Success means the file exists on
        ' disk after connecting and GetPreviewBitmap2 did not throw; the value that call returns
        ' is not checked.
        Dim bRetVal As Boolean = False

        Try

            errorHandlerType = 1

            If initApplication() = False Then
                Exit Function
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            Dim sFullName As String
            sFullName = (pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName"))
            If String.IsNullOrEmpty(sFullName) Then
                log(2, "Model FullName not set")
                Exit Function
            Else
                log(2, "ModelFullName: " & sFullName)
                If MUtilities.connect(sFullName) = False Then
                    log(2, "Connect(" & sFullName & ") fails")
                    Exit Function
                End If
            End If

            ' The file check follows the connect, so the file must already exist at that local
            ' path.
            If File.Exists(sFullName) = False Then
                log(2, "File does not exist: " & sFullName)
                Exit Function
            End If

            xplmSolidEdge.GetPreviewBitmap2(sFullName)
            bRetVal = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
            errorHandlerType = 0
        End Try

        Return bRetVal
    End Function

    Public Function getGenericPlmInterface(ByRef pInput As IParameterList, ByRef pOutput As IParameterList) As Boolean
        ' Passes both lists to MUtilities.getGenericPlmInterface. A False from it exits with the
        ' default False.
        Dim bRetVal As Boolean = False
        Try
            If initApplication() = False Then
                Exit Function
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            If MUtilities.getGenericPlmInterface(pInput, pOutput) = False Then
                Exit Function
            End If

            bRetVal = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    '<Summary>
    'PDFCreate
    '<Input>
    'CXPlmDocument.ParameterList.FieldCollection(EdmCmdData)
    '<Output>
    '<ReturnValues>
    '42 - file not found
    '53 - Arquivo não encontrado
    '</ReturnValues>
    Public Function convert(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean

        ' Converts every file listed in the EdmCmdDataCollection table to TargetFormat, then
        ' closes the documents that the conversions left open.
        Dim bRetVal As Boolean = False
        ' errorHandlerType is set to 1 before the Try, so it is already in effect if
        ' initApplication fails.
        errorHandlerType = 1
        Try
            If initApplication() = False Then
                Exit Function
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            Dim sTargetFormat As String = pInput.FieldCollection.getItemByName2("TargetFormat")
            Dim sSourceFullName As String = String.Empty
            Dim oEdmCmdDataTable As ITable = pInput.getTable("EdmCmdDataCollection")


            ' Both the target format and a non-empty table are required. Each missing input is
            ' logged at level 1 and returns the default False.
            If String.IsNullOrEmpty(sTargetFormat) Then
                log(1, "TargetFormat not set")
                Exit Function
            End If

            If oEdmCmdDataTable Is Nothing Then
                log(1, "EdmCmdDataCollection not set")
                Exit Function
            Else
                If oEdmCmdDataTable.FieldCollectionTable.Count = 0 Then
                    log(1, "EdmCmdDataCollection empty")
                    Exit Function
                End If
            End If

            ' The open documents are recorded before converting, so the cleanup below can tell
            ' which documents the conversions opened.
            Dim fcOpenBefore As IFieldCollection = xplmSolidEdge.GetOpenDocuments2
            Dim fcEdmCmdData As IFieldCollection

            For Each fcEdmCmdData In oEdmCmdDataTable.FieldCollectionTable
                log(9, "Field: ", fcEdmCmdData)

                sSourceFullName = fcEdmCmdData.getItemByName2("ModelFullName")
                log(5, "Convert (" & sSourceFullName & ") to " & sTargetFormat)
                ' The connect result is not checked; conversion is attempted even when connecting
                ' fails.
                MUtilities.connect(sSourceFullName)

                ' bRetVal is overwritten on every row, so the command reports only the last file's
                ' outcome. Example: rows A, B and C where B fails and C succeeds give True.
                bRetVal = MConvert.convert(sSourceFullName, sTargetFormat)
            Next fcEdmCmdData

            'close all documents made open
            If fcOpenBefore Is Nothing Then
                ' When the earlier snapshot is Nothing, CloseAllDocuments closes every document
                ' that is open now.
                xplmSolidEdge.CloseAllDocuments()
            Else
                Dim fcOpenNow As IFieldCollection = xplmSolidEdge.GetOpenDocuments2
                Dim fOpenNow As IField
                For Each fOpenNow In fcOpenNow
                    ' Documents are matched by field name. A name not found in the earlier
                    ' snapshot is closed using the field's value. Example: before {A}, now {A, B,
                    ' C} closes B and C and keeps A open.
                    If fcOpenBefore.getItemByName(fOpenNow.Name) Is Nothing Then
                        xplmSolidEdge.Close2(fOpenNow.Value)
                    End If
                Next fOpenNow
                fcOpenNow = Nothing
                fcOpenBefore = Nothing
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function


    Public Function SolidEdge_TestFnc(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' An interactive helper. It asks for a file name (defaulting to the active document's) and
        ' a read-only flag, warns if the file is locked, applies SetReadOnlyState2 and confirms in
        ' a box. It makes no initApplication call and opens no log scope.
        Dim bRetVal As Boolean = False

        Try

            Dim oRootDocument As IXPlmDocument
            oRootDocument = xplmSolidEdge.GetActiveDocument2()
            Dim sFullName As String = "E:\Projects\PDMP\17\Sample_SE_Vault\ForTestOnly\FifthPart.par"
            Dim sInput As String = String.Empty

            Dim sReadOnlyState As String = "True"   'Boolean

            Dim sActiveFullName As String = oRootDocument.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            If Not String.IsNullOrEmpty(sActiveFullName) Then sFullName = sActiveFullName
            ' InputBox returns an empty string on Cancel or an empty entry. Either prompt answered
            ' that way ends the function with True and no change.
            sInput = InputBox("Enter SE Filename ", "SOLIDWORKS PDM - CAD connector", sFullName)
            If Not String.IsNullOrEmpty(sInput) Then
                sFullName = sInput
            Else
                bRetVal = True
                Return bRetVal
            End If

            sInput = InputBox("Enter Read-Only State =", "SOLIDWORKS PDM - CAD connector", sReadOnlyState)
            If Not String.IsNullOrEmpty(sInput) Then
                sReadOnlyState = sInput
            Else
                bRetVal = True
                Return bRetVal
            End If

            Dim bReadOnlyState As Boolean = True
            ' TryParse leaves bReadOnlyState False when the text is not "True" or "False" (case ignored).
            ' For example, entering "yes" sets the document writable.
            Boolean.TryParse(sReadOnlyState, bReadOnlyState)

            MUtilities.connect(sFullName)
            ' A lock only produces a warning; the read-only state is still applied right after.
            If MAccess.isLocked(sFullName) Then
                MsgBox("File: " & sFullName & " is locked", MsgBoxStyle.Critical)
            End If

            xplmSolidEdge.SetReadOnlyState2(sFullName, bReadOnlyState)
            MsgBox("SetReadOnlyState2(" & sReadOnlyState & ")", MsgBoxStyle.Information)

            bRetVal = True

        Catch ex As Exception
            errorhandler(ex)
        End Try

        Return bRetVal
    End Function

    'INpag
    '<returns>True on success, false on error</returns>
    Public Function SolidEdge_Exit(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' Releases the application through MUtilities.releaseApplication without calling
        ' initApplication first, so it runs even if the connector never initialised.
        Dim bRetVal As Boolean = False
        Try

            logStart(MethodBase.GetCurrentMethod(), 1)

            bRetVal = MUtilities.releaseApplication()

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    '<summary>Handle events</summary>
    'INPUT 
    '|-EventName, string, input/output
    '|-AddIn, XPlmSolidEdgeAddin.XPlmAddIn, input
    '|-SelectionEventArgs, Object, input
    '
    '<returns>True on success, false on error</returns>
    Public Function handleEvent(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' Dispatches the event named by the EventName field of the Events structure to
        ' MEvent.HandleEvent, passing both lists through unchanged. No initialisation is done
        ' here.
        Dim bRetVal As Boolean = False
        Dim eventField As IField

        Try
            logStart(MethodBase.GetCurrentMethod(), 1)
            Dim sEvent As String
            eventField = pInput.getFieldFromStructureCollection("EventName", "Events")
            log(2, "eventField ")

            ' Without an EventName field nothing is dispatched and the result stays False.
            If Not eventField Is Nothing Then

                sEvent = eventField.StringValue

                log(2, "eventField " & sEvent)
                bRetVal = MEvent.HandleEvent(sEvent, pInput, pOutput)
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function


    Public Function SolidEdgeEvent_StartNotify(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' Passes the fixed event name and both unchanged lists to MEvent.HandleEvent and returns
        ' its result. The other SolidEdgeEvent functions below have the same body with their own
        ' names.
        Dim bRetVal As Boolean = False
        Try

            logStart(MethodBase.GetCurrentMethod(), 1)
            bRetVal = MEvent.HandleEvent("SolidEdgeEvent_StartNotify", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    Public Function SolidEdgeEvent_ExitNotify(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' The exit notification goes through the same MEvent dispatch, with no initialisation or
        ' release done here.
        Dim bRetVal As Boolean = False
        Try

            logStart(MethodBase.GetCurrentMethod(), 1)
            bRetVal = MEvent.HandleEvent("SolidEdgeEvent_ExitNotify", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    Public Function SolidEdgeEvent_BeforeQuit(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' Sends the before-quit notification to MEvent. Its Boolean result goes back to the caller
        ' unchanged.
        Dim bRetVal As Boolean = False
        Try

            logStart(MethodBase.GetCurrentMethod(), 1)
            bRetVal = MEvent.HandleEvent("SolidEdgeEvent_BeforeQuit", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    Public Function SolidEdgeEvent_AfterActiveDocumentChange(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' Sends the active-document change to MEvent, separately from
        ' ActiveDocumentUpdateProperties, which refreshes the tree view for a given ModelDoc.
        Dim bRetVal As Boolean = False
        Try

            logStart(MethodBase.GetCurrentMethod(), 1)
            bRetVal = MEvent.HandleEvent("SolidEdgeEvent_AfterActiveDocumentChange", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function


    '<summary>Callback function for Empower</summary>
    'INpag
    '- ModelDoc, Object, input
    '
    'OUTPUT
    '
    '<returns>True on success, false on error</returns>
    Public Function ActiveDocumentCheckOut(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' Offers to check out the ModelDoc document when it is in the vault and not yet checked
        ' out.
        Dim bRetVal As Boolean = False

        ' During an internal reload, True is returned before initialisation, logging or any
        ' prompt.
        If g_internalReload Then
            bRetVal = True
            Return bRetVal
        End If

        Try
            Dim sFullName As String = String.Empty
            If initApplication() = False Then
                Exit Function
            End If

            logStart(MethodBase.GetCurrentMethod(), 1)

            If pInput Is Nothing OrElse pInput.FieldCollection Is Nothing Then
                log(1, "Input is nothing? ")
                Exit Function
            End If

            ' ModelDoc holds a view object. The file name comes from GetFullName(view) and the
            ' document from GetDocument(view).
            Dim oView As Object = pInput.FieldCollection.getItemByName("ModelDoc").Value

            If Not oView Is Nothing Then
                sFullName = xplmSolidEdge.GetFullName(oView)
                log(1, "FullName: " & sFullName)

                ' A file outside the vault, or a failed connect for it, ends with False and no
                ' prompt.
                If modelInVault(sFullName) = False Then
                    log(2, "Open of (" & sFullName & ") from outside SW PDM")
                    Exit Function
                End If

                If MUtilities.connect(sFullName) = False Then
                    log(2, "Connect(" & sFullName & ") fails")
                    Exit Function
                End If

                Dim oRootDocument As IXPlmDocument = xplmSolidEdge.GetDocument(oView)

                ' Neither the answer nor the checkout result changes the return value: after the
                ' question, True is returned whether the user picks Yes or No or the checkout
                ' fails.
                If MAccess.isCheckedOut(oRootDocument) = False Then
                    Dim iAnswer As Integer
                    iAnswer = MessageBox.Show(sFullName & " is not checked out. Would you like to check it out?", "SOLIDWORKS PDM - CAD connector", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
                    If iAnswer = DialogResult.Yes Then
                        MAccess.checkout(oRootDocument)
                    End If
                End If

                bRetVal = True
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    '<summary>Callback function for Empower</summary>
    'INpag
    '- ModelDoc, Object, input
    '
    'OUTPUT
    '
    '<returns>True on success, false on error</returns>
    Public Function ActiveDocumentUpdateProperties(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' Rebuilds the tree list view for the ModelDoc view and keeps the edge bar page
        ' identifiers from the first call that supplies them.
        Dim bRetVal As Boolean = False
        Dim oView As Object

        Try
            Dim sFullName As String = String.Empty
            If initApplication() = False Then
                Exit Function
            End If


            logStart(MethodBase.GetCurrentMethod(), 1)

            ' g_EdgeBarPageIdentifier is filled only while it is Nothing, so later calls with
            ' other identifiers leave the first set in place.
            If IsNothing(g_EdgeBarPageIdentifier) Then
                Dim edgeBarStructure As CStructure
                edgeBarStructure = pInput.getStructure("EdgeBarPageIdentifier")
                If Not edgeBarStructure Is Nothing Then
                    g_EdgeBarPageIdentifier = edgeBarStructure.FieldCollection
                End If
            End If

            If pInput Is Nothing OrElse pInput.FieldCollection Is Nothing Then
                log(1, "Input is nothing? ")
                Exit Function
            End If

            oView = pInput.FieldCollection.getItemByName("ModelDoc").Value

            If Not oView Is Nothing Then
                ' True is returned only once a ModelDoc view has been passed to
                ' setDataTreeListView. A missing value is logged and gives False.
                setDataTreeListView(oView)
                bRetVal = True
            Else
                log(1, "ModelDoc not set ")
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    Public Function SolidEdgeEvent_OnFileSaveAsUI(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' Passes the Save As dialog event to MEvent under its fixed name.
        Dim bRetVal As Boolean = False
        Try

            logStart(MethodBase.GetCurrentMethod(), 1)
            bRetVal = MEvent.HandleEvent("SolidEdgeEvent_OnFileSaveAsUI", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    Public Function SolidEdgeEvent_OnFileOpenUI(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' bRetVal has no initialiser, but a Visual Basic Boolean local starts as False, so the
        ' default result matches the other handlers.
        Dim bRetVal As Boolean
        Try

            logStart(MethodBase.GetCurrentMethod(), 1)
            bRetVal = MEvent.HandleEvent("SolidEdgeEvent_OnFileOpenUI", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    Public Function FileOpen(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' Opens nothing. It logs the input and output field collections at level 1 when they exist
        ' and returns True.
        Dim bRetVal As Boolean = False
        Try
            logStart(MethodBase.GetCurrentMethod(), 1)

            If Not pInput Is Nothing AndAlso Not pInput.FieldCollection Is Nothing Then log(1, "In: ", pInput.FieldCollection)
            If Not pOutput Is Nothing AndAlso Not pOutput.FieldCollection Is Nothing Then log(1, "Out: ", pOutput.FieldCollection)

            bRetVal = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try
        Return bRetVal

    End Function

    Public Function exProcToInProc(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' Same body as FileOpen: it logs whichever field collections are present and returns True.
        Dim bRetVal As Boolean = False
        Try
            logStart(MethodBase.GetCurrentMethod(), 1)

            If Not pInput Is Nothing AndAlso Not pInput.FieldCollection Is Nothing Then log(1, "In: ", pInput.FieldCollection)
            If Not pOutput Is Nothing AndAlso Not pOutput.FieldCollection Is Nothing Then log(1, "Out: ", pOutput.FieldCollection)

            bRetVal = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try
        Return bRetVal
    End Function


    Public Function SolidEdgeEvent_OnFileNewUI(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' Passes the new-file dialog event to MEvent under its fixed name and returns the
        ' handler's result.
        Dim bRetVal As Boolean = False
        Try

            logStart(MethodBase.GetCurrentMethod(), 1)
            bRetVal = MEvent.HandleEvent("SolidEdgeEvent_OnFileNewUI", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    Public Function SolidEdgeEvent_BeforeDocumentSave(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' Passes the before-save notification to MEvent; the Boolean it returns is given back to
        ' the caller as is.
        Dim bRetVal As Boolean = False
        Try

            logStart(MethodBase.GetCurrentMethod(), 1)
            bRetVal = MEvent.HandleEvent("SolidEdgeEvent_BeforeDocumentSave", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function


    Public Function SolidEdgeEvent_AfterDocumentSave(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' Passes the after-save notification to MEvent under its fixed name.
        Dim bRetVal As Boolean = False
        Try

            logStart(MethodBase.GetCurrentMethod(), 1)
            bRetVal = MEvent.HandleEvent("SolidEdgeEvent_AfterDocumentSave", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    Public Function SolidEdgeEvent_BeforeCommandRun(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' Passes the before-command notification to MEvent with both lists unchanged.
        Dim bRetVal As Boolean = False
        Try

            logStart(MethodBase.GetCurrentMethod(), 1)
            bRetVal = MEvent.HandleEvent("SolidEdgeEvent_BeforeCommandRun", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

    Public Function SolidEdgeEvent_AfterCommandRun(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' Passes the after-command notification to MEvent with both lists unchanged.
        Dim bRetVal As Boolean = False
        Try

            logStart(MethodBase.GetCurrentMethod(), 1)
            bRetVal = MEvent.HandleEvent("SolidEdgeEvent_AfterCommandRun", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function


    Public Function SolidEdgeNETAddinEventHandler(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean

        ' sEvent holds the value read below; no log scope is opened in this function.
        Dim sEvent As String
        Try

            ' The result is the event handler's. The event name comes from the top-level field
            ' collection, not from an Events structure as in handleEvent.
            sEvent = pInput.FieldCollection.getItemByName2("EventName")

            ' An empty event name skips dispatch. Nothing in this function is logged apart from errors.
            If sEvent.Length > 0 Then
                ' Assigning to the function name sets the result. When dispatch is skipped, or an
                ' exception is caught, the result stays at the default False.
                SolidEdgeNETAddinEventHandler = MEvent.HandleEvent(sEvent, pInput, pOutput)
            End If

        Catch ex As Exception
            errorhandler(ex)
        End Try

    End Function

    Public Function SolidEdgeAddinEvent_EdgeBar_TreeListView_SelectionChanged(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        ' Passes selection changes in the edge bar tree list view to MEvent under a fixed name.
        Dim bRetVal As Boolean = False
        Try

            logStart(MethodBase.GetCurrentMethod(), 1)
            bRetVal = MEvent.HandleEvent("SolidEdgeAddinEvent_EdgeBar_TreeListView_SelectionChanged", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

        Return bRetVal
    End Function

End Class
