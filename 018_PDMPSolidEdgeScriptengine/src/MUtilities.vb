' Helpers that sit between the script engine, the connector object pdmpConnector and the CAD
' connector xplmSolidEdge, sharing all their state through the MGlobal module. initApplication
' must run first: it creates pdmpConnector, starts logging and builds xplmApp, pUtilities and
' xplmSolidEdge, which many of the other functions dereference without checks. Connector work runs
' as named transactions read from transactionFile and passed through pdmpConnectorInvoke, which
' sets g_ContextIdentifier only for the length of the call. connect and disconnect use this to
' fill and clear the vault, user and session fields that isReservedInCurrentVault compares
' against. The structure functions walk document trees with hashtables of the names on the current
' path, flagging or pruning repeated models, and the rest build documents, read properties, route
' error text and forward log output to comLog.
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports System.ComponentModel
Imports CalroTec
Imports XPlmComLog
Imports System.Linq


Friend Module MUtilities

#Region "Declarations"
    ''' <summary>
    ''' Set by initApplication and cleared by releaseApplication, so the shared objects are created
    ''' once and released only when they exist.
    ''' </summary>
    Private m_init As Boolean = False
    ''' <summary>
    ''' True only after connect received a field collection back from the connector; while it is
    ''' true connect skips the connector call and only checks the model path, and disconnect resets
    ''' it.
    ''' </summary>
    Private m_connected As Boolean = False

    ''' <summary>
    ''' Cache for the vault views result used by isDocumentInVault2; it is filled on the first query
    ''' that gets a result and is not reset by disconnect or releaseApplication.
    ''' </summary>
    Private m_pViews As IXPlmDocument
#End Region

#Region "Show Error Messages"

    ''' <summary>
    ''' errorHandlerType chooses the route: 0 shows a message box, 1 stores the text in errorMessage
    ''' for the caller to pick up, and any other value does neither. The message is logged at level
    ''' 1 in every case. getErrorHandlerType sets the mode from the PDMPErrorSilent property.
    ''' </summary>
    Sub messageboxhandler(ByVal errorText As String, Optional ByVal title As String = "SOLIDWORKS PDM - CAD connector", Optional ByVal type As MsgBoxStyle = MsgBoxStyle.Information)

        If errorHandlerType = 0 Then
            MsgBox(errorText, type, title)
        End If

        If errorHandlerType = 1 Then
            errorMessage = errorText
        End If

        log(1, "Message: Title = " + title + ", Text = " + errorText)
    End Sub

    ''' <summary>
    ''' Reads the VB Err object. When Err.Number is 0 nothing happens; otherwise the description is
    ''' logged and reported, and Err is cleared so the same error is not reported twice.
    ''' </summary>
    Sub errorhandler()
        If Err.Number <> 0 Then
            Dim errText As String = Err.Description

            log(1, "Error Description = " + errText)
            messageboxhandler(errText, "Exception message")
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' VB Catch blocks fill the Err object, so when called from the Catch clauses of this module
    ''' Err.Number is normally nonzero and the exception is logged with its full text. Err is
    ''' cleared afterwards, as in the overload without arguments.
    ''' </summary>
    Sub errorhandler(ByVal ex As Exception)
        If Err.Number <> 0 Then
            log(1, ex)
            messageboxhandler(ex.Message, "Exception message")
            Err.Clear()
        End If
    End Sub
#End Region

#Region "Init/Release"

    ''' <summary>
    ''' Returns True when setup ran now or had already run (m_init), and False only if an exception
    ''' was reported. g_sErrorMsg is cleared on every call, so connect's vault-mismatch text from an
    ''' earlier call does not linger.
    ''' </summary>
    Friend Function initApplication() As Boolean
        initApplication = False
        g_sErrorMsg = String.Empty

        Try
            If Not m_init = True Then
                'Must be created here due including of Logging
                pdmpConnector = New PDMPConnector.CPDMPConnector

                ' initLogging must come before the first logStart, because all log helpers do
                ' nothing until comLog exists and is enabled.
                initLogging()
                logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

                ' The write time of the executing assembly file is logged so a log can be matched
                ' to the build that produced it.
                Dim compileTime As DateTime = System.IO.File.GetLastWriteTime(System.Reflection.Assembly.GetExecutingAssembly().Location)
                log(1, "Compile Time: " & compileTime.ToString)

                factory = New SolmeTro.CXPlmClassFactory
                ' xplmApp has to exist before getErrorHandlerType runs, since that function reads
                ' PDMPErrorSilent from it.
                xplmApp = factory.Create

                pUtilities = New SolmeTro.CXPlmUtilities

                errorHandlerType = getErrorHandlerType()

                xplmSolidEdge = New XPlmSolidEdgeConnector.CSolidEdge

                m_init = True

                logEnd(1)
            End If

            initApplication = True
        Catch ex As Exception
            errorhandler(ex)
        End Try
    End Function

    ''' <summary>
    ''' Undoes initApplication only when m_init is set; calling it twice or before setup just
    ''' returns True. logEnd sits in Finally so the log nesting closes even when an exception is
    ''' reported.
    ''' </summary>
    Function releaseApplication() As Boolean
        releaseApplication = False

        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            If m_init Then
                ' The revision manager is quit through the CAD connector before the connector
                ' reference is dropped, since the reference is needed to make that call.
                xplmSolidEdge.QuitRevManager()
                xplmSolidEdge = Nothing

                'PDMPConnector must be released due it will include logging and logging object must be released
                pdmpConnector = Nothing

                pUtilities = Nothing

                xplmApp = Nothing
                xplmGlobalService = Nothing

                ' The factory created xplmApp in initApplication; Destroy is called on it before
                ' the reference is cleared.
                If Not factory Is Nothing Then
                    factory.Destroy()
                    factory = Nothing
                End If

                m_init = False
            End If

            releaseApplication = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try
    End Function

#End Region

#Region "Connect/Disconnect"

    ' to be used by all internal calls of external methods
    Friend Function pdmpConnectorInvoke(ByVal pInput As IXPlmDocument, ByVal contextIdentifier As g_ContextIdentifierEnum) As IXPlmDocument
        ' Every connector call from this module that needs a context goes through here. The
        ' previous g_ContextIdentifier is saved, the given context is set for the length of
        ' InvokeMethod, and the Finally block puts the old value back even on an exception, so
        ' nested calls leave the outer context intact. On an exception the error is reported and
        ' Nothing is returned.
        pdmpConnectorInvoke = Nothing

        Dim pOutput As IXPlmDocument
        Dim pOutputChild As CXPlmDocument

        ' The ContextIdentifier switches the g_CommandIdentifier
        Dim previousContext As g_ContextIdentifierEnum = g_ContextIdentifier

        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 5)

            log(5, "Calling PDMP Connector")

            g_ContextIdentifier = contextIdentifier

            pOutput = pdmpConnector.InvokeMethod(pInput)

            ' comLog?.Enabled is Nothing when comLog has not been created, which If treats as
            ' False, so the result is only dumped once logging is running.
            If comLog?.Enabled Then
                log(5, "Result of PDMP Connector: ")
                If Not pOutput Is Nothing AndAlso Not pOutput.ParameterList Is Nothing Then
                    log(9, pOutput.ParameterList)
                Else
                    log(9, "Output(ParameterList) is nothing")
                End If

                ' Each child of the result is logged with its own parameter list, at level 5,
                ' after the top-level list that is logged at level 9.
                If pOutput IsNot Nothing AndAlso pOutput.Children IsNot Nothing AndAlso pOutput.Children.Count > 0 Then
                    For Each pOutputChild In pOutput.Children
                        log(5, "Result child:", pOutputChild.ParameterList, True)
                    Next
                End If
            End If

            pdmpConnectorInvoke = pOutput
        Catch ex As Exception
            errorhandler(ex)
        Finally
            ' Restoring here rather than after the call means an exception inside InvokeMethod
            ' cannot leave the module stuck in the call's context.
            g_ContextIdentifier = previousContext
            logEnd(5)
        End Try
    End Function

    ''' <summary>
    ''' Takes the model path from the ModelFullName field of pDoc, or an empty string when pDoc is
    ''' Nothing, and lets connect decide. pDoc.ParameterList must be set when pDoc is given;
    ''' otherwise the exception is reported and False is returned.
    ''' </summary>
    Friend Function connect2(Optional ByVal pDoc As IXPlmDocument = Nothing) As Boolean
        connect2 = False

        Try
            Dim modelFullName As String = String.Empty

            If Not pDoc Is Nothing Then
                modelFullName = pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            End If

            connect2 = connect(modelFullName)

            If connect2 = False Then
                log(2, "Connect(" + modelFullName + ") fails")
            End If
        Catch ex As Exception
            errorhandler(ex)
        End Try
    End Function


    ''' <summary>
    ''' Two paths. When not connected, the "connect" transaction is run and, on a result, the vault,
    ''' user and session fields are filled. When already connected, no connector call is made;
    ''' instead the model path is checked against LocalVaultDir and the session is dropped if the
    ''' model lies outside it. The return value is m_connected at the end, or False after an
    ''' exception.
    ''' </summary>
    Friend Function connect(Optional ByVal modelFullName As String = Nothing) As Boolean
        Try
            If m_connected = False Then
                logStart(System.Reflection.MethodBase.GetCurrentMethod(), 3)

                log(3, "Connect with Model FullName: " + modelFullName)

                Dim pConnectDoc As IXPlmDocument = New CXPlmDocument

                ' The model path is only passed on when one was given; with no path the connect
                ' document carries no parameter list into GetXmlParameterList.
                If Not String.IsNullOrEmpty(modelFullName) Then
                    pConnectDoc.ParameterList = New CalroTec.CParameterList
                    pConnectDoc.ParameterList.FieldCollection = New CFieldCollection
                    pConnectDoc.ParameterList.FieldCollection.AddField("ModelFullName", modelFullName)
                End If

                ' A Nothing result means the transaction file has no "connect" entry; the function
                ' then returns False and stays disconnected.
                Dim pConnectList As IParameterList = pUtilities.GetXmlParameterList(transactionFile, "connect", pConnectDoc)
                If pConnectList Is Nothing Then
                    log(3, "connect is not in " + transactionFile)
                    Return False
                End If

                ' The list read from the transaction file replaces the document's parameter list
                ' before the connector call, so the document sent is the configured "connect"
                ' transaction.
                pConnectDoc.ParameterList = pConnectList

                'REM invoke method in connector
                Dim pOutput As IXPlmDocument = pdmpConnectorInvoke(pConnectDoc, g_ContextIdentifierEnum.connectContext)
                pConnectDoc = Nothing

                'set connect data
                If Not pOutput Is Nothing Then
                    Dim pFieldCollection As IFieldCollection = pOutput.ParameterList.FieldCollection

                    ' Only a result with a field collection counts as connected; a Nothing result
                    ' leaves m_connected False and connect returns False.
                    If Not pFieldCollection Is Nothing Then
                        CurrentVaultName = pFieldCollection.getItemByName2("Vault")
                        LocalVaultDir = pFieldCollection.getItemByName2("VaultFullPath")
                        CurrentUser = pFieldCollection.getItemByName2("User")
                        CurrentUserFullName = pFieldCollection.getItemByName2("UserFullName")
                        ' setCurrentSessionName fills only the session names that are still empty.
                        ' disconnect empties them, so after a reconnect they are rebuilt from the
                        ' new vault and user.
                        setCurrentSessionName()

                        m_connected = True
                    End If
                End If

                logEnd(3)
            Else
                ' Both paths get forward slashes, and the vault path ends in exactly one slash, so
                ' only whole folder names match. Example: vault "C:\Vault\" becomes "C:/Vault/";
                ' model "C:\Vault\a.par" becomes "C:/Vault/a.par/" and matches, while
                ' "C:\Vault2\a.par" becomes "C:/Vault2/a.par/" and does not. The slash appended to
                ' the model also lets a model path equal to the vault folder itself match.
                If Not String.IsNullOrEmpty(modelFullName) AndAlso
                        Not String.IsNullOrEmpty(LocalVaultDir) AndAlso
                        Not (modelFullName & "/").Replace("\"c, "/"c).StartsWith(LocalVaultDir.Replace("\"c, "/"c).TrimEnd("/"c) & "/", StringComparison.InvariantCultureIgnoreCase) Then
                    g_sErrorMsg = String.Format("Connect failed {0}Model ({1}) not in current vault: ({2}).", vbCrLf, modelFullName, LocalVaultDir)
                    ' disconnect clears m_connected, so this call returns False, and g_sErrorMsg
                    ' keeps the reason for the caller. The next connect call starts a new session.
                    disconnect()
                End If

                ' Without a vault folder the connected state is dropped, so connect returns False
                ' and the next call runs the connect transaction again.
                If String.IsNullOrEmpty(LocalVaultDir) Then
                    m_connected = False
                End If
            End If

            connect = m_connected
        Catch ex As Exception
            errorhandler(ex)
            connect = False
        End Try
    End Function


    ''' <summary>
    ''' Only acts while connected: runs the "disconnect" transaction and then clears the vault, user
    ''' and session fields. Returns True when there was nothing to do. If the transaction file lacks
    ''' a "disconnect" entry, it returns False and the module stays connected.
    ''' </summary>
    Friend Function disconnect() As Boolean
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 3)

            If m_connected Then
                Dim pDisconnectDoc As IXPlmDocument = New CXPlmDocument

                Dim pDisconnectList As IParameterList = pUtilities.GetXmlParameterList(transactionFile, "disconnect", Nothing)
                If pDisconnectList Is Nothing Then
                    Return False
                End If

                pDisconnectDoc.ParameterList = pDisconnectList

                'REM invoke method in connector
                pdmpConnectorInvoke(pDisconnectDoc, g_ContextIdentifierEnum.disconnectContext)
                pDisconnectDoc = Nothing

                'Reset all private variables
                CurrentVaultName = Nothing
                LocalVaultDir = Nothing
                CurrentUser = Nothing
                CurrentUserFullName = String.Empty

                ' CurrentSessionName must become Nothing rather than empty, because
                ' getCurrentSessionName only rebuilds it when it Is Nothing.
                CurrentSessionName = Nothing
                CurrentSessionNameWithFullName = String.Empty


                m_connected = False
            End If

            disconnect = True
        Catch ex As Exception
            errorhandler(ex)
            disconnect = False
        Finally
            logEnd(3)
        End Try
    End Function


    ''' <summary>
    ''' Set data model properties that are not writable,
    ''' e.g. active document is the only writable document in the session at a time
    ''' </summary>
    Friend Function SetReadOnlyStateOpenDocs(ByRef sModelFullName As String,
                                             ByRef pDocColl As CalroTec.IXPlmDocumentCollection) As Boolean


        ' Returns True when there was nothing to do or every document was handled, and False only
        ' after a reported exception. For each document that is not read-only and is currently
        ' open, read-only mode is switched on. Documents that are not open are left alone.
        SetReadOnlyStateOpenDocs = False

        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 3)

        Try
            Dim bIsReadOnly As Boolean = True

            ' If the docColl is nothing, there is nothing to do
            ' The return value can be true, because nothing went wrong
            If pDocColl Is Nothing OrElse pDocColl.Count = 0 Then
                log(3, "Input dopcu collection not set")
                Exit Try
            End If

            ' The open-documents collection is looked up by full name, so its fields are named by
            ' model full name, the same layout that getDispatchpointer relies on.
            Dim pOpenDocs As IFieldCollection = xplmSolidEdge.GetOpenDocuments2

            If Not pOpenDocs Is Nothing Then
                For Each pXPlmDoc As CXPlmDocument In pDocColl
                    Dim docFullName As String = pXPlmDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                    log(3, "Open document: " + docFullName)

                    If Not xplmSolidEdge.GetReadOnlyState2(docFullName) Then
                        log(3, "Writable document: " + docFullName)

                        If pOpenDocs.getItemByName(docFullName) IsNot Nothing Then
                            log(3, "The document " & docFullName & " is opened and writable in SolidEdge. Set to readonly.")
                            ' bIsReadOnly is True throughout, so this call only ever switches
                            ' documents to read-only.
                            xplmSolidEdge.SetReadOnlyState2(docFullName, bIsReadOnly)
                        End If
                    Else
                        log(3, "Read-only document: " + docFullName)
                    End If
                Next
            Else
                log(3, "no open docs")
            End If

            SetReadOnlyStateOpenDocs = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(3)
        End Try
    End Function

#End Region

#Region "Directory Utilities"


    ''' <summary>
    ''' Uses the invariant culture and ignores case. Two Nothing values compare as equal, while
    ''' Nothing against any string does not.
    ''' </summary>
    Friend Function stringEqualsIgnoreCase(ByVal s1 As String, ByVal s2 As String) As Boolean
        Return (String.Compare(s1, s2, StringComparison.InvariantCultureIgnoreCase) = 0)
    End Function

    ''' <summary>
    ''' Both paths are made absolute with Path.GetFullPath, which resolves relative parts against
    ''' the current directory, and are then compared ignoring case. A trailing separator is kept, so
    ''' "C:\a" and "C:\a\" count as different. An invalid path throws; the error is reported and the
    ''' result stays False, and the Finally block still logs the inputs and the result.
    ''' </summary>
    Friend Function isEqualDir(ByVal dir1 As String, ByVal dir2 As String) As Boolean
        isEqualDir = False

        Try
            dir1 = Path.GetFullPath(dir1)
            dir2 = Path.GetFullPath(dir2)

            If String.Compare(dir1, dir2, True) = 0 Then
                isEqualDir = True
            End If
        Catch ex As Exception
            errorhandler(ex)
        Finally
            log(1, "In dir1:" + dir1 + " dir2: " + dir2 + " Result=" + isEqualDir.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Adds the field when the name is new and otherwise overwrites its value, so a name never
    ''' appears twice. A Nothing collection is ignored.
    ''' </summary>
    Friend Sub addFieldToFieldColl(ByVal inName As String, ByVal inValue As Object, ByRef cFieldCollection As IFieldCollection)
        If Not cFieldCollection Is Nothing Then
            If cFieldCollection.getItemByName(inName) Is Nothing Then
                cFieldCollection.AddField(inName, inValue)
            Else
                cFieldCollection.getItemByName(inName).Value = inValue
            End If
        End If
    End Sub

    ' fast workaround
    Private Function getVaultViews() As IXPlmDocument

        ' Runs the "getVaultViews" transaction on every call, with no caching, in the
        ' getVaultViews context. If the transaction file has no such entry, a document without a
        ' parameter list is sent to the connector.
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 5)
        Dim pVaultViewsDoc As New CXPlmDocument

        pVaultViewsDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getVaultViews", Nothing)
        'REM invoke method in connector
        getVaultViews = pdmpConnectorInvoke(pVaultViewsDoc, g_ContextIdentifierEnum.getVaultViewsContext)
        logEnd(5)

    End Function


    ' fast workaround
    Public Function isDirectoryInAVault(baseDirectory As String) As Boolean
        ' Looks for any view path from the "Result" structure inside the directory. Both sides are
        ' upper-cased and end in exactly one separator. Example: base "C:\Vault\sub" becomes
        ' "C:\VAULT\SUB\" and view "c:\vault\" becomes "C:\VAULT\", which is contained, so the
        ' result is True. A view "C:\Vault" against base "C:\Vault2\x" gives "C:\VAULT\", which is
        ' not in "C:\VAULT2\X\". Nothing is caught here; exceptions reach the caller.
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 3)
        Dim viewsStructure As IStructure = getVaultViews().ParameterList.getStructure("Result")

        If viewsStructure.FieldCollection.Count > 0 Then
            Dim viewField As CalroTec.IField

            For Each viewField In viewsStructure.FieldCollection
                ' Contains rather than StartsWith, so a view path matches wherever it appears in
                ' the directory. Empty view entries are skipped so they cannot match everything.
                If Not String.IsNullOrEmpty(viewField.StringValue) AndAlso (baseDirectory.TrimEnd(IO.Path.DirectorySeparatorChar) + IO.Path.DirectorySeparatorChar).ToUpper().Contains(viewField.StringValue.ToUpper().TrimEnd(IO.Path.DirectorySeparatorChar) + IO.Path.DirectorySeparatorChar) Then
                    log(3, "Directory is in vault")
                    logEnd(3)
                    Return True
                End If
            Next
        End If

        log(3, "Directory is outside of the vault")
        logEnd(3)
        Return False
    End Function


    ''' <summary>
    ''' Tests the folder of the model, not the file name. An empty name gives False. Exceptions from
    ''' the view lookup are reported and also give False.
    ''' </summary>
    Friend Function modelInVault(ByVal modelFullName As String) As Boolean
        modelInVault = False

        Try
            If Not String.IsNullOrEmpty(modelFullName) Then
                modelInVault = isDirectoryInAVault(Path.GetDirectoryName(modelFullName))
            End If
        Catch ex As Exception
            errorhandler(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when LocalVaultDir is not set or the model does not begin with it. Otherwise
    ''' it returns what GetPathByFullname gives for the model. The test is a plain case-insensitive
    ''' prefix, with no separator handling.
    ''' </summary>
    Public Function getBaseDirectory(aModelFullName As String) As String
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)
        getBaseDirectory = Nothing

        If LocalVaultDir Is Nothing Then
            logEnd(10)
            Exit Function
        End If

        If aModelFullName.StartsWith(LocalVaultDir, StringComparison.InvariantCultureIgnoreCase) Then
            getBaseDirectory = pUtilities.GetPathByFullname(aModelFullName)
        End If

        logEnd(10)

    End Function

#End Region
    


#Region "Session Management"

    ' CurrentSessionName = 1. param for call of ReserveDocument....
    Private Sub setCurrentSessionName()

        ' Builds each session name only while it is empty, so a name stays fixed for the whole
        ' connection. Without a vault folder only CurrentSessionName is cleared; the full-name
        ' variant is left as it is.
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)

        If Not String.IsNullOrEmpty(LocalVaultDir) Then
            'build differs: CurrentSessionName with Username - CurrentSessionNameWithFullName with UserFullName(FirstName + Lastname)
            If String.IsNullOrEmpty(CurrentSessionName) Then
                ' The user name variant is the first parameter for document reservations. Example:
                ' host "PC1", user "User1" and vault "C:\Vault\" give "|pc1|user1|c:\vault|".
                CurrentSessionName = buildSessionName(Dns.GetHostName(), CurrentUser, LocalVaultDir)
                log(10, "Current session name is set to " + CurrentSessionName)
            End If

            If String.IsNullOrEmpty(CurrentSessionNameWithFullName) Then
                CurrentSessionNameWithFullName = buildSessionName(Dns.GetHostName(), CurrentUserFullName, LocalVaultDir)
                log(10, "Current session name (with full name) is set to " + CurrentSessionNameWithFullName)
            End If
        Else
            CurrentSessionName = Nothing
        End If

        logEnd(10)
    End Sub

    ''' <summary>
    ''' Rebuilds only when the name Is Nothing, so an empty string is returned as it is. Any
    ''' exception gives "" rather than propagating, which the caller treats as no session.
    ''' </summary>
    Private Function getCurrentSessionName() As String
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)

            If CurrentSessionName Is Nothing Then
                setCurrentSessionName()
            End If

            log(10, "Current Session name is " + CurrentSessionName)
            Return CurrentSessionName
        Catch
            log(10, "Exception in getCurrentSessionName")
            Return ""
        Finally
            logEnd(10)
        End Try
    End Function

    ''' <summary>
    ''' Unlike getCurrentSessionName this tests IsNullOrEmpty, so the empty string that disconnect
    ''' leaves behind triggers a rebuild.
    ''' </summary>
    Private Function getCurrentSessionNameWithFullName() As String
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)

            If String.IsNullOrEmpty(CurrentSessionNameWithFullName) Then
                setCurrentSessionName()
            End If

            log(10, "Current Session name (with full name) is " + CurrentSessionNameWithFullName)
            Return CurrentSessionNameWithFullName
        Catch
            log(10, "Exception in getCurrentSessionNameWithFullName")
            Return ""
        Finally
            logEnd(10)
        End Try
    End Function
#End Region

#Region "Builder Methods"

    ' build a standard session name
    Private Function buildSessionName(ByVal machine As String, ByVal user As String, ByVal dir As String) As String
        ' Joins machine, user and folder between "|" marks and lower-cases the result, so session
        ' names compare without regard to case. Only one trailing backslash is removed:
        ' "C:\Vault\" and "C:\Vault" both give "...|c:\vault|". dir must not be Nothing, since
        ' EndsWith is called on it; Nothing for machine or user just leaves that slot empty.
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)
        If dir.EndsWith("\") Then
            dir = dir.Remove(dir.Length - 1)
        End If
        buildSessionName = "|" + machine + "|" + user + "|" + dir + "|"
        logEnd(10)
        Return buildSessionName.ToLower()
    End Function


    ''' <summary>
    ''' isDrawing, isPart and isAssembly all compare the number from getModelType with one document
    ''' type constant. Exceptions are only logged, giving False, and getModelType itself reports a
    ''' non-numeric type and returns the unknown type.
    ''' </summary>
    Friend Function isDrawing(ByVal pDoc As IXPlmDocument) As Boolean
        isDrawing = False

        Try
            If getModelType(pDoc) = SolidEdgeDocumentTypeConstants.DraftDocument Then
                isDrawing = True
            End If
        Catch ex As Exception
            log(1, ex)
        End Try
    End Function

    Friend Function isPart(ByVal pDoc As IXPlmDocument) As Boolean
        isPart = False

        Try
            If getModelType(pDoc) = SolidEdgeDocumentTypeConstants.PartDocument Then
                isPart = True
            End If
        Catch ex As Exception
            log(1, ex)
        End Try
    End Function

    Friend Function isAssembly(ByVal pDoc As IXPlmDocument) As Boolean
        isAssembly = False

        Try
            If getModelType(pDoc) = SolidEdgeDocumentTypeConstants.AssemblyDocument Then
                isAssembly = True

            End If
        Catch ex As Exception
            log(1, ex)
        End Try
    End Function

    ''' <summary>
    ''' Checks only the direct children of pFather, comparing ModelName without regard to case. It
    ''' does not descend further. A Nothing pFather is logged and gives False.
    ''' </summary>
    Friend Function isChildOf(ByVal sChildName As String, ByVal pFather As IXPlmDocument) As Boolean
        isChildOf = False

        Try
            If Not pFather.Children Is Nothing Then
                For Each pChild As CXPlmDocument In pFather.Children
                    If stringEqualsIgnoreCase(pChild.ParameterList.FieldCollection.getItemByName2("ModelName"), sChildName) Then
                        isChildOf = True
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            log(1, ex)
        End Try
    End Function

    ' recursive parsing function to check if a model is in the structure more than once - to see if it is necessary to cache it...
    Friend Function CheckRecursion(ByVal pDoc As IXPlmDocument) As Boolean
        ' Walks each direct child separately with a new hashtable holding the root name and that
        ' child's name, so siblings never see each other and only the path from the root counts as
        ' a repeat. The results are ORed. Neither the root nor its direct children get a
        ' ModelRecursionFlag here; _CheckRecursion sets it on the levels below. A child whose name
        ' equals the root's makes Hashtable.Add throw; the message box is shown and the remaining
        ' children are skipped.
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 5)
        CheckRecursion = False
        Try
            If Not IsNothing(pDoc) AndAlso Not IsNothing(pDoc.Children) Then
                For Each pChild As IXPlmDocument In pDoc.Children
                    Dim lowerChildName As String = pChild.ParameterList.FieldCollection.getItemByName2("ModelName").ToLower()
                    Dim topHash As New Hashtable
                    topHash.Add(pDoc.ParameterList.FieldCollection.getItemByName2("ModelName").ToLower(), pDoc)
                    topHash.Add(lowerChildName, pChild)
                    CheckRecursion = CheckRecursion Or _CheckRecursion(pChild, topHash)
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly + vbCritical)
            log(1, ex)
        End Try
        logEnd(5)
    End Function

    ' recursive parsing function to check if assemblies within a part...
    Friend Function CheckForAssemblyDrivenGeometry(ByVal pDoc As IXPlmDocument, Optional ByRef pContextAssembly As IXPlmDocument = Nothing) As Boolean
        ' Looks for models that reappear on their own path below a part, and removes assembly
        ' children of parts that sit deeper than the repeat. When the
        ' AnnihilateInterPartForPerformance property is true, it returns True at once and the tree
        ' is not touched. pContextAssembly is ByRef: it is set to the root when the root is not a
        ' part, otherwise to the first assembly the recursion meets.
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 5)
        CheckForAssemblyDrivenGeometry = False
        Try
            If isAnnihilateInterPartForPerformance() Then
                Return True
            End If
            If Not IsNothing(pDoc) Then
                If Not isPart(pDoc) Then
                    pContextAssembly = pDoc
                End If
                If Not IsNothing(pDoc.Children) Then
                    ' The For upper bound is evaluated once, so removals can leave it above the
                    ' real count. The check below exits then. Example: with 3 children and child 2
                    ' removed, iCounter drops to 1 and the next pass reads index 2, which is the
                    ' former child 3. Index 3 is then above the new count of 2 and the loop ends.
                    For iCounter As Integer = 1 To pDoc.Children.Count
                        If iCounter > pDoc.Children.Count Then
                            ' current child was removed - point to next child item
                            Exit For
                        End If
                        Dim pChild As IXPlmDocument = pDoc.Children.Item(iCounter)
                        Dim lowerChildName As String = pChild.ParameterList.FieldCollection.getItemByName2("ModelName").ToLower()
                        Dim lBackRecursionLevel As Long = 0
                        ' Each child gets its own hashtable seeded with the root and the child, so
                        ' only ancestors count as repeats, as in CheckRecursion.
                        Dim topHash As New Hashtable
                        topHash.Add(pDoc.ParameterList.FieldCollection.getItemByName2("ModelName").ToLower(), pDoc)
                        topHash.Add(lowerChildName, pChild)
                        CheckForAssemblyDrivenGeometry = CheckForAssemblyDrivenGeometry Or _CheckForAssemblyDrivenGeometry(pChild, topHash, lBackRecursionLevel, pContextAssembly)
                        ' back recursion test: test if back-recursion level is set and if current pChild is an assembly and current parent (pDoc) document is a part
                        If isPart(pDoc) And isAssembly(pChild) And lBackRecursionLevel <> 0 AndAlso CLng(Val(pChild.ParameterList.FieldCollection.getItemByName2("ModelLevel"))) > lBackRecursionLevel Then
                            pDoc.Children.Remove(iCounter)
                            iCounter -= 1
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly + vbCritical)
            log(1, ex)
        End Try
        logEnd(5)
    End Function
    ''' <summary>
    ''' Recursive step of CheckForAssemblyDrivenGeometry. It returns True when a repeat of an
    ''' ancestor name was found anywhere below pDoc. lBackRecursionLevel reports to the caller the
    ''' ModelLevel of the ancestor that was repeated. The first assembly met sets pContextAssembly,
    ''' and later ones leave it unchanged.
    ''' </summary>
    Public Function _CheckForAssemblyDrivenGeometry(ByVal pDoc As IXPlmDocument, ByVal topHash As Hashtable _
                                           , ByRef lBackRecursionLevel As Long _
                                           , Optional ByRef pContextAssembly As IXPlmDocument = Nothing) As Boolean
        Dim iCounter As Integer
        Dim pChild As IXPlmDocument
        _CheckForAssemblyDrivenGeometry = False
        Try
            If Not IsNothing(pDoc) Then
                If isAssembly(pDoc) AndAlso IsNothing(pContextAssembly) Then
                    pContextAssembly = pDoc
                End If
                If Not IsNothing(pDoc.Children) Then
                    For iCounter = 1 To pDoc.Children.Count
                        If iCounter > pDoc.Children.Count Then
                            ' current child was removed - point to next child item
                            Exit For
                        End If
                        pChild = pDoc.Children.Item(iCounter)
                        Dim lowerChildName As String = pChild.ParameterList.FieldCollection.getItemByName2("ModelName").ToLower()
                        ' Each child works on a copy of the ancestor set, so names added for one
                        ' branch do not leak into its siblings.
                        Dim newHash As Hashtable = topHash.Clone()
                        log(5, lowerChildName)
                        ' A name already on the path is not descended into, which stops the walk
                        ' at a cycle.
                        If newHash.Contains(lowerChildName) Then
                            ' child found in the hierarchical path up to model --> store back recursion level for later usage, skip following models 
                            Dim pExistingModel As IXPlmDocument = newHash(lowerChildName)
                            ' A direct repeat overwrites the level outright, using the ancestor's
                            ' ModelLevel as stored in the hashtable.
                            lBackRecursionLevel = CLng(Val(pExistingModel.ParameterList.FieldCollection.getItemByName2("ModelLevel")))
                            _CheckForAssemblyDrivenGeometry = True
                        Else
                            newHash.Add(lowerChildName, pChild)
                            Dim lInnerBackRecursionLevel As Long
                            _CheckForAssemblyDrivenGeometry = _CheckForAssemblyDrivenGeometry Or _CheckForAssemblyDrivenGeometry(pChild, newHash, lInnerBackRecursionLevel, pContextAssembly)
                            ' Levels from deeper calls only replace the current level when it is 0
                            ' or the new one is smaller. Example: the current level is 0 and a
                            ' child reports 3, so it becomes 3; a later 2 replaces it; a later 5
                            ' does not.
                            If lInnerBackRecursionLevel <> 0 AndAlso (lInnerBackRecursionLevel < lBackRecursionLevel Or lBackRecursionLevel = 0) Then
                                lBackRecursionLevel = lInnerBackRecursionLevel
                            End If
                            ' back recursion test: test if back-recursion level is set and if current pChild is an assembly and current parent (pDoc) document is a part
                            If isPart(pDoc) And isAssembly(pChild) And lInnerBackRecursionLevel <> 0 AndAlso CLng(Val(pChild.ParameterList.FieldCollection.getItemByName2("ModelLevel"))) > lInnerBackRecursionLevel Then
                                ' The removal step is the same as in
                                ' CheckForAssemblyDrivenGeometry: decrementing iCounter makes the
                                ' next pass read the child that moved into the freed index.
                                pDoc.Children.Remove(iCounter)
                                iCounter -= 1
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            log(1, ex)
        End Try

    End Function

    Public Function _CheckRecursion(ByVal pDoc As IXPlmDocument, ByVal topHash As Hashtable) As Boolean
        ' Marks every model below pDoc with ModelRecursionFlag "0", or "1" when its name already
        ' occurs on the path above it, and cuts the tree at such repeats. The result stays True
        ' unless an exception occurs somewhere below, since the results are combined with And.
        _CheckRecursion = False
        Dim pField As IField
        Try
            If Not IsNothing(pDoc) Then
                ' put hash for this model
                ' if called for a child put hash as clone of parent's hash (so it contains the full upper hierarchy)
                ' check if model is in the hash
                If isAssembly(pDoc) Then
                    Dim pConfigDoc As CXPlmDocument = makeConfigDoc(pDoc)
                    If Not pConfigDoc Is Nothing Then
                        If pDoc.Children Is Nothing Then
                            pDoc.Children = New CXPlmDocumentCollection
                        End If
                        pDoc.Children.Add(pConfigDoc)
                    End If
                End If

                _CheckRecursion = True
                If Not IsNothing(pDoc.Children) Then
                    ' pDoc can be a dummy piSubModel => dummy documents have no recrusion
                    For Each pChild As IXPlmDocument In pDoc.Children
                        Dim lowerChildName As String = pChild.ParameterList.FieldCollection.getItemByName2("ModelName").ToLower()
                        pField = New CField
                        pField.Name = "ModelRecursionFlag"
                        pField.Value = "0" ' no recursion

                        ' A copy per child keeps each branch's path separate, so the same model
                        ' under two different parents is not treated as a repeat.
                        Dim newHash As Hashtable = topHash.Clone()
                        log(5, lowerChildName)
                        ' Example: in A -> B -> A, at B the set holds A and B. The inner A gets
                        ' flag "1" and loses its children but stays in the tree, so the cycle ends
                        ' there.
                        If newHash.Contains(lowerChildName) Then
                            ' child found in the hierarchical path up to model --> do not recurse into it.
                            ' Instead, remove its children (they are probably all there, controversy back recursion),
                            ' but preserve the file name.
                            pField.Value = "1"
                            ' have and keep filename
                            pChild.Children = Nothing
                        Else
                            ' add current model...
                            newHash.Add(lowerChildName, pChild)
                            ' recurse into it.
                            _CheckRecursion = _CheckRecursion And _CheckRecursion(pChild, newHash)
                        End If
                        ' Update2 writes the flag into the child's fields; this runs for repeats
                        ' and non-repeats alike.
                        pChild.ParameterList.FieldCollection.Update2(pField)
                    Next
                End If
            End If
        Catch ex As Exception
            log(1, ex)
            _CheckRecursion = False
        End Try
    End Function

    Friend Function getSolidEdgeProcId() As Integer
        ' Returns the Id of the first entry in the array of processes named "Edge". It returns 0
        ' when there is none or when an exception is logged.
        getSolidEdgeProcId = 0

        Try
            Dim processId As Integer = 0
            Dim procArray As Process() = Process.GetProcessesByName("Edge")

            If procArray.Count > 0 Then
                ' take only first process => crash situations should be reseted (task manager --> kill!)
                processId = procArray.First().Id
                log(8, "SolidEdge Proc-Id = " & processId)
            Else
                ' all versions >= 2007 name the process edge
                ' if environent changes store a overwrite in config file
            End If

            getSolidEdgeProcId = processId
        Catch ex As Exception
            log(1, ex)
        End Try
    End Function


    'Windows Api defines
    Private Declare Function ShowWindow Lib "user32" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer
    Private Declare Function SetForegroundWindow Lib "user32" (ByVal handle As IntPtr) As Integer
    ''' <summary>
    ''' These declarations take window handles as Integer, so callers pass
    ''' MainWindowHandle.ToInt32(). SetForegroundWindow is the one that takes an IntPtr.
    ''' </summary>
    Public Declare Function IsIconic Lib "user32" (ByVal hwnd As Integer) As Boolean
    Private Declare Function AllowSetForegroundWindow Lib "user32" (ByVal dwProcessId As Integer) As Integer

    ' bring process app. to foreground
    Friend Function ShowPDMPSearchUI() As Boolean
        ' Brings to the front every process named "Search" whose file description contains the
        ' text tested below. Such a window is restored if minimized; otherwise it is given
        ' foreground rights and then raised. API failures are only logged, with Err.LastDllError.
        ' The result is True when at least one matching process was found, whatever the API calls
        ' returned. There is no Try, so an exception while reading a process's main module reaches
        ' the caller.
        ShowPDMPSearchUI = False

        Dim lastError As Long
        Dim iReturnValue As Integer
        Dim lReturnValue As Long
        Dim procArray As Process() = Process.GetProcessesByName("Search")

        If procArray.Count > 0 Then
            log(10, "Search process found.")

            For Each searchProcess As Process In procArray
                Dim version As FileVersionInfo = FileVersionInfo.GetVersionInfo(searchProcess.MainModule.FileName)

                If version IsNot Nothing AndAlso
                        Not String.IsNullOrEmpty(version.FileDescription) AndAlso
                        version.FileDescription.ToUpper().Contains("SOLIDWORKS PDM") Then


                    log(10, "Show Search process window.")

                    ' bring search process to foreground
                    If IsIconic(searchProcess.MainWindowHandle.ToInt32()) Then
                        ' 9 is the Windows show command that restores a minimized window to its
                        ' normal size and position.
                        iReturnValue = ShowWindow(searchProcess.MainWindowHandle.ToInt32(), 9)
                        log(10, "Return value of ShowWindow is " + iReturnValue.ToString())

                        If iReturnValue = 0 Then
                            lastError = Err.LastDllError()
                            log(10, "Error code of ShowWindow is " + lastError.ToString())
                        End If
                    Else
                        ' AllowSetForegroundWindow runs before SetForegroundWindow because Windows
                        ' limits which processes may take the foreground.
                        lReturnValue = AllowSetForegroundWindow(searchProcess.Id)
                        log(10, "Return value of AllowSetForegroundWindow is " + lReturnValue.ToString())

                        If lReturnValue = 0 Then
                            lastError = Err.LastDllError()
                            log(10, "Error code of AllowSetForegroundWindow is " + lastError.ToString())
                        End If

                        iReturnValue = SetForegroundWindow(searchProcess.MainWindowHandle)
                        log(10, "Return value of SetForegroundWindow is " + iReturnValue.ToString())

                        If iReturnValue = 0 Then
                            lastError = Err.LastDllError()
                            log(10, "Error code of SetForegroundWindow is " + lastError.ToString())
                        End If
                    End If

                    ShowPDMPSearchUI = True

                End If
            Next

        Else
            log(2, "Search process is not found.")
        End If
    End Function

    Friend Function isCheckedOut(ByVal pDoc As IXPlmDocument) As Boolean
        ' The document counts as checked out when its IsLocked field is "1" or "true" in any case;
        ' a missing field gives False. pDoc and its parameter list must not be Nothing.
        isCheckedOut = GetBoolFromStringVal(pDoc.ParameterList.FieldCollection.getItemByName2("IsLocked"))
    End Function

    'check if no update of connected PDMP assemblies
    Friend Function isAnnihilateInterPartForPerformance() As Boolean
        ' Reads the property through pUtilities; before pUtilities exists the ?. gives Nothing,
        ' which GetBoolFromStringVal turns into False. When this is true,
        ' CheckForAssemblyDrivenGeometry, CheckStructureForFOP and SecondTraverse skip their
        ' traversal work.
        Return GetBoolFromStringVal(pUtilities?.GetProperty("AnnihilateInterPartForPerformance"))
    End Function
    Friend Function isRefGetAllUsesPreTraversing() As Boolean
        ' Uses the same pattern with the RefGetAllUsesPreTraversing property: "1" or "true" gives
        ' True, and anything else, or a missing pUtilities, gives False.
        Return GetBoolFromStringVal(pUtilities?.GetProperty("RefGetAllUsesPreTraversing"))
    End Function

#End Region


#Region "Document Status"

    ''' <summary>
    ''' Rebuilds the lock owner's session name from the sellarioLock fields and compares it with
    ''' this session, first by user name and then by user full name. The own name loses its trailing
    ''' "|", so the test is a prefix match. With own "|pc1|user1|c:\vault|" and a lock path of
    ''' "c:\vault\sub", the lock name "|pc1|user1|c:\vault\sub|" starts with "|pc1|user1|c:\vault"
    ''' and counts as reserved here.
    ''' </summary>
    Friend Function isReservedInCurrentVault(ByVal pDoc As IXPlmDocument) As Boolean
        ' A missing document, parameter list or field collection gives False without touching the
        ' session names.
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 9)

        isReservedInCurrentVault = False

        If pDoc Is Nothing OrElse pDoc.ParameterList Is Nothing Then
            logEnd(9)
            Exit Function
        End If

        Dim pFieldCollection As IFieldCollection = pDoc.ParameterList.FieldCollection

        If pFieldCollection Is Nothing Then
            logEnd(9)
            Exit Function
        End If

        Dim sellarioComputer As String = pFieldCollection.getItemByName2("sellarioLockComputer")
        Dim sellarioUser As String = pFieldCollection.getItemByName2("sellarioLockUser")
        Dim sellarioPath As String = pFieldCollection.getItemByName2("sellarioLockPath")
        ' The lock owner's name goes through the same builder as the own session, so the
        ' lower-case form, the "|" marks and the single trailing backslash are handled alike on
        ' both sides.
        Dim lockSessionName As String = buildSessionName(sellarioComputer, sellarioUser, sellarioPath)

        ' getCurrentSessionName may build the name here on demand, which needs LocalVaultDir from
        ' connect; when not connected the name stays empty and only the full-name test can still
        ' succeed.
        Dim sessionName As String = getCurrentSessionName()

        ' Dropping the closing "|" is what turns the comparison into a prefix test on the vault
        ' folder, so locks in subfolders of the own vault match.
        If Not String.IsNullOrEmpty(sessionName) AndAlso sessionName.Length > 1 Then
            sessionName = sessionName.Remove(sessionName.Length - 1)
        End If

        If Not String.IsNullOrEmpty(sessionName) AndAlso lockSessionName.StartsWith(sessionName, StringComparison.InvariantCultureIgnoreCase) Then
            isReservedInCurrentVault = True
        Else
            ' needed for reserving in server farm
            Dim sessionNameWithFullName As String = getCurrentSessionNameWithFullName()

            If Not String.IsNullOrEmpty(sessionNameWithFullName) AndAlso sessionNameWithFullName.Length > 1 Then
                sessionNameWithFullName = sessionNameWithFullName.Remove(sessionNameWithFullName.Length - 1)
            End If

            If Not String.IsNullOrEmpty(sessionNameWithFullName) AndAlso lockSessionName.StartsWith(sessionNameWithFullName, StringComparison.InvariantCultureIgnoreCase) Then
                isReservedInCurrentVault = True
            End If
        End If

        log(10, "Result: " + isReservedInCurrentVault.ToString)

        logEnd(9)
    End Function

#End Region


#Region "Transactions"


    ''' <summary>
    ''' Returns True when the transaction file has an entry for aliasname and False when it has none
    ''' or the lookup throws. The Finally block logs the outcome in every case.
    ''' </summary>
    Friend Function transactionExists(ByVal aliasname As String) As Boolean
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)
        transactionExists = True
        Try
            Dim pParameterList As IParameterList = pUtilities.GetXmlParameterList(transactionFile, aliasname, Nothing)
            If Not pParameterList Is Nothing Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            transactionExists = False
        Finally
            log(10, aliasname + " exist=" + transactionExists.ToString())
            logEnd(10)
        End Try
    End Function

    ' makes a temporary subdir and returns it's fully qualified name
    Public Function createTempSubDir() As String
        ' Creates a folder named by a new GUID from pUtilities under the user's temp path and
        ' returns its full path. It returns an empty string if creation fails, after the exception
        ' is reported.
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)
        createTempSubDir = String.Empty
        Try
            Dim newGuid As String = pUtilities.CreateGuid()
            Dim newName As String = Path.Combine(Path.GetTempPath(), newGuid)
            Dim newDirInfo As DirectoryInfo = System.IO.Directory.CreateDirectory(newName)
            If newDirInfo.Exists Then
                createTempSubDir = newName
            End If
        Catch ex As Exception
            errorhandler(ex)
        Finally
            log(10, "New Temp Sub Dir: " + createTempSubDir)
            logEnd(10)
        End Try
    End Function

#End Region

#Region "Document Builder"
    Friend Function getModelType(ByVal pDoc As IXPlmDocument) As Integer
        ' Converts the ModelType field with CInt. A missing or empty field gives the unknown
        ' document type. A non-numeric value throws, is reported, and also leaves the unknown
        ' type.
        getModelType = SolidEdgeDocumentTypeConstants.UnknownDocument

        Try
            Dim modelType As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelType")

            If Not String.IsNullOrEmpty(modelType) Then
                getModelType = CInt(modelType)
            End If
        Catch ex As Exception
            errorhandler(ex)
        End Try
    End Function

    Friend Function makeConfigDoc(ByVal pDoc As IXPlmDocument) As CXPlmDocument
        ' Builds a child document only for assemblies whose ModelCfgFullName names a file that
        ' exists on disk. In all other cases it returns Nothing. The fields match
        ' makeDocFromFullName: ModelName is the file name part, quantity "0", recursion flag "0"
        ' and caching on.
        makeConfigDoc = Nothing

        Try
            Dim cfgModelName As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelCfgFullName")
            Dim modelType As Integer = getModelType(pDoc)
            If modelType <> SolidEdgeDocumentTypeConstants.AssemblyDocument Then
                log(7, "No Config file for this type:" + modelType.ToString())
                Exit Function
            End If
            ' is it a valid file name ?
            If Not String.IsNullOrEmpty(cfgModelName) AndAlso System.IO.File.Exists(cfgModelName) Then
                Dim quantityOfModel As String = "0"

                makeConfigDoc = New CXPlmDocument
                makeConfigDoc.ParameterList = New CParameterList
                makeConfigDoc.ParameterList.FieldCollection.AddField("ModelFullName", cfgModelName)

                Dim cfgName As String = Path.GetFileName(cfgModelName)
                makeConfigDoc.ParameterList.FieldCollection.AddField("ModelName", cfgName)
                makeConfigDoc.ParameterList.FieldCollection.AddField("ModelQuantity", quantityOfModel)
                makeConfigDoc.ParameterList.FieldCollection.AddField("ModelRecursionFlag", "0")
                ' Cache per default
                makeConfigDoc.ParameterList.FieldCollection.AddField("ModelDoCaching", "true")
            End If
        Catch ex As Exception
            errorhandler(ex)
        End Try

    End Function

    Friend Function makeDocFromFullName(ByVal sModelFullName As String) As CXPlmDocument
        ' Builds a document with the default fields from a full path. Example: "C:\Vault\a.par"
        ' gives ModelName "a.par", ModelQuantity "0", ModelRecursionFlag "0" and ModelDoCaching
        ' "true". An empty or Nothing path returns Nothing.
        makeDocFromFullName = Nothing

        Try
            If Not String.IsNullOrEmpty(sModelFullName) Then
                Dim quantityOfModel As String = "0"

                makeDocFromFullName = New CXPlmDocument
                makeDocFromFullName.ParameterList = New CParameterList
                makeDocFromFullName.ParameterList.FieldCollection.AddField("ModelFullName", sModelFullName)

                Dim fileName As String = Path.GetFileName(sModelFullName)
                makeDocFromFullName.ParameterList.FieldCollection.AddField("ModelName", fileName)
                makeDocFromFullName.ParameterList.FieldCollection.AddField("ModelQuantity", quantityOfModel)
                makeDocFromFullName.ParameterList.FieldCollection.AddField("ModelRecursionFlag", "0")
                ' Cache per default
                makeDocFromFullName.ParameterList.FieldCollection.AddField("ModelDoCaching", "true")
            End If
        Catch ex As Exception
            errorhandler(ex)
        End Try
    End Function

#End Region

#Region "ErrorMessage - Global Service"

    Public Function getErrorMessageFromGlobalSource() As String
        ' Reads the error text from wherever setErrorMessageToGlobalSource wrote it. When
        ' PDMPUseFileForErrorMessageTransfer is empty or not true, it reads the ErrorMessage field
        ' of the global service; otherwise it reads the whole of ErrorMessage.txt in the temp
        ' folder. Every exception, such as a missing file or no global service yet, is swallowed
        ' and gives Nothing.
        getErrorMessageFromGlobalSource = Nothing
        Try
            Dim prop As String = xplmApp.GetProperty("PDMPUseFileForErrorMessageTransfer")

            If String.IsNullOrEmpty(prop) OrElse Not GetBoolFromStringVal(prop) Then
                Dim iFieldColl As IFieldCollection = xplmGlobalService.FieldCollection

                If Not iFieldColl Is Nothing Then
                    getErrorMessageFromGlobalSource = iFieldColl.getItemByName2("ErrorMessage")
                End If
            Else
                Using sr As New StreamReader(Path.Combine(Path.GetTempPath(), "ErrorMessage.txt"))
                    getErrorMessageFromGlobalSource = sr.ReadToEnd()
                End Using
            End If
        Catch ex As Exception
        End Try
    End Function

    Public Sub setErrorMessageToGlobalSource(ByVal errorConvertingFile As String)
        ' Uses the same property switch as the reader. In service mode the service and its field
        ' collection are created on first use, and new text is appended to any existing text on a
        ' new line: "A" followed by "B" gives "A", a newline and "B". In file mode a line is
        ' appended to ErrorMessage.txt. All exceptions are swallowed.
        Try
            Dim prop As String = xplmApp.GetProperty("PDMPUseFileForErrorMessageTransfer")

            If String.IsNullOrEmpty(prop) OrElse Not GetBoolFromStringVal(prop) Then
                If xplmGlobalService Is Nothing Then
                    xplmGlobalService = New XPlmComService.CGlobalService
                End If

                If xplmGlobalService.FieldCollection Is Nothing Then
                    xplmGlobalService.FieldCollection = New CFieldCollection
                End If

                Dim pField As IField = xplmGlobalService.FieldCollection.getItemByName("ErrorMessage")

                If pField Is Nothing Then
                    pField = New CField
                    pField.Name = "ErrorMessage"
                    pField.Value = errorConvertingFile
                    xplmGlobalService.FieldCollection.Add(pField)
                Else
                    pField.Value = pField.StringValue + Environment.NewLine + errorConvertingFile
                End If
            Else
                Using sw As New StreamWriter(Path.Combine(Path.GetTempPath(), "ErrorMessage.txt"), True)
                    sw.WriteLine(errorConvertingFile)
                End Using
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub resetErrorMessageInGlobalSource()
        ' Only the temp file is deleted; the ErrorMessage field in the global service keeps its
        ' text.
        Try
            Dim errorFilePath As String = Path.Combine(Path.GetTempPath(), "ErrorMessage.txt")

            If pUtilities.FileExist2(errorFilePath) Then
                File.Delete(errorFilePath)
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Logging"

    Friend Sub logStart(ByVal method As System.Reflection.MethodBase, ByVal level As Integer)
        ' All log helpers are no-ops until comLog exists and is enabled, so they are safe to call
        ' before initLogging. Callers pair logStart with logEnd at the same level to keep the
        ' nesting in the log.
        If comLog?.Enabled Then
            comLog.Enter(pdmpLoggingTagName, level, method.Name)
        End If
    End Sub

    ''' <summary>
    ''' The level defaults to 1, so a bare logEnd closes a level 1 section.
    ''' </summary>
    Friend Sub logEnd(Optional ByVal level As Integer = 1)
        If comLog?.Enabled Then
            comLog.Leave(pdmpLoggingTagName, level)
        End If
    End Sub

    Friend Sub log(ByVal level As Integer, ByVal message As String)
        If comLog?.Enabled Then
            comLog.WriteInfo(pdmpLoggingTagName, level, message)
        End If
    End Sub

    Friend Sub log(ByVal level As Integer, ByVal parameterList As IParameterList)
        If comLog?.Enabled Then
            comLog.WriteParameterList(pdmpLoggingTagName, level, parameterList, True)
        End If
    End Sub

    ''' <summary>
    ''' With toXml False, the message and the list's ToString go out as one info line. With toXml
    ''' True, a non-empty message is written first and the list is then written as a structured
    ''' dump. The field collection and structure collection overloads below follow the same rule.
    ''' </summary>
    Friend Sub log(ByVal level As Integer, ByVal message As String, ByVal paramList As IParameterList, Optional ByVal toXml As Boolean = True)
        If comLog?.Enabled Then
            If Not toXml Then
                comLog.WriteInfo(pdmpLoggingTagName, level, message + paramList.toString())
            Else 'toXml
                If Not String.IsNullOrEmpty(message) Then
                    comLog.WriteInfo(pdmpLoggingTagName, level, message)
                End If
                comLog.WriteParameterList(pdmpLoggingTagName, level, paramList, toXml)
            End If 'toXml
        End If
    End Sub

    Friend Sub log(ByVal level As Integer, ByVal message As String, ByVal fieldColln As IFieldCollection, Optional ByVal toXml As Boolean = True)
        If comLog?.Enabled Then
            If Not toXml Then
                comLog.WriteInfo(pdmpLoggingTagName, level, message + fieldColln.toString())
            Else 'toXml
                If Not String.IsNullOrEmpty(message) Then
                    comLog.WriteInfo(pdmpLoggingTagName, level, message)
                End If
                comLog.WriteFieldCollection(pdmpLoggingTagName, level, fieldColln, toXml)
            End If 'toXml
        End If
    End Sub

    Friend Sub log(ByVal level As Integer, ByVal message As String, ByVal structColln As IStructureCollection, Optional ByVal toXml As Boolean = True)
        If comLog?.Enabled Then
            If Not toXml Then
                comLog.WriteInfo(pdmpLoggingTagName, level, message + structColln.toString())
            Else 'toXml
                If Not String.IsNullOrEmpty(message) Then
                    comLog.WriteInfo(pdmpLoggingTagName, level, message)
                End If
                comLog.WriteStructureCollection(pdmpLoggingTagName, level, structColln, toXml)
            End If 'toXml
        End If
    End Sub

    Friend Sub log(ByVal level As Integer, ByVal message As String, ByVal doc As IXPlmDocument, ByVal depth As Integer)
        If comLog?.Enabled Then
            If Not String.IsNullOrEmpty(message) Then
                comLog.WriteInfo(pdmpLoggingTagName, level, message)
            End If
            ' depth is passed straight to the log manager to limit how far the document tree is
            ' written.
            comLog.WriteXPlmDocument(pdmpLoggingTagName, level, doc, depth, True)
        End If
    End Sub

    Friend Sub log(ByVal level As Integer, ByVal ex As Exception)
        If comLog?.Enabled Then
            ' ex.ToString includes the exception type, message and stack trace, not just the
            ' message.
            comLog.WriteError(pdmpLoggingTagName, level, ex.ToString)
        End If
    End Sub

#End Region

#Region "Module Management "

    '****************************************************************************************
    '                        PDM PLM INTERFACE INTEGRATION
    '****************************************************************************************

    'getGenericPlmInterface
    Friend Function getGenericPlmInterface(ByVal pInput As CalroTec.IParameterList, ByVal pOutput As CalroTec.IParameterList) As Boolean
        ' Runs only when pInput is set; its content is not otherwise read. The
        ' GetGenericPlmInterface transaction is sent straight to pdmpConnector.InvokeMethod, not
        ' through pdmpConnectorInvoke, so no context is set and the result is not logged. The
        ' returned fields are merged into pOutput. It returns True even when the transaction entry
        ' is missing.
        getGenericPlmInterface = False

        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)

            If Not pInput Is Nothing Then
                Dim parameterList As CalroTec.IParameterList = pUtilities.GetXmlParameterList(transactionFile, "GetGenericPlmInterface", Nothing)

                If Not parameterList Is Nothing Then
                    Dim oParam As CalroTec.IParameterList = pdmpConnector.InvokeMethod(parameterList)
                    oParam.FieldCollection.getItemByName("GENERIC_PLM_INTERFACE")
                    pOutput.FieldCollection.Update(oParam.FieldCollection)
                End If
            End If

            getGenericPlmInterface = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(10)
        End Try
    End Function

    'showSearchTool
    Friend Function openPdmpToolForSearching(ByVal pInput As CalroTec.IParameterList, ByVal pOutput As CalroTec.IParameterList) As Boolean
        ' Uses the same pattern as getGenericPlmInterface with the showSearchTool transaction,
        ' wrapped in a document. The connector's result is ignored. It returns True unless an
        ' exception is reported.
        openPdmpToolForSearching = False

        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)

            If Not pInput Is Nothing Then
                Dim parameterList As CalroTec.IParameterList = pUtilities.GetXmlParameterList(transactionFile, "showSearchTool", Nothing)

                If Not parameterList Is Nothing Then
                    Dim pDoc As IXPlmDocument = New CXPlmDocument
                    pDoc.ParameterList = parameterList
                    pdmpConnector.InvokeMethod(pDoc)
                End If
            End If

            openPdmpToolForSearching = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(10)
        End Try
    End Function

    ' small helper function
    Friend Function GetBoolFromStringVal(ByVal booleanString As String) As Boolean
        ' Only "1" and "true" in any case give True. Examples: "TRUE" is True; "0", "yes", " true"
        ' and Nothing are all False.
        GetBoolFromStringVal = False

        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)

        log(10, "Input string: " + booleanString)

        If String.IsNullOrEmpty(booleanString) Then
            logEnd(10)
            Exit Function
        End If

        If Len(booleanString) = 1 Then
            If booleanString = "1" Then
                GetBoolFromStringVal = True
            End If
        ElseIf booleanString.ToLower() = "true" Then
            GetBoolFromStringVal = True
        End If

        logEnd(10)
    End Function

    Friend Function getErrorHandlerType() As Integer
        ' Parses PDMPErrorSilent as a whole number: "1" sends messages to errorMessage instead of
        ' a dialog. A missing or non-numeric value, or an error while reading it, leaves 0, which
        ' shows message boxes.
        getErrorHandlerType = 0

        Try
            Dim sError As String = xplmApp.GetProperty("PDMPErrorSilent")
            If Not String.IsNullOrEmpty(sError) Then
                getErrorHandlerType = System.Convert.ToInt32(sError)
            End If
        Catch
        End Try
    End Function


    ' dump object for debugging purposes
    Public Sub DumpDocumentSmall(ByRef pDoc As IXPlmDocument, ByVal level As Long)
        ' Copies six identifying fields of the document into a new collection and writes them as
        ' one level 1 entry. The document's parameter list must be set.
        Dim pFieldCollection As New CFieldCollection
        Dim pField As IField
        pField = pDoc.ParameterList.FieldCollection.getItemByName("ModelName")
        pFieldCollection.Update2(pField)
        pField = pDoc.ParameterList.FieldCollection.getItemByName("ModelLevel")
        pFieldCollection.Update2(pField)
        pField = pDoc.ParameterList.FieldCollection.getItemByName("ModelType")
        pFieldCollection.Update2(pField)
        pField = pDoc.ParameterList.FieldCollection.getItemByName("ModelRecursionFlag")
        pFieldCollection.Update2(pField)
        pField = pDoc.ParameterList.FieldCollection.getItemByName("ModelIsDocumentFOP")
        pFieldCollection.Update2(pField)
        pField = pDoc.ParameterList.FieldCollection.getItemByName("LinkType")
        pFieldCollection.Update2(pField)
        log(1, "", pFieldCollection)
    End Sub
    Public Sub DumpDocumentSructureSmall(ByRef pDoc As IXPlmDocument, ByVal level As Long)
        ' Dumps the document and then each child depth-first. Each call opens its own log section,
        ' so the log nesting follows the tree.
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        DumpDocumentSmall(pDoc, level)
        ' recurse over attached documents if existing
        If Not IsNothing(pDoc.Children) Then
            For Each pChildDoc As IXPlmDocument In pDoc.Children
                DumpDocumentSructureSmall(pChildDoc, level + 1)
            Next
        End If
        logEnd(1)
    End Sub

    Public Sub setDataTreeListView(ByVal pModelDoc As Object)
        ' Runs only when edge-bar page identifiers are set. It takes the given model, or the
        ' active one, and exits quietly when the model is outside the vault or connect fails. It
        ' then traverses the model with no components and no properties, wraps the result under an
        ' empty root document and hands that tree to the add-in for each page. Every exception is
        ' swallowed.
        Try
            If Not g_EdgeBarPageIdentifier Is Nothing AndAlso g_EdgeBarPageIdentifier.Count > 0 Then

                Dim modelDoc As Object
                If Not pModelDoc Is Nothing Then
                    modelDoc = pModelDoc
                Else
                    modelDoc = xplmSolidEdge.GetActiveDocument
                End If

                Dim sModelFullName As String = xplmSolidEdge.GetFullName(modelDoc)
                log(1, "FullName: " & sModelFullName)

                If Not modelInVault(sModelFullName) Then
                    log(2, "Open of (" & sModelFullName & ") from outside SW PDM")
                    Exit Sub
                End If

                If Not connect(sModelFullName) Then
                    log(2, "Connect(" & sModelFullName & ") fails")
                    Exit Sub
                End If

                Dim pOptions As New XPlmSolidEdgeConnector.SolidEdgeTraverseOptions
                pOptions.Components = False
                pOptions.Properties = False
                pOptions.ShowProgressControl = True
                'Workaound
                pOptions.Level = 2

                pOptions.Filter = New CFieldCollection
                'models reserved in current vault but not in current session are cancelled without traverse
                ' controversy way as cancel all models reserved in other vaults
                pOptions.Filter.AddField("CancelBelowParts", "true")


                ' Temp variables for 1 level trav
                Dim pTravDoc As IXPlmDocument
                ' The returned tree goes under an empty root so the add-in receives a root whose
                ' children are the top models.
                pTravDoc = CType(xplmSolidEdge, XPlmSolidEdgeConnector.ISolidEdge).TraverseModelLite(sModelFullName, pOptions)

                Dim pTreeRoot As IXPlmDocument = New CXPlmDocument
                pTreeRoot.ParameterList = New CParameterList
                pTreeRoot.Children = New CXPlmDocumentCollection
                pTreeRoot.Children.Add(pTravDoc)

                Dim addin As Object = xplmSolidEdge.GetAddInObject("XPlmSolidEdgeAddin.XPlmAddIn")

                If addin Is Nothing Then
                    messageboxhandler("XPlmSolidEdgeAddin.XPlmAddIn not found", , vbCritical Or vbMsgBoxSetForeground)
                    Exit Sub
                End If

                ' addin.Object and the SetDataTreeListView call are late bound, so a missing
                ' member only shows up at run time and is then swallowed by the empty Catch.
                Dim plmAddin As Object = addin.Object

                For Each edgeBarField As IField In g_EdgeBarPageIdentifier
                    ' The view is set once per edge-bar page, using each field's value as the page
                    ' identifier.
                    plmAddin.SetDataTreeListView(modelDoc, edgeBarField.Value, pTreeRoot)
                Next

            End If

        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Functions for Visualization"

    ' is the model folder (like model libaries or under properties excluded folders), follows standard windows path for a folder {\folder\}
    Public Function isFolderIgnored(ByVal strModelFullName As String) As Boolean
        ' Returns False for files that do not exist. Each name from IgnoredFolderNames is wrapped
        ' in separators and searched in the full path with a case-sensitive Contains. Example:
        ' "Library" becomes "\Library\", which matches "C:\Vault\Library\a.par" but not
        ' "C:\Vault\library\a.par" or "C:\Vault\Library2\a.par". Errors while reading the
        ' IgnoreFolders entry are swallowed, and other exceptions are rethrown.
        Try
            isFolderIgnored = False
            If System.IO.File.Exists(strModelFullName) Then
                Dim ignoreFoldersPlist As IParameterList = Nothing
                Try
                    'closes missing config exception which comes from setting annihilate
                    ignoreFoldersPlist = pUtilities.GetXmlParameterList(transactionFile, "IgnoreFolders", Nothing)
                Catch ex As Exception

                End Try
                If Not ignoreFoldersPlist Is Nothing Then
                    Dim namesSt As IStructure = ignoreFoldersPlist.getStructure("IgnoredFolderNames")
                    If Not namesSt Is Nothing Then
                        Dim pathMark As String = IO.Path.DirectorySeparatorChar
                        For Each pField As IField In namesSt.FieldCollection
                            Dim currentName As String = pField.StringValue
                            Dim currentNamePattern As String = String.Format("{0}{1}{2}", pathMark, currentName, pathMark)
                            isFolderIgnored = strModelFullName.Contains(currentNamePattern)
                            If isFolderIgnored Then
                                Exit Function
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    Public Function getSelection(ByVal pAddin As Object) As IXPlmDocument
        ' Asks the add-in, late bound, for the selected documents and replaces the result's
        ' Children with the Flat list of each selected child, in selection order. It returns
        ' Nothing when there is no add-in or the selection has no children.
        Try
            getSelection = Nothing
            If Not pAddin Is Nothing Then
                Dim pDoc As IXPlmDocument = New CXPlmDocument
                getSelection = pAddin.GetSelectedDocuments(pDoc)
                If Not getSelection Is Nothing AndAlso Not getSelection.Children Is Nothing AndAlso getSelection.Children.Count > 0 Then
                    Dim pDocFlat As IXPlmDocumentCollection = New CXPlmDocumentCollection
                    For Each selectedDoc As IXPlmDocument In getSelection.Children
                        For Each flatDoc As IXPlmDocument In selectedDoc.Flat
                            pDocFlat.Add(flatDoc)
                        Next
                    Next
                    getSelection.Children = pDocFlat
                Else
                    getSelection = Nothing
                End If
            End If
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    Public Function isInvokeCanceled(ByVal pResultTable As CalroTec.ITable) As Boolean
        ' A missing result table counts as a cancelled call; any table, even an empty one, counts
        ' as not cancelled.
        Try
            isInvokeCanceled = True
            If Not pResultTable Is Nothing Then
                isInvokeCanceled = False
            End If
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

#End Region

#Region "For XPlmAddin"

    Public Function isDocumentInVault1(ByVal pDispatch As Object) As Boolean
        ' Without a document argument the active document is used; a failure to get it is ignored
        ' and gives False. The full name of the document is then checked with isDocumentInVault2.
        Try
            isDocumentInVault1 = False
            Dim sModelFullName As String = ""

            Dim bHasDoc As Boolean = False
            If pDispatch Is Nothing Then
                Try
                    pDispatch = xplmSolidEdge.GetActiveDocument
                Catch
                End Try
            End If
            If Not pDispatch Is Nothing Then
                sModelFullName = xplmSolidEdge.GetFullName(pDispatch)
                If Not String.IsNullOrEmpty(sModelFullName) Then
                    bHasDoc = True
                End If
            End If

            If bHasDoc Then
                isDocumentInVault1 = isDocumentInVault2(sModelFullName)
            End If
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' The vault views are fetched once, directly from pdmpConnector without setting a context, and
    ''' kept in m_pViews for every later call. When the transaction file has no getVaultViews entry,
    ''' it returns False and nothing is cached.
    ''' </summary>
    Public Function isDocumentInVault2(ByVal strModelFullName As String) As Boolean
        Try
            isDocumentInVault2 = False

            If Not String.IsNullOrEmpty(strModelFullName) Then
                If m_pViews Is Nothing Then
                    Dim pVaultViewsDoc As IXPlmDocument = New CXPlmDocument
                    pVaultViewsDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getVaultViews", Nothing)
                    If pVaultViewsDoc.ParameterList Is Nothing Then
                        Return False
                    End If
                    m_pViews = pdmpConnector.InvokeMethod(pVaultViewsDoc)
                End If
                If Not m_pViews Is Nothing AndAlso Not m_pViews.ParameterList Is Nothing Then
                    Dim viewsStructure As IStructure = m_pViews.ParameterList.getStructure("Result")
                    If Not viewsStructure Is Nothing Then
                        For Each viewField As IField In viewsStructure.FieldCollection
                            ' The view path must be followed by the directory separator (a backslash
                            ' on Windows). View "C:\Vault" matches "C:\Vault\a.par" but not
                            ' "C:\Vault2\a.par". The match ignores case and can occur anywhere in the name.
                            If viewField.StringValue IsNot Nothing AndAlso strModelFullName.ToUpper().Contains(String.Format("{0}{1}", viewField.StringValue.ToUpper(), IO.Path.DirectorySeparatorChar)) Then
                                isDocumentInVault2 = True
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            Throw
        Finally
        End Try

    End Function

#End Region

#Region "For FOP check in structure"
    Friend Function CheckStructureForFOP(ByVal pDoc As IXPlmDocument) As Boolean
        ' Sets ModelDoCaching to "true" and ModelRecursionFlag to "0" on every node of the tree,
        ' overwriting earlier values. A node whose ModelIsDocumentFOP is "2" or "6" has its
        ' children rebuilt by SecondTraverse before the walk goes into them, unless
        ' AnnihilateInterPartForPerformance is on. The root swallows exceptions, so only failures
        ' below it, reported by _CheckStructureForFOP, can make the result False.
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 5)
        'set initial true -> because every added child
        'will be set false, and AND-log. fucks up the truth
        CheckStructureForFOP = True
        Try
            If Not IsNothing(pDoc) Then
                Dim lowerCaseModelName As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelName").ToLower()
                Dim pDoCaching As New CField
                pDoCaching.Name = "ModelDoCaching"
                pDoCaching.Value = "true" ' per default cache possible for node
                pDoc.ParameterList.FieldCollection.Update2(pDoCaching)
                Dim pRecursionFlag As New CField
                pRecursionFlag.Name = "ModelRecursionFlag"
                pRecursionFlag.Value = "0" ' default
                pDoc.ParameterList.FieldCollection.Update2(pRecursionFlag)
                'no traverse if option AnnihilateInterPartForPerformance is true
                If Not isAnnihilateInterPartForPerformance() AndAlso _
                        (pDoc.ParameterList.FieldCollection.getItemByName2("ModelIsDocumentFOP") = "2" Or _
                            pDoc.ParameterList.FieldCollection.getItemByName2("ModelIsDocumentFOP") = "6") Then
                    ' SecondTraverse runs before the child loop, so the loop walks the children it
                    ' produced.
                    SecondTraverse(pDoc)
                End If
                If Not IsNothing(pDoc.Children) Then
                    For Each pChild As CalroTec.CXPlmDocument In pDoc.Children
                        CheckStructureForFOP = CheckStructureForFOP And _CheckStructureForFOP(pChild)
                    Next
                End If
            End If
        Catch ex As Exception
        End Try
        logEnd(5)
    End Function
    ' recursive parsing function to check closed edge closures for in-place documents
    Private Function _CheckStructureForFOP(ByVal pDoc As IXPlmDocument) As Boolean
        ' This is the recursive step of CheckStructureForFOP and follows the same rules. An
        ' exception here gives False, which the And passes up to every caller above it.
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 5)
        'set initial true -> because every added child
        'will be set false, and AND-log. fucks up the truth
        _CheckStructureForFOP = True
        Try
            If Not IsNothing(pDoc) Then
                Dim lowerCaseModelName As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelName").ToLower()
                Dim pDoCaching As New CField
                pDoCaching.Name = "ModelDoCaching"
                pDoCaching.Value = "true" ' per default cache possible for node
                pDoc.ParameterList.FieldCollection.Update2(pDoCaching)
                Dim pRecursionFlag As New CField
                pRecursionFlag.Name = "ModelRecursionFlag"
                pRecursionFlag.Value = "0" ' default
                pDoc.ParameterList.FieldCollection.Update2(pRecursionFlag)
                'no traverse if option AnnihilateInterPartForPerformance is true
                If Not isAnnihilateInterPartForPerformance() AndAlso _
                        (pDoc.ParameterList.FieldCollection.getItemByName2("ModelIsDocumentFOP") = "2" Or _
                            pDoc.ParameterList.FieldCollection.getItemByName2("ModelIsDocumentFOP") = "6") Then
                    SecondTraverse(pDoc)
                End If
                If Not IsNothing(pDoc.Children) Then
                    For Each pChild As CalroTec.CXPlmDocument In pDoc.Children
                        _CheckStructureForFOP = _CheckStructureForFOP And _CheckStructureForFOP(pChild)
                    Next
                End If
            End If
        Catch ex As Exception
            _CheckStructureForFOP = False
        End Try
        logEnd(5)
    End Function

    ' second traverse for closed due resolving
    ' in SOLIDWORKS the FOP has children at the as closed determined recursive levels
    ' in SolidEdge the FOP's has to be traversed at current level (Propertes = false / no Components)
    ' but the FOP is not closable - so it will be closed by SOLIDWORKS at open time...
    ' the traverse result has to be filtered by the rule that only the leading childs of the FOP has to be
    ' add to the children of the model (to protect doublets out of recursion)

    Private Function SecondTraverse(ByVal iDoc As IXPlmDocument) As Boolean
        ' Re-traverses one document and replaces its children with the traversed ones, minus those
        ' filtered out below. With AnnihilateInterPartForPerformance on, it returns True and
        ' leaves the children unchanged. Exceptions are swallowed and give False. If the traversal
        ' returns Nothing, the children have already been replaced by an empty collection when
        ' that happens.
        SecondTraverse = False
        Try
            Dim options As New XPlmSolidEdgeConnector.SolidEdgeTraverseOptions
            options.Level = 3
            options.Properties = False
            options.Components = False
            options.ShowProgressControl = False
            options.Filter = New CalroTec.CFieldCollection
            ' NotStartSolidEdge is passed through the filter so the traversal runs without
            ' starting the CAD application.
            options.Filter.AddField("NotStartSolidEdge", "true")

            If isAnnihilateInterPartForPerformance() Then
                Return True
            End If


            Dim pTravDoc As CalroTec.IXPlmDocument = CType(xplmSolidEdge, XPlmSolidEdgeConnector.ISolidEdge).TraverseModel21(iDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName"), options)
            iDoc.Children = New CXPlmDocumentCollection
            If Not pTravDoc.Children Is Nothing Then
                For Each pChild As CXPlmDocument In pTravDoc.Children
                    Dim lowerCaseChildName As String = pChild.ParameterList.FieldCollection.getItemByName2("ModelName").ToLower()

                    ' A child is dropped only when its ModelIsDocumentFOP is "4" or "6" and it
                    ' also has iDoc among its own direct children. Example: a "4" child that lists
                    ' iDoc is dropped; a "4" child that does not is kept; a "2" child is always
                    ' kept.
                    If Not (pChild.ParameterList.FieldCollection.getItemByName2("ModelIsDocumentFOP") = "4" Or
                        pChild.ParameterList.FieldCollection.getItemByName2("ModelIsDocumentFOP") = "6") OrElse Not isChildOf(iDoc.ParameterList.FieldCollection.getItemByName2("ModelName"), pChild) Then
                        iDoc.Children.Add(pChild)
                    End If
                Next
            End If
            SecondTraverse = True
        Catch ex As Exception
        End Try
    End Function

#End Region

#Region "Initialize"

    Public Function initLogging() As Boolean
        ' Creates the LogManager once. If logging is not yet enabled, it reads the logging
        ' properties, creating pUtilities and reading the configuration files when none exists,
        ' and starts the log. The log is only started when EnablePDMPLogging is true and
        ' PDMPLogFile is set. Without a file it returns True with logging still off.
        initLogging = False
        Try
            If comLog Is Nothing Then
                comLog = New LogManager
            End If

            Dim currentMethod As Reflection.MethodBase = Nothing
            currentMethod = System.Reflection.MethodBase.GetCurrentMethod()

            Dim statusMessage As String = Nothing
            If comLog?.Enabled Then
                statusMessage = "Log already Initialized"
            Else 'Log.Enabled

                'not set if api is outside of sw
                If pUtilities Is Nothing Then
                    pUtilities = New SolmeTro.CXPlmUtilities
                    pUtilities.ReadXmlConfigurationFiles()
                End If

                Dim pdmpEnableLogging As String = pUtilities?.GetProperty("EnablePDMPLogging")
                Dim pdmpLogLevel As String = pUtilities?.GetProperty("PDMPLogLevel")
                Dim pdmpLogFile As String = pUtilities?.GetProperty("PDMPLogFile")
                Dim pdmpIncludeDate As String = pUtilities?.GetProperty("PDMPLogIncludeDate")
                Dim pdmpLogType As String = pUtilities?.GetProperty("PDMPLogType")

                Dim enableLogging As Boolean = False
                If Not String.IsNullOrEmpty(pdmpEnableLogging) Then
                    ' Convert.ToBoolean accepts only "true" or "false" in any case; "1" throws
                    ' here and is reported, unlike GetBoolFromStringVal.
                    enableLogging = System.Convert.ToBoolean(pdmpEnableLogging)
                End If

                Dim logLevel As Integer = 0
                If Not String.IsNullOrEmpty(pdmpLogLevel) Then
                    logLevel = System.Convert.ToInt32(pdmpLogLevel)
                End If

                If enableLogging Then
                    If String.IsNullOrEmpty(pdmpLogFile) Then
                        initLogging = True
                        Exit Try
                    End If

                    If String.IsNullOrEmpty(pdmpLogType) Then
                        ' SharedXMLAppendLog is the default log type when PDMPLogType is not set.
                        pdmpLogType = "SharedXMLAppendLog"
                    End If

                    Dim logParams As IFieldCollection = New CFieldCollection
                    logParams.AddField("File", pdmpLogFile)
                    logParams.AddField("Type", pdmpLogType)
                    logParams.AddField("LogLevel", logLevel)
                    logParams.AddField("IncludeDate", pdmpIncludeDate)
                    logParams.AddField("Title", System.Reflection.Assembly.GetExecutingAssembly().FullName)
                    logParams.AddField("Version", String.Format("V.{0}", System.Reflection.Assembly.GetAssembly(GetType(CScriptEngine)).GetName().Version))

                    ' The tag name is registered before Create so that the entries written under
                    ' pdmpLoggingTagName are attributed to it.
                    comLog.RegisterName(pdmpLoggingTagName, pdmpLoggingTagName)
                    comLog.Create(logParams)
                    statusMessage = "XplmComLog was instantiated"
                End If
            End If
            'Log.Enabled
            logStart(currentMethod, 2)
            log(3, statusMessage)
            logEnd(2)
            initLogging = True
        Catch ex As Exception
            errorhandler(ex)
        End Try
    End Function
#End Region

    Public Function getDispatchpointer(ByVal pOpenDocs As CalroTec.IFieldCollection, ByVal strModelFullName As String) As Object
        ' The open-documents collection holds one field per document, named by full name and
        ' holding the document object as its value. The match ignores case through ToLower on both
        ' sides. It returns Nothing when there is no match or the collection is empty. A Nothing
        ' name throws, and the exception is rethrown.
        Try
            getDispatchpointer = Nothing
            If Not pOpenDocs Is Nothing AndAlso pOpenDocs.Count > 0 Then
                Dim lowerModelFullName As String = strModelFullName.ToLower()
                For Each pField As CalroTec.IField In pOpenDocs
                    If pField.Name.ToLower() = lowerModelFullName Then
                        getDispatchpointer = pField.Value
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

End Module
