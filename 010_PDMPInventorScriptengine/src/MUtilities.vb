' Wraps the script engine's session with the vault server and the CAD connector: it creates and
' releases module-wide COM objects, sets up logging from configuration, and builds request
' documents for the server connector. Each request is an XPlm document whose parameter list comes
' from getXMLParameterList, which prefers transaction text cached in TransactionParam by
' getTransactions and falls back to transactionFile. pdmpConnector.InvokeMethod sends the request,
' and replies are read by field name. initApplication must run before initInventorConnector,
' connect and the query helpers, since they use the objects it creates; initLogging may run
' earlier and creates its own utilities instance. The flags m_init and m_initInventorConnector
' make the init calls repeatable, and releaseApplication resets both.
Imports System.Net
Imports System.Reflection
Imports SolmeTro
Imports CalroTec
Imports PDMPInventorScriptengine.MAddin

''' <summary>
''' Module members are shared and reachable from the rest of the project without qualification, so
''' the fields and functions below act as process-wide state.
''' </summary>
Module MUtilities

#Region "Private parts"

    ''' <summary>
    ''' Cached reply of the getVaultViews transaction, filled by the first isDocumentInVault2 call
    ''' that gets an answer and reused after that; releaseApplication does not clear it.
    ''' </summary>
    Private m_pViews As IXPlmDocument
    ''' <summary>
    ''' Win32 ShowWindow from user32, used by openPdmpToolForSearching to restore a found search
    ''' window; the handle is declared as a 32-bit Integer, so the caller converts with ToInt32.
    ''' </summary>
    Private Declare Function ShowWindow Lib "user32" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer
    ''' <summary>
    ''' Win32 SetForegroundWindow, called after ShowWindow so the restored window also receives
    ''' focus.
    ''' </summary>
    Private Declare Function SetForegroundWindow Lib "user32" (ByVal handle As IntPtr) As Integer
    ''' <summary>
    ''' Set by initApplication once all COM objects exist and cleared by releaseApplication; while
    ''' True, initApplication skips creation and releaseApplication has objects to tear down.
    ''' </summary>
    Private m_init As Boolean = False

#End Region ' Private parts


    ''' <summary>
    ''' Guards initInventorConnector so DisplayAlerts and the parent window handle are set once per
    ''' application session; releaseApplication resets it together with m_init.
    ''' </summary>
    Private m_initInventorConnector As Boolean = False

    ''' <summary>
    ''' Reports the current VB Err state. Interactive mode shows a message box titled with message
    ''' PDMP0023; non-interactive mode stores the text in errorMessage for the caller. Err is then
    ''' cleared so a later check does not see the same error again. Nothing happens when Err.Number
    ''' is 0. Inside a Catch block the VB runtime fills Err from the caught exception, so Try/Catch
    ''' callers can use this overload as well.
    ''' </summary>
    Public Sub errorhandler()
        Dim msg As String
        If (Err().Number <> 0) Then

            'Get Errordescription
            msg = Err().Description

            'Normal Login
            If (errorHandlerType = EErrorHandlerType.EInteractive) Then
                'Display Message
                MsgBox(msg, MsgBoxStyle.Information, utilities.GetMessage("PDMP0023"))
            End If

            'Errorhandler for subfuntions
            If (errorHandlerType = EErrorHandlerType.ENonInteractive) Then
                'Get Errordescription
                errorMessage = msg
            End If

            'Clear Error objects
            Err.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Reports the same way as the parameterless overload, but takes the text from ex.Message and
    ''' leaves Err untouched. If errorHandlerType is neither of the two checked values, the message
    ''' is dropped.
    ''' </summary>
    Public Sub errorhandler(ByVal ex As Exception)

        Dim msg As String

        'Get Errordescription
        msg = ex.Message

        'Normal Login
        If (errorHandlerType = EErrorHandlerType.EInteractive) Then
            'Display Message
            MsgBox(msg, MsgBoxStyle.Information, utilities.GetMessage("PDMP0023"))
        End If

        'Errorhandler for subfuntions
        If (errorHandlerType = EErrorHandlerType.ENonInteractive) Then
            'Get Errordescription
            errorMessage = msg
        End If


    End Sub

    ''' <summary>
    ''' Initialise the Application"
    ''' </summary>
    ''' <returns>Returns true or false after success</returns>
    Public Function initApplication() As Boolean
        ' init
        initApplication = False
        ' Any failure jumps to err, where errorhandler reports it and Exit Function returns the
        ' False assigned above.
        On Error GoTo err

        ' Only the first call, or the first after releaseApplication, builds the objects; later
        ' calls go straight to Return True.
        If (Not m_init) Then

            logStart(System.Reflection.MethodBase.GetCurrentMethod, LOGLEVELS.LOGPROC)
            log(1, String.Format("ScriptengineID = {0}", m_ScriptengineID))

            ' app is produced by factory, so factory must exist first; releaseApplication destroys
            ' factory last, after dropping app.
            factory = New CXPlmClassFactoryClass()
            log(1, "XPlmFactory was instantiated")

            app = factory.Create()
            log(1, "XPlmCOMApplication was instantiated")

            ' Creates a fresh utilities instance even when initLogging already made one, so
            ' afterwards the module holds only this instance.
            utilities = New CXPlmUtilitiesClass()
            log(1, "XPlmUtilities was instantiated")

            pdmpConnector = New PDMPConnector.CPDMPConnector
            log(1, "PDMPConnector was instantiated")

            inventorConnector = New XPlmInventorConnector.CInventorClass()
            log(1, "XPlmInventorConnectors was instantiated")

            logEnd(LOGLEVELS.LOGPROC)

            ' Set last, so a failure in any creation above leaves m_init False, and the next call
            ' starts again from the beginning.
            m_init = True

        End If

        ' Return stops here so the block below runs only through the On Error jump.
        Return True
err:
        errorhandler()
        Exit Function

    End Function

    ''' <summary>
    ''' Initialise the logging"
    ''' </summary>
    ''' <returns>Returns true or false after success</returns>
    Public Function initLogging() As Boolean
        ' Starts as False; True is returned only at the end of the Try or on the early exit for a
        ' missing log file.
        initLogging = False
        Try

            ' comLog is created once and reused; the Enabled check below decides whether it still
            ' needs configuring.
            If (comLog Is Nothing) Then
                comLog = New XPlmComLog.LogManager
            End If

            Dim currentMethod As Reflection.MethodBase = Nothing
            currentMethod = System.Reflection.MethodBase.GetCurrentMethod

            Dim log_msg As String = Nothing
            ' An already enabled log is left as it is, so repeated calls do not create the log
            ' again; only a status line is written.
            If (comLog?.Enabled = True) Then
                log_msg = "Log already Initialized"
            Else

                'InitApplication is not called yet, so initialize the utilities object
                If (utilities Is Nothing) Then
                    ' utilities normally comes from initApplication; when logging is set up first,
                    ' an instance is built here and its XML configuration is read so GetProperty
                    ' can answer.
                    utilities = New CXPlmUtilitiesClass()
                    utilities.ReadXmlConfigurationFiles()
                End If

                ' The ?. guards yield Nothing if utilities is still Nothing; each missing property
                ' then falls back to the defaults below.
                Dim str_EnablePDMPLogging As String = utilities?.GetProperty("EnablePDMPLogging")
                Dim str_LogLevel As String = utilities?.GetProperty("PDMPLogLevel")
                Dim str_logFile As String = utilities?.GetProperty("PDMPLogFile")
                Dim str_IncludeDate As String = utilities?.GetProperty("PDMPLogIncludeDate")
                Dim str_Type As String = utilities?.GetProperty("PDMPLogType")

                Dim bool_EnablePDMPLogging As Boolean = False
                ' Convert.ToBoolean accepts only "True" or "False" in any letter case. Any other
                ' text throws and ends in the Catch, so initLogging returns False. A missing value
                ' leaves logging off.
                If (String.IsNullOrEmpty(str_EnablePDMPLogging) = False) Then
                    bool_EnablePDMPLogging = Convert.ToBoolean(str_EnablePDMPLogging)
                End If

                Dim int_LogLevel As Integer = 0
                If (String.IsNullOrEmpty(str_LogLevel) = False) Then
                    ' Convert.ToInt32 throws on non-numeric text such as "high", which also aborts
                    ' through the Catch; an absent level stays 0.
                    int_LogLevel = Convert.ToInt32(str_LogLevel)
                End If

                If (bool_EnablePDMPLogging) Then

                    ' Enabled without a file name still counts as success: the method returns True
                    ' at once, creates no log, and skips the status lines below.
                    If (String.IsNullOrEmpty(str_logFile)) Then
                        initLogging = True
                        Exit Function
                    Else

                        If (String.IsNullOrEmpty(str_Type)) Then
                            ' Default log type used when PDMPLogType is not set.
                            str_Type = "SharedXMLAppendLog"
                        End If

                        ' Settings handed to comLog.Create. LogLevel goes in as the parsed
                        ' integer, while IncludeDate is passed through as the raw string, which
                        ' may be Nothing.
                        Dim fieldcoll As IFieldCollection = New CFieldCollectionClass

                        fieldcoll.AddField("File", str_logFile)
                        fieldcoll.AddField("Type", str_Type)

                        fieldcoll.AddField("LogLevel", int_LogLevel)
                        fieldcoll.AddField("IncludeDate", str_IncludeDate)
                        fieldcoll.AddField("Title", System.Reflection.Assembly.GetExecutingAssembly.FullName)
                        fieldcoll.AddField("Version", String.Format("V.{0}", System.Reflection.Assembly.GetAssembly(GetType(CScriptEngine)).GetName().Version))
                        fieldcoll.AddField("UseSingletonLog", "true")

                        ' Registers pdmpLoggingTagName, the tag that every log helper in this
                        ' module writes under.
                        comLog.RegisterName(pdmpLoggingTagName, pdmpLoggingTagName)

                        comLog.Create(fieldcoll)
                        log_msg = "XplmComLog was instantiated"

                    End If

                End If

            End If

            ' Written after setup so the status line can land in the new log; log_msg stays
            ' Nothing when logging is switched off in configuration.
            logStart(currentMethod, LOGLEVELS.LOGPROC)
            log(LOGLEVELS.LOGMEDIUM, log_msg)
            logEnd(LOGLEVELS.LOGPROC)

            initLogging = True

        Catch
            ' Inside the Catch the VB runtime has set Err, so errorhandler reports this failure
            ' and the function returns False.
            errorhandler()
        End Try

    End Function

    ''' <summary>
    ''' Initialise the InventorConnector,;
    ''' windowHandle
    ''' </summary>
    ''' <returns>true or false after success</returns>
    Public Function initInventorConnector() As Boolean

        ' Relies on inventorConnector from initApplication; if it is Nothing, the property access
        ' below raises an error that lands in err, and the function returns False.
        initInventorConnector = False
        On Error GoTo err
        ' Ensures comLog exists even when initLogging has not run.
        If (comLog Is Nothing) Then

            comLog = New XPlmComLog.LogManager
        End If

        logStart(System.Reflection.MethodBase.GetCurrentMethod, LOGLEVELS.LOGPROC)
        log(1, String.Format("m_initInventorConnector = {0}", Convert.ToString(m_initInventorConnector)))

        ' First call only: turns on the connector's alert dialogs and stores the CAD window handle
        ' in ParentWindowHandle, which getParentWindowHandleDoc later packages for the server.
        If Not (m_initInventorConnector) Then

            inventorConnector.DisplayAlerts = True
            log(1, "DisplayAlerts was set to : true")

            ParentWindowHandle = inventorConnector.GetWindowHandle()
            log(1, "WindowHandle was determined")

            m_initInventorConnector = True

        End If

        logEnd(LOGLEVELS.LOGPROC)

        Return True
err:
        errorhandler()
        ' The error path also closes the log section opened above, keeping Enter and Leave entries
        ' paired.
        logEnd(LOGLEVELS.LOGPROC)
        Exit Function

    End Function

    Friend Function releaseLogging() As Boolean
        releaseLogging = False
        On Error GoTo err
        ' The Leave entry is written before Close, while the log is still open.
        logStart(System.Reflection.MethodBase.GetCurrentMethod, LOGLEVELS.LOGPROC)

        log(1, "PDMPLog will be released")

        logEnd(LOGLEVELS.LOGPROC)

        ' Setting comLog to Nothing lets a later initLogging build a fresh manager. If comLog is
        ' already Nothing, Close raises an error; errorhandler reports it and the function returns
        ' False.
        comLog.Close()
        comLog = Nothing

        Return True
err:
        errorhandler()
        Exit Function
    End Function

    ''' <summary>
    ''' releaseApplication
    ''' </summary>
    ''' <returns>true or false after success</returns>
    Public Function releaseApplication() As Boolean
        releaseApplication = False
        On Error GoTo err
        ' Does nothing and returns True when initApplication never completed.
        If m_init Then

            logStart(System.Reflection.MethodBase.GetCurrentMethod, LOGLEVELS.LOGPROC)

            'XplmInventorConnectors 
            inventorConnector.Quit()
            ' The connector is told to Quit before its reference is dropped; pdmpConnector,
            ' utilities and app are only set to Nothing.
            inventorConnector = Nothing
            log(1, "XPlmInventorConnectors were released")

            'PDMPConnector
            pdmpConnector = Nothing
            log(1, "PDMPConnector was released")

            'Utilites
            utilities = Nothing
            log(1, "XPlmUtilities was released")

            app = Nothing
            log(1, "XPlmCOMApplication was released")

            ' factory is the only object given an explicit Destroy; it is released after app,
            ' which it created.
            If (Not factory Is Nothing) Then
                factory.Destroy()
                factory = Nothing
            End If
            log(1, "XPlmFactory was released")

            logEnd(LOGLEVELS.LOGPROC)

            ' Both flags are reset so the next initApplication and initInventorConnector run their
            ' full setup again.
            m_init = False
            m_initInventorConnector = False

        End If

        Return True

err:
        errorhandler()
        Exit Function
    End Function

    ''' <summary>
    ''' Connect to PDM Professional
    ''' </summary>
    ''' <returns>True or False.</returns>
    Public Function connect(Optional ByVal strFileName As String = "") As Boolean
        ' Connects using parameters taken from a model: the given file name, else the active CAD
        ' document, else an empty ModelFullName when nothing is open. The filled connect template
        ' is sent as the head document. The vault, user and path details from the reply are stored
        ' in module-wide variables.
        Try
            logStart(MethodBase.GetCurrentMethod, LOGLEVELS.LOGPROC)

            Dim pDoc As IXPlmDocument
            ' pHeadDoc carries only the connect parameter list; pDoc serves merely as input for
            ' filling that list from the template.
            Dim pHeadDoc As IXPlmDocument = New CXPlmDocumentClass()

            ' connection from scriptengine
            If (Not String.IsNullOrEmpty(strFileName)) Then
                ' An explicit file name wins over the active document; for example,
                ' connect("C:\Vault\a.ipt") ignores whatever model is open.
                pDoc = New CXPlmDocumentClass
                pDoc.ParameterList = New CParameterListClass
                pDoc.ParameterList.FieldCollection.AddField("ModelFullName", strFileName)
            Else
                ' With no name, the active document from the connector is used; ?. yields Nothing
                ' if the connector itself is Nothing, which leads into the empty-name branch.
                pDoc = inventorConnector?.GetActiveDocument2()

                ' connection from MdiPdmpConnect_Click
                If (pDoc Is Nothing) Then
                    pDoc = New CXPlmDocumentClass
                    pDoc.ParameterList = New CParameterListClass
                    ' An empty ModelFullName still gives the template filling a field to read when
                    ' no model is open.
                    pDoc.ParameterList.FieldCollection.AddField("ModelFullName", "")
                End If
            End If

            Dim pConnectParList As IParameterList = getXMLParameterList("connect", pDoc)
            ' If there is no template for alias "connect", no request is sent and connect returns
            ' False.
            If (pConnectParList Is Nothing) Then
                Return False
            End If

            pHeadDoc.ParameterList = pConnectParList

            log(LOGLEVELS.LOGMEDIUM, "HEADDOCUMENT", pHeadDoc)

            ' A Nothing reply would raise on the next line; the Catch then logs the exception and
            ' rethrows it.
            Dim pResult As IXPlmDocument = pdmpConnector.InvokeMethod(pHeadDoc)

            ' Other checks use these module-wide values; for example, isCheckedOut builds its
            ' session strings from User, UserFullName and VaultFullPath.
            VaultName = pResult.ParameterList.FieldCollection.getItemByName2("Vault")
            VaultFullPath = pResult.ParameterList.FieldCollection.getItemByName2("VaultFullPath")
            User = pResult.ParameterList.FieldCollection.getItemByName2("User")
            UserID = pResult.ParameterList.FieldCollection.getItemByName2("UserID")
            UserFullName = pResult.ParameterList.FieldCollection.getItemByName2("UserFullName")

            log(LOGLEVELS.LOGMEDIUM, "OUTPUT", pResult)

            ' Each successful connect reloads the transaction dictionary into TransactionParam, so
            ' later getXMLParameterList calls can take templates from the server instead of from
            ' transactionFile.
            getTransactions()
            Return True

        Catch ex As Exception
            ' Logged at LOGPROC and rethrown unchanged; the Finally still writes the Leave entry,
            ' so the log stays balanced.
            log(LOGLEVELS.LOGPROC, ex)
            Throw
        Finally
            logEnd(LOGLEVELS.LOGPROC)
        End Try

    End Function

    ''' <summary>
    ''' Disconnect from PDM Professional
    ''' </summary>
    ''' <returns>True or False.</returns>
    Public Function disconnect() As Boolean
        Try
            logStart(MethodBase.GetCurrentMethod, LOGLEVELS.LOGPROC)

            Dim pHeadDoc As IXPlmDocument = New CXPlmDocumentClass()

            ' The disconnect template takes no model input, so Nothing is passed.
            Dim pDisconnectParList As IParameterList = getXMLParameterList("disconnect", Nothing)
            If (pDisconnectParList Is Nothing) Then
                Return False
            End If

            pHeadDoc.ParameterList = pDisconnectParList


            log(LOGLEVELS.LOGMEDIUM, "HEADDOCUMENT", pHeadDoc)

            Dim pResult As IXPlmDocument = pdmpConnector.InvokeMethod(pHeadDoc)

            ' Clears the session values set by connect; UserID and UserFullName keep their last
            ' values.
            VaultName = ""
            VaultFullPath = ""
            User = ""
            log(LOGLEVELS.LOGMEDIUM, "OUTPUT", pResult)

            Return True

        Catch ex As Exception
            log(LOGLEVELS.LOGPROC, ex)
            Throw
        Finally
            logEnd(LOGLEVELS.LOGPROC)
        End Try
    End Function

    ''' <summary>
    ''' Get the file details of the files inside of the Input-Collection (aDocs)
    ''' </summary>
    ''' <param name="aDocs">Document Collection</param>
    ''' <returns>returns IXPlmDocumentCollection</returns>
    Public Function getFileDetails(ByVal aDocs As IXPlmDocumentCollection) As IXPlmDocumentCollection
        ' Builds one request with a getFileDetails head and one getFileDetail child per input
        ' document, each filled from that document, and returns the children of the reply. An
        ' empty aDocs sends the head without children.
        Try

            Dim pHeadDoc As IXPlmDocument = New CXPlmDocument
            pHeadDoc.ParameterList = getXMLParameterList("getFileDetails", Nothing)

            For Each doc As IXPlmDocument In aDocs

                Dim pChildDoc As IXPlmDocument = New CXPlmDocument
                pChildDoc.ParameterList = getXMLParameterList("getFileDetail", doc)

                ' Children is created on the first document, so an empty input leaves it Nothing.
                If (pHeadDoc.Children Is Nothing) Then pHeadDoc.Children = New CXPlmDocumentCollection
                pHeadDoc.Children.Add(pChildDoc)

            Next

            Dim result As IXPlmDocument = pdmpConnector.InvokeMethod(pHeadDoc)
            ' Returns Nothing when the server returns nothing; otherwise it returns
            ' result.Children, which may itself be Nothing.
            If (result Is Nothing) Then Return Nothing
            Return result.Children

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Get the file details of the files inside of the Input-Collection (aDocs)
    ''' </summary>
    ''' <param name="aDocs">Document Collection</param>
    ''' <returns>returns IXPlmDocumentCollection</returns>
    Public Function getFileDetails_Bulk(ByVal aDocs As IXPlmDocumentCollection) As IXPlmDocumentCollection
        ' Same request shape as getFileDetails, but headed by the getFileDetails_Bulk template;
        ' isCheckedOut, updateInputDocuments and isFilelLocalModified use this variant.
        Try

            Dim pResultColl As IXPlmDocumentCollection = Nothing

            Dim pHeadDoc As IXPlmDocument = New CXPlmDocument
            pHeadDoc.ParameterList = getXMLParameterList("getFileDetails_Bulk", Nothing)

            For Each doc As IXPlmDocument In aDocs

                Dim pChildDoc As IXPlmDocument = New CXPlmDocument
                pChildDoc.ParameterList = getXMLParameterList("getFileDetail", doc)

                If (pHeadDoc.Children Is Nothing) Then pHeadDoc.Children = New CXPlmDocumentCollection
                pHeadDoc.Children.Add(pChildDoc)

            Next


            Dim result As IXPlmDocument = pdmpConnector.InvokeMethod(pHeadDoc)
            ' Both levels are checked so the caller gets Nothing, not an exception, when the reply
            ' or its children are missing.
            If (result IsNot Nothing) Then
                If (result.Children IsNot Nothing) Then
                    pResultColl = result.Children
                End If
            End If

            Return pResultColl

        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Checks If the Document is in a Vault
    ''' </summary>
    ''' <param name="pDispatch"></param>
    ''' <returns></returns>
    Public Function isDocumentInVault1(ByVal pDispatch As Object) As Boolean
        ' Resolves a CAD document object to its full path and hands the vault test to
        ' isDocumentInVault2; Nothing stands for the active document.
        Try
            Dim bResult As Boolean = False
            Dim objectReturned As Boolean = False
            Dim strFullName As String

            ' get active doc, when nothing was submitted
            If (pDispatch Is Nothing) Then

                Try
                    ' A failure to get the active document is swallowed and treated like no
                    ' document, which gives False.
                    pDispatch = inventorConnector.GetActiveDocument
                Catch ex As Exception

                End Try


            End If

            ' get full name
            If (Not pDispatch Is Nothing) Then
                strFullName = inventorConnector.GetFullName(pDispatch)

                ' An empty full name returns False without querying the server.
                If (Not String.IsNullOrEmpty(strFullName)) Then
                    objectReturned = True
                End If
            End If

            If (objectReturned = True) Then
                bResult = isDocumentInVault2(strFullName)
            End If

            Return bResult
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Checks If the Document is in a Vault
    ''' </summary>
    ''' <param name="strModelFullName">Full path of the file.</param>
    ''' <returns>Boolean value, Document in vault/ not in vault</returns> 
    Public Function isDocumentInVault2(ByVal strModelFullName As String) As Boolean

        ' Matching is a case-insensitive substring test for "<view>" plus the directory separator
        ' (a backslash on Windows) anywhere in the path.
        ' Example: view "C:\Vault" matches "c:\vault\parts\a.ipt" but not "C:\Vault2\a.ipt",
        ' because of the trailing backslash.
        Try
            'getVault Views
            Dim bResult As Boolean = False

            If (Not String.IsNullOrEmpty(strModelFullName)) Then
                Dim strLowModelFullName = strModelFullName.ToLower()

                ' The views are fetched once and cached in m_pViews; if the template is missing,
                ' the method returns False without caching, so the next call tries again.
                If (m_pViews Is Nothing) Then
                    Dim pDoc As IXPlmDocument
                    pDoc = New CXPlmDocumentClass

                    pDoc.ParameterList = getXMLParameterList("getVaultViews", Nothing)
                    If (pDoc.ParameterList Is Nothing) Then
                        Return False
                    End If

                    ' A Nothing reply leaves m_pViews Nothing, so the request is repeated on the
                    ' next call.
                    m_pViews = pdmpConnector.InvokeMethod(pDoc)

                End If

                If (Not m_pViews Is Nothing) Then
                    If (Not m_pViews.ParameterList Is Nothing) Then
                        Dim pStructure As IStructure

                        ' The view roots are read as the fields of the "Result" structure; without
                        ' that structure, every path is reported as outside the vault.
                        pStructure = m_pViews.ParameterList.getStructure("Result")


                        If (Not pStructure Is Nothing) Then
                            For Each field As IField In pStructure.FieldCollection
                                Dim strView As String = field.StringValue.ToLower
                                If (strLowModelFullName.Contains(String.Format("{0}{1}", strView, IO.Path.DirectorySeparatorChar))) Then
                                    bResult = True
                                    Exit For
                                End If

                            Next
                        End If
                    End If
                End If
            End If

            Return bResult
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Checks if a Document is checked out
    ''' </summary>
    ''' <param name="aDoc">Document Collection.</param> 
    ''' <returns>Boolean value true or false.</returns> 
    Public Function isCheckedOut(ByVal aDoc As IXPlmDocument, ByRef byMe As Boolean) As Boolean

        ' Asks the server for one document's details and reads the lock fields. The document
        ' counts as checked out when mbsLockUser is non-empty. byMe is True when the lock's
        ' user|computer|path matches this session. byMe is assigned only when details come back;
        ' otherwise it keeps the caller's value.
        Try
            ' check if an object is checkedout.
            Dim bResult As Boolean = False


            If (Not aDoc Is Nothing) Then
                Dim aDocs As New CXPlmDocumentCollectionClass
                Dim pFileDetails As IXPlmDocumentCollection = Nothing
                aDocs.Add(aDoc)
                ' The single document is wrapped in a collection because the bulk query works on
                ' collections.
                pFileDetails = getFileDetails_Bulk(aDocs)

                If (Not pFileDetails Is Nothing) Then
                    If (pFileDetails.Count > 0) Then
                        ' get first document

                        Dim doc As IXPlmDocument = pFileDetails(1)
                        ' Item(1) above is the first entry, since these collections are indexed
                        ' from 1.
                        log(LOGLEVELS.LOGMEDIUM, String.Format("check for '{0}'", doc.ParameterList.FieldCollection.getItemByName2("ModelFullName")))

                        ' get User
                        Dim CheckedOutUser As String = doc.ParameterList.FieldCollection.getItemByName2("mbsLockUser")
                        Dim CheckedOutComputer As String = doc.ParameterList.FieldCollection.getItemByName2("mbsLockComputer")
                        Dim CheckedOutPath As String = doc.ParameterList.FieldCollection.getItemByName2("mbsLockPath")

                        ' Only the lock user decides the checked-out state; the computer and path
                        ' matter only for byMe.
                        If (String.IsNullOrEmpty(CheckedOutUser)) Then
                            ' not checked out
                            bResult = False
                        Else
                            ' checked out
                            bResult = True
                        End If
                        ' when path is vault root, set vault fullpath
                        If (CheckedOutPath.Contains(String.Format("{0}{1}", VaultFullPath, "\"))) Then
                            ' Any lock path inside the vault collapses to the vault root with a
                            ' trailing backslash, matching the root used in the session strings
                            ' below. For example, with VaultFullPath "C:\Vault", the lock path
                            ' "C:\Vault\Parts\" becomes "C:\Vault\".
                            CheckedOutPath = String.Format("{0}{1}", VaultFullPath, "\")
                        End If

                        ' There are two candidate session strings, one per form of the user name.
                        ' For example, User "u1", host "WS01" and VaultFullPath "C:\Vault" give
                        ' "u1|WS01|C:\Vault\". A lock by "U1" on "ws01" in "C:\Vault\" matches
                        ' after lower-casing, so byMe becomes True.
                        Dim sessionId_verOne As String = String.Format("{0}|{1}|{2}{3}", User, Dns.GetHostName(), VaultFullPath, "\")
                        Dim sessionId_verTwo As String = String.Format("{0}|{1}|{2}{3}", UserFullName, Dns.GetHostName(), VaultFullPath, "\")
                        Dim lockSessionId As String = String.Format("{0}|{1}|{2}", CheckedOutUser, CheckedOutComputer, CheckedOutPath)

                        log(LOGLEVELS.LOGMEDIUM, String.Format("sessionstrings are '{0}' and '{1}'", sessionId_verOne, sessionId_verTwo))

                        ' is checked out by me
                        If (sessionId_verOne.ToLower = lockSessionId.ToLower) Then
                            byMe = True
                        ElseIf (sessionId_verTwo.ToLower = lockSessionId.ToLower) Then
                            byMe = True
                        Else
                            byMe = False
                        End If
                    End If
                End If

            End If

            Return bResult

        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Get the GenericPlmInterface assigned to the current user in Inventor>PDMP
    ''' </summary>
    ''' <param name="pInput">Input.</param>
    ''' <param name="pOutput">Output.</param> 
    ''' <returns>Boolean value true or false based on success or failure.</returns>

    Public Function getGenericPlmInterface(ByRef pInput As IParameterList, pOutput As IParameterList) As Boolean
        ' Sends the GetGenericPlmInterface template and merges the reply's fields into pOutput,
        ' returning True once they are merged. It returns False when pInput is Nothing or no
        ' template exists. pOutput must not be Nothing, because its FieldCollection is updated in
        ' place.
        Try

            Dim bResult As Boolean = False
            Dim pResult As IParameterList = Nothing

            If (Not pInput Is Nothing) Then

                Dim pParInput As IParameterList
                pParInput = getXMLParameterList("GetGenericPlmInterface", Nothing)

                If Not pParInput Is Nothing Then
                    ' Here the parameter list itself is passed to InvokeMethod, not an XPlm
                    ' document as in the other requests.
                    pResult = pdmpConnector.InvokeMethod(pParInput)

                    ' Check for correct structure etc..->GENERIC_PLM_INTERFACE
                    Dim objInterface As IField = pResult.FieldCollection.getItemByName("GENERIC_PLM_INTERFACE")
                    pOutput.FieldCollection.Update(pResult.FieldCollection)
                    bResult = True
                End If
            End If

            Return bResult

        Catch ex As Exception
            Throw
        End Try


    End Function


    ''' <summary>
    ''' Gets all selected models.
    ''' </summary>
    ''' <param name="pActiveDoc">Active Document Entity</param>
    ''' <returns>Returns An IXPlmDocumentCollection with the selected models.</returns>
    Public Function getSelectedModels(ByRef pActiveDoc As IXPlmDocument) As IXPlmDocumentCollection
        ' Returns the connector's current selection for the given active document, or Nothing when
        ' its ModelType is "3". A missing document or parameter list is thrown as an exception.
        Try

            logStart(System.Reflection.MethodBase.GetCurrentMethod(), LOGLEVELS.LOGPROC)

            If (pActiveDoc Is Nothing) Then Throw New Exception("pActiveDoc is null")
            If (pActiveDoc.ParameterList Is Nothing) Then Throw New Exception("Parameterlist of pActiveDoc is null")

            Dim pSelectedModels As IXPlmDocumentCollection = Nothing
            Dim strModelType As String = pActiveDoc.ParameterList.FieldCollection.getItemByName2("ModelType")
            log(LOGLEVELS.LOGMEDIUM, "ModelType = " & strModelType)

            If (Not strModelType = "3") Then
                ' seems to be an assembly
                pSelectedModels = inventorConnector.GetSelectedModels
            End If

            Return pSelectedModels

        Catch ex As Exception
            log(LOGLEVELS.LOGPROC, ex)
            Throw
        Finally
            logEnd(LOGLEVELS.LOGPROC)
        End Try
    End Function


    ''' <summary>
    ''' Gets all selected models.
    ''' </summary>
    ''' <returns>Returns An IXPlmDocumentCollection with the selected models.</returns>
    Public Function getSelectedModels_Inventor() As IXPlmDocumentCollection
        ' Yields at most one document: the first selected model when there is a selection,
        ' otherwise the active document itself. Nothing is returned only when there is no active
        ' document or it has no parameter list.
        Try

            logStart(System.Reflection.MethodBase.GetCurrentMethod(), LOGLEVELS.LOGPROC)

            Dim pSelectedModels As IXPlmDocumentCollection = Nothing

            Dim pActiveDoc = inventorConnector.GetActiveDocument2()

            ' get metadata for active document
            If (Not pActiveDoc Is Nothing) Then

                If (Not pActiveDoc.ParameterList Is Nothing) Then

                    Dim strModelType As String
                    strModelType = pActiveDoc.ParameterList.FieldCollection.getItemByName2("ModelType")

                    log(LOGLEVELS.LOGMEDIUM, "ModelType = " & strModelType)

                    ' For ModelType "3" the selection is not queried, so the active document is
                    ' used as the root below.
                    If (Not strModelType = "3") Then
                        ' seems to be an assembly
                        pSelectedModels = inventorConnector.GetSelectedModels
                    End If

                    ' is the selection the root doc
                    If (pSelectedModels Is Nothing OrElse pSelectedModels.Count < 1) Then
                        ' no selection, therefore root is selected
                        If (pSelectedModels Is Nothing) Then
                            pSelectedModels = New CXPlmDocumentCollectionClass
                        End If
                        ' Both a Nothing and an empty selection end here, returning the active
                        ' document as a one-element collection.
                        pSelectedModels.Add(pActiveDoc)

                        log(LOGLEVELS.LOGMEDIUM, "pActiveDoc = root")
                    Else
                        ' a selection is made
                        pActiveDoc = pSelectedModels.Item(1)
                        ' Only the first selected item is kept, in a new collection; the other
                        ' selected items are dropped.
                        pSelectedModels = New CXPlmDocumentCollectionClass
                        pSelectedModels.Add(pActiveDoc)
                        log(LOGLEVELS.LOGMEDIUM, "pActiveDoc = a selection")

                    End If
                End If
            End If

            Return pSelectedModels

        Catch ex As Exception
            log(LOGLEVELS.LOGPROC, ex)
            Throw
        Finally
            logEnd(LOGLEVELS.LOGPROC)
        End Try
    End Function


    ''' <summary>
    ''' Gets the selected children
    ''' </summary>
    ''' <param name="pInputDoc">input document</param>   
    ''' <returns>returns IXPlmDocumentCollection</returns>
    Public Function getSelectedModels_WorkspaceBrowser(ByRef pInputDoc As IXPlmDocument, ByRef pModelFullName_Doc_Dictionary As Dictionary(Of String, IXPlmDocument)) As IXPlmDocumentCollection
        ' Collects the children of pInputDoc that have a ModelFullName and indexes them by
        ' lower-cased path in pModelFullName_Doc_Dictionary for later use by updateInputDocuments.
        ' Returns Nothing when there are no usable children.
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), LOGLEVELS.LOGPROC)

            Dim pTrueSelection As IXPlmDocumentCollection = Nothing

            If (pInputDoc.Children IsNot Nothing) Then
                If (pInputDoc.Children.Count > 0) Then

                    For Each doc As IXPlmDocument In pInputDoc.Children

                        ' Lower-casing makes the key ignore case; for example, "C:\Vault\A.IPT"
                        ' and "c:\vault\a.ipt" share one key.
                        Dim strModelFullName As String = doc.ParameterList.FieldCollection.getItemByName2("ModelFullName").ToLower
                        If (Not String.IsNullOrEmpty(strModelFullName)) Then

                            ' fill dictionary, in order to get them easier by their filepath
                            If (pModelFullName_Doc_Dictionary Is Nothing) Then
                                ' The ByRef dictionary is created here when the caller passed
                                ' Nothing, so the caller receives the new instance.
                                pModelFullName_Doc_Dictionary = New Dictionary(Of String, IXPlmDocument)
                            End If

                            ' For duplicate paths the first document keeps the key, but every
                            ' duplicate is still added to the returned collection.
                            If Not (pModelFullName_Doc_Dictionary.ContainsKey(strModelFullName)) Then
                                pModelFullName_Doc_Dictionary.Add(strModelFullName, doc)
                                log(LOGLEVELS.LOGMEDIUM, String.Format("Doc for '{0}' was added in dictionary", strModelFullName))
                            End If


                            ' fill collection
                            If (pTrueSelection Is Nothing) Then pTrueSelection = New CXPlmDocumentCollectionClass
                            pTrueSelection.Add(doc)


                        End If

                    Next

                End If
            End If

            Return pTrueSelection

        Catch ex As Exception
            log(LOGLEVELS.LOGPROC, ex)
            Throw
        Finally
            logEnd(LOGLEVELS.LOGPROC)
        End Try
    End Function

    ''' <summary>
    ''' When the result table has rows, only documents whose lower-cased paths appear in it are
    ''' refreshed; otherwise every document in the dictionary is refreshed. Keys must be lower-case
    ''' paths, as built by getSelectedModels_WorkspaceBrowser. Any exception is logged in the
    ''' Catch, so the function then returns False.
    ''' </summary>
    Public Function updateInputDocuments(ByVal pResultTable As ITable, ByVal pModelFullName_Doc_Dictionary As Dictionary(Of String, IXPlmDocument)) As Boolean
        Try
            Dim strModelFullName As String
            Dim pResultDocsColl As IXPlmDocumentCollection = Nothing
            Dim pGetFileDetailsColl As IXPlmDocumentCollection = Nothing
            Dim pDoc As IXPlmDocument = Nothing

            ' if result is not nothing, then pick only this docs

            If (pResultTable IsNot Nothing AndAlso pResultTable.FieldCollectionTable.Count > 0) Then

                ' fill pGetFileDetailsColl
                For Each fcoll As IFieldCollection In pResultTable.FieldCollectionTable
                    pDoc = Nothing

                    ' Result rows are matched to documents by lower-cased ModelFullName; rows
                    ' whose path is not in the dictionary are skipped.
                    strModelFullName = fcoll.getItemByName2("ModelFullName").ToLower()

                    If (pModelFullName_Doc_Dictionary.ContainsKey(strModelFullName)) Then
                        pDoc = pModelFullName_Doc_Dictionary.Item(strModelFullName)

                        If (Not pDoc Is Nothing) Then
                            If (pGetFileDetailsColl Is Nothing) Then
                                pGetFileDetailsColl = New CXPlmDocumentCollectionClass
                            End If
                            pGetFileDetailsColl.Add(pDoc)
                        End If

                    End If

                Next

            Else
                ' fill pGetFileDetailsColl
                For Each doc As IXPlmDocument In pModelFullName_Doc_Dictionary.Values
                    If (pGetFileDetailsColl Is Nothing) Then
                        pGetFileDetailsColl = New CXPlmDocumentCollectionClass
                    End If
                    pGetFileDetailsColl.Add(doc)
                Next
            End If

            If (pGetFileDetailsColl IsNot Nothing) Then

                ' get file details for every selected model
                pResultDocsColl = getFileDetails_Bulk(pGetFileDetailsColl)

                ' update docs in dictionary
                If (pResultDocsColl IsNot Nothing) Then
                    ' Each reply document is matched back by its lower-cased ModelFullName; a path
                    ' missing from the dictionary makes Item throw.
                    For Each doc As IXPlmDocument In pResultDocsColl
                        strModelFullName = doc.ParameterList.FieldCollection.getItemByName2("ModelFullName").ToLower()

                        pDoc = pModelFullName_Doc_Dictionary.Item(strModelFullName)
                        ' Update writes the fresh server fields into the caller's own document
                        ' objects, so every holder of those objects sees the new values.
                        pDoc.ParameterList.FieldCollection.Update(doc.ParameterList.FieldCollection)
                    Next
                End If
            End If

            Return True

        Catch ex As Exception
            log(LOGLEVELS.LOGPROC, ex)
        End Try
    End Function

    ''' <summary>
    ''' Thin pass-through to the connector; the bare Throw rethrows with the original stack trace.
    ''' </summary>
    Public Sub ReloadDocumentsFromDisk()
        Try
            inventorConnector.ReloadDocumentsFromDisk()
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Sub UpdateDrawingViews(ByRef iDispatch As Object)
        Try
            inventorConnector.UpdateDrawingViews(iDispatch)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Saves through the connector; nothing is logged or mapped here.
    ''' </summary>
    Public Sub Save(ByRef iDispatch As Object)
        Try
            inventorConnector.Save(iDispatch)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Checks if the payload must be reloaded
    ''' </summary>
    ''' <param name="pCheckoutTable">pCheckoutTable.</param>  
    ''' <returns>Boolean value</returns>
    Public Function mustReloaded(strRootModelFullName As String, ByVal pCheckoutTable As ITable) As Boolean

        ' Scans the checkout table for rows whose ModelFullName equals strRootModelFullName,
        ' compared with = and without the lower-casing used elsewhere here. It returns True at the
        ' first such row where mlLocalVersion differs from mlLatestVersion. For example, local "3"
        ' and latest "5" give True. Equal versions, no matching row or a Nothing table give False.
        Try

            Dim bResult As Boolean = False

            If (pCheckoutTable IsNot Nothing) Then
                For Each fcoll As IFieldCollection In pCheckoutTable.FieldCollectionTable

                    Dim strModelFullName As String = fcoll.getItemByName2("ModelFullName")
                    If (strModelFullName = strRootModelFullName) Then
                        Dim strLocalVersion As String = fcoll.getItemByName2("mlLocalVersion")
                        Dim strLatestVersion As String = fcoll.getItemByName2("mlLatestVersion")

                        If Not (strLocalVersion = strLatestVersion) Then
                            bResult = True
                            Exit For
                        End If

                    End If
                Next
            End If

            Return bResult

        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function isDirty(ByVal iDispatch As Object) As Boolean
        Try
            ' Traverses the model with the progress dialog off and returns True as soon as any
            ' flattened document has ModelModifiedCAD "1", ending the walk there; otherwise False.
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), LOGLEVELS.LOGMEDIUM)
            Dim returnValue As Boolean = False

            Dim pTraverseOptions As ITraverseOptions = createTraverseLiteOptions()
            Dim pTraversedDoc As IXPlmDocument = inventorConnector.TraverseModelLite(iDispatch, pTraverseOptions)

            For Each doc As IXPlmDocument In pTraversedDoc.Flat

                Dim strTempModifiedCAD As String = doc.ParameterList.FieldCollection.getItemByName2("ModelModifiedCAD")
                Dim strTempFullName As String = doc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                log(LOGLEVELS.LOGMEDIUM, "ModelFullName = " & strTempFullName & ", isDirty = " & strTempModifiedCAD)

                If (strTempModifiedCAD = "1") Then
                    returnValue = True
                    Exit For
                End If
            Next

            Return returnValue

        Catch ex As Exception
            log(LOGLEVELS.LOGMEDIUM, ex)
            Throw
        Finally
            logEnd(LOGLEVELS.LOGMEDIUM)
        End Try

    End Function

    ''' <summary>
    ''' Packages ParentWindowHandle, set by initInventorConnector, as a string field so it can
    ''' travel in an XPlm document.
    ''' </summary>
    Public Function getParentWindowHandleDoc() As IXPlmDocument
        Try
            Dim pDoc As New CXPlmDocumentClass
            pDoc.ParameterList = New CParameterListClass
            pDoc.ParameterList.FieldCollection.AddField("ParentWindowHandle", Convert.ToString(ParentWindowHandle))
            Return pDoc
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function createTraverseLiteOptions() As ITraverseOptions

        ' Options for TraverseModelLite that only hide the progress dialog; all other option
        ' properties keep the defaults of CTraverseOptionsClass.
        Try
            ' fill the parameters for the traverselite method
            Dim pTraverseOptions As New CTraverseOptionsClass


            pTraverseOptions.Filter = New CFieldCollectionClass

            pTraverseOptions.Filter.AddField("ShowProgressDlg", "false")

            Return pTraverseOptions

        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function createTraverseLite2Options() As ITraverseOptions

        Try
            ' fill the parameters for the traverselite method
            Dim pTraverseOptions As ITraverseOptions = New CTraverseOptionsClass
            ' These options set Level 0 and Components False, in addition to hiding the progress
            ' dialog.
            pTraverseOptions.Level = 0
            pTraverseOptions.Components = False
            pTraverseOptions.Filter = New CFieldCollectionClass


            pTraverseOptions.Filter.AddField("ShowProgressDlg", "false")

            ' ApprenticeOccurrenceCount is read from configuration and forwarded unchanged, so a
            ' configured "true" is passed as "true"; when the property is unset, "false" is sent.
            Dim strAppendAssemblyOrder As String = "ApprenticeOccurrenceCount"
            Dim strAppendAssemblyOrderValue As String = utilities.GetProperty(strAppendAssemblyOrder)

            If (String.IsNullOrEmpty(strAppendAssemblyOrderValue)) Then
                pTraverseOptions.Filter.AddField(strAppendAssemblyOrder, "false")
            Else
                pTraverseOptions.Filter.AddField(strAppendAssemblyOrder, strAppendAssemblyOrderValue)
            End If

            Return pTraverseOptions

        Catch ex As Exception
            Throw
        End Try
    End Function


    Public Function refreshWorkspaceBrowser(pInput As IParameterList, Optional ByVal forceGetMetadata As Boolean = False) As Boolean

        ' Acts only when pInput has an AddinContext structure, that is, when the add-in triggered
        ' the command, and only when the active model lies in a vault view. It then connects for
        ' that model and, depending on UserControlName, refills the TreeListView with traversed
        ' data or fills the PropertyGrid. It returns False when connecting or the metadata calls
        ' fail, and True otherwise, including when nothing was done.
        Try
            logStart(MethodBase.GetCurrentMethod, LOGLEVELS.LOGPROC)

            'if command got triggered by right clicking on an item in workspacebrowser, the context will be transferred via param
            If Not (pInput Is Nothing) Then
                If Not (IsNothing(pInput.getStructure("AddinContext"))) Then
                    ' this command was triggered by workspacebrowser
                    log(LOGLEVELS.LOGMEDIUM, "Addin context exist", pInput)

                    ' The add-in is held as Object, so GetDataTreeListView, SetDataTreeListView
                    ' and SetDataPropertyGrid are bound at run time; a wrong member name fails
                    ' only when it is called.
                    Dim pXPlmAddin As Object = inventorConnector.GetAddInObject("XPlmInventorAddin.CXPlmAddin.1")
                    log(LOGLEVELS.LOGMEDIUM, "Addin was created")
                    Dim AddinContext_UserControlName As String = pInput.getStructure("AddinContext").FieldCollection.getItemByName2("UserControlName")
                    log(LOGLEVELS.LOGMEDIUM, String.Format("user control name = {0}", AddinContext_UserControlName))
                    Dim pDoc As New CXPlmDocument
                    pDoc.Children = New CXPlmDocumentCollection
                    ' pDoc carries the invocation parameters and, later, the traversed model as
                    ' its child.
                    pDoc.ParameterList = pInput

                    Dim pInvActiveDoc As Object
                    Dim strInvActiveDoc As String

                    pInvActiveDoc = inventorConnector.GetActiveDocument

                    strInvActiveDoc = inventorConnector.GetFullName(pInvActiveDoc)


                    ' check if open doc is in vault view
                    If (isDocumentInVault2(strInvActiveDoc)) Then

                        ' connect with invocation parameters for the open model 
                        If (Not connect(strInvActiveDoc)) Then
                            ' A failed connect stops the refresh; on success connect has already
                            ' reloaded the transaction dictionary.
                            Return False
                        End If

                        ' refresh open komponents in treelistview of workspacebrowser
                        If (AddinContext_UserControlName = "TreeListView") Then
                            'get traversed data
                            ' this only needs to be done, when no data are in workspacebrowser
                            ' when some data are already there, the add-in can handle alone, if a update must be done

                            If (isDocumentInVault1(Nothing)) Then

                                Dim pTreeListViewResult As IXPlmDocument
                                ' The traversal decision starts from forceGetMetadata. If that is
                                ' False, the PDMPAutomaticRefreshTreeListView setting decides, and
                                ' an empty tree forces it regardless. For example, force False
                                ' with the setting "True" gives True; with the setting missing it
                                ' gives False, unless GetDataTreeListView returns Nothing.
                                Dim boolDecision As Boolean = forceGetMetadata
                                Dim strRefreshautomatic As String = utilities.GetProperty("PDMPAutomaticRefreshTreeListView")
                                Dim boolRefreshAutomatic As Boolean = False
                                ' TryParse leaves False for a missing or unparsable setting, so no
                                ' exception arises here.
                                Boolean.TryParse(strRefreshautomatic, boolRefreshAutomatic)
                                log(LOGLEVELS.LOGMEDIUM, String.Format("boolRefreshAutomatic = {0}", boolRefreshAutomatic))

                                If Not (boolDecision) Then
                                    boolDecision = boolRefreshAutomatic
                                    log(LOGLEVELS.LOGMEDIUM, String.Format("boolDecision was overwritten with boolRefreshAutomatic = {0}", boolRefreshAutomatic))
                                End If

                                ' workspacebrowser is already filled. so data are existing
                                pTreeListViewResult = pXPlmAddin.GetDataTreeListView(pDoc)

                                ' when nothing is in WorkspaceBrowser, then get all Metadata
                                If (pTreeListViewResult Is Nothing) Then
                                    boolDecision = True
                                    log(LOGLEVELS.LOGMEDIUM, String.Format("no content in TreeListView, boolDecision = {0}", boolDecision))
                                End If

                                log(LOGLEVELS.LOGMEDIUM, String.Format("final boolDecision = {0}", boolDecision))
                                If (boolDecision) Then
                                    ' Status bar messages PDMP0096 to PDMP0099 mark the steps; the
                                    ' first two are set one right after the other.
                                    inventorConnector.SetStatusBarText(utilities.GetMessage("PDMP0096"))

                                    inventorConnector.SetStatusBarText(utilities.GetMessage("PDMP0097"))
                                    log(LOGLEVELS.LOGMEDIUM, String.Format("cad model is saved in vault", strInvActiveDoc))
                                    Dim pTraverseOptions As ITraverseOptions = createTraverseLiteOptions()
                                    ' The whole model is traversed from the active CAD document
                                    ' object, not from pDoc.
                                    Dim headerDoc As IXPlmDocument = inventorConnector.TraverseModelLite(pInvActiveDoc, pTraverseOptions)

                                    log(LOGLEVELS.LOGMEDIUM, String.Format("cad model contains {0} components", Convert.ToString(headerDoc.Flat.Count)))

                                    ' Stores the invocation context module-wide; getSelection
                                    ' later needs it to ask the add-in for its selected documents.
                                    AddinContext = pInput
                                    ' The traversed header becomes the only child of pDoc, which
                                    ' is then handed to SetDataTreeListView.
                                    pDoc.Children.Add(headerDoc)

                                    inventorConnector.SetStatusBarText(utilities.GetMessage("PDMP0098"))
                                    log(LOGLEVELS.LOGMEDIUM, "cad model are set in tree list view")
                                    pXPlmAddin.SetDataTreeListView(pDoc)
                                    log(LOGLEVELS.LOGMEDIUM, "cad model was set in tree list view")
                                    inventorConnector.SetStatusBarText(utilities.GetMessage("PDMP0099"))

                                End If
                            End If


                        ElseIf (AddinContext_UserControlName = "PropertyGrid") Then
                            ' get metadata and set them in propertygrid

                            If (GetMetaDataSelectedDocument(pDoc)) OrElse
                                    (GetMetaDataActiveDocument(pDoc)) Then
                                ' OrElse calls GetMetaDataActiveDocument only when
                                ' GetMetaDataSelectedDocument returns False; if both return False,
                                ' the method returns False.
                                pXPlmAddin.SetDataPropertyGrid(pDoc)
                            Else
                                Return False
                            End If

                        End If

                    End If

                End If

            End If

            Return True

        Catch ex As Exception
            log(LOGLEVELS.LOGPROC, ex)
            Throw
        Finally
            logEnd(LOGLEVELS.LOGPROC)
        End Try

    End Function

    Public Function isFolderIgnored(ByVal strModelFullName As String) As Boolean
        ' Returns True when an existing file lies under a folder named in the IgnoredFolderNames
        ' structure of the IgnoreFolders template. The test is a case-sensitive substring match
        ' with separators on both sides. For example, folder "Backup" matches
        ' "C:\Vault\Backup\a.ipt" but not "C:\Vault\backup\a.ipt" or "C:\Vault\Backups\a.ipt". A
        ' path that does not exist skips the test, and the function returns the default False.
        Try
            Dim bResult As Boolean = False
            If (System.IO.File.Exists(strModelFullName)) Then
                Dim pParList As IParameterList = Nothing
                Try

                    ' A failure to load the template is swallowed and means no ignore rules apply.
                    pParList = getXMLParameterList("IgnoreFolders", Nothing)
                Catch
                    ' when no xsds are defined, no ignore rule ,  is defined
                End Try


                If (Not pParList Is Nothing) Then
                    Dim pStructure As IStructure
                    pStructure = pParList.getStructure("IgnoredFolderNames")

                    If Not (pStructure Is Nothing) Then

                        Dim dirSeparator As String = IO.Path.DirectorySeparatorChar
                        For Each field As IField In pStructure.FieldCollection

                            Dim folderName As String = field.StringValue

                            Dim toIgnore As String = String.Format("{0}{1}{2}", dirSeparator, folderName, dirSeparator)

                            ' bResult is overwritten for each folder, so the loop must stop at the
                            ' first hit to keep True.
                            bResult = strModelFullName.Contains(toIgnore)
                            If (bResult) Then Exit For
                        Next
                    End If
                End If
                Return bResult
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function getSelection(ByVal pAddin As Object) As IXPlmDocument
        ' Asks the add-in for its selected documents, using the context that
        ' refreshWorkspaceBrowser saved. Returns Nothing when the add-in or the saved context is
        ' missing, or when the reply has no children. Otherwise it returns the reply, with its
        ' children copied into a new collection.
        Try
            If (Not pAddin Is Nothing AndAlso AddinContext IsNot Nothing) Then
                Dim pContext As New CXPlmDocument
                Dim pDoc As IXPlmDocument
                Dim pDocColl As IXPlmDocumentCollection
                pContext.ParameterList = AddinContext

                ' invoke method in add-in
                pDoc = pAddin.GetSelectedDocuments(pContext)

                If (Not pDoc Is Nothing) Then
                    If (pDoc.Children IsNot Nothing AndAlso pDoc.Children.Count > 0) Then
                        ' The children are copied into a fresh collection, which replaces the
                        ' reply's own before it is returned.
                        pDocColl = New CXPlmDocumentCollection
                        For Each doc As IXPlmDocument In pDoc.Children
                            pDocColl.Add(doc)
                        Next
                        pDoc.Children = pDocColl
                    Else
                        pDoc = Nothing
                    End If
                End If

                Return pDoc
            End If


        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' A Nothing result table is read as a cancelled invocation; any table, even an empty one, is
    ''' not.
    ''' </summary>
    Public Function isInvokeCanceled(ByVal pResultTable As ITable) As Boolean
        Try
            Dim bResult As Boolean = True
            If (Not pResultTable Is Nothing) Then
                bResult = False
            End If

            Return bResult

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' After a successful connect, brings an already running search tool to the front; if none is
    ''' activated, it starts one through the showSearchTool transaction. Returns False only when
    ''' connect returns False.
    ''' </summary>
    Public Function openPdmpToolForSearching() As Boolean
        Try
            logStart(MethodBase.GetCurrentMethod, LOGLEVELS.LOGMEDIUM)

            Dim bShowSearchTool As Boolean = False

            If (connect()) Then

                ' Candidate processes are those named "Search". Only one whose file description
                ' contains the expected text, compared in upper case, is activated, so other
                ' programs with that process name are skipped.
                Dim found_procs = System.Diagnostics.Process.GetProcessesByName("Search")

                If (found_procs.Count > 0) Then
                    For Each proc In found_procs

                        ' Accessing MainModule raises an exception for processes that cannot be
                        ' inspected; the Catch logs that exception and rethrows it.
                        Dim myFileVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(proc.MainModule.FileName)

                        If Not (myFileVersionInfo Is Nothing) Then
                            If (Not String.IsNullOrEmpty(myFileVersionInfo.FileDescription)) Then
                                If (myFileVersionInfo.FileDescription.ToUpper.Contains("SOLIDWORKS PDM")) Then
                                    ' Show command 1 restores the window to its normal size before
                                    ' it is brought to the foreground.
                                    ShowWindow(proc.MainWindowHandle.ToInt32(), 1)
                                    SetForegroundWindow(proc.MainWindowHandle)
                                    bShowSearchTool = True
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                Else
                    log(LOGLEVELS.LOGMEDIUM, "Search process is not found.")
                End If

                ' Falls back to the server transaction when no process was activated, including
                ' when processes were found but none matched.
                If (bShowSearchTool = False) Then
                    Dim pHeadDoc As New CXPlmDocument
                    pHeadDoc.ParameterList = getXMLParameterList("showSearchTool", Nothing)
                    pdmpConnector.InvokeMethod(pHeadDoc)
                End If

                Return True
            End If

            Return False

        Catch ex As Exception
            log(LOGLEVELS.LOGMEDIUM, ex)
            Throw
        Finally
            logEnd(LOGLEVELS.LOGMEDIUM)
        End Try
    End Function

    Public Function createSerialNumber(ByVal strSerialNumberName As String) As String
        ' Requests one serial number from the series named strSerialNumberName. The name fills the
        ' createSerialNumbers head template, a single createSerialNumber child asks for one value,
        ' and the value is read from the SerialNumber field of the first reply child.
        Try
            logStart(MethodBase.GetCurrentMethod, LOGLEVELS.LOGPROC)

            Dim pDoc As New CXPlmDocumentClass
            pDoc.ParameterList = New CParameterListClass
            pDoc.ParameterList.FieldCollection.AddField("SerialNumberName", strSerialNumberName)

            Dim pHeadDoc As New CXPlmDocumentClass
            pHeadDoc.ParameterList = getXMLParameterList("createSerialNumbers", pDoc)

            pHeadDoc.Children = New CXPlmDocumentCollectionClass
            Dim pChildDoc As New CXPlmDocumentClass
            pChildDoc.ParameterList = getXMLParameterList("createSerialNumber", Nothing)
            pHeadDoc.Children.Add(pChildDoc)


            Dim pResult As IXPlmDocument = pdmpConnector.InvokeMethod(pHeadDoc)
            ' Only the first child is read, matching the single child that was sent.
            Dim strSerialNumber As String = pResult.Children.Item(1).ParameterList.FieldCollection.getItemByName2("SerialNumber")

            log(LOGLEVELS.LOGMEDIUM, String.Format("serial number '{0}' was created", strSerialNumber))
            Return strSerialNumber

        Catch ex As Exception
            log(LOGLEVELS.LOGPROC, ex)
            Throw
        Finally
            logEnd(LOGLEVELS.LOGPROC)
        End Try
    End Function


    ''' <summary>
    ''' Opens an explorer window with the chosen model selected, but only when the active document
    ''' is in a vault. The model is the first add-in selection when one exists; otherwise it is the
    ''' active document from getSelectedModels_Inventor. Returns True also when the document is
    ''' outside the vault and nothing is opened.
    ''' </summary>
    Public Function openPDMPVault() As Boolean

        Dim pDocColl As IXPlmDocumentCollection = Nothing
        Dim strFullname As String
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            ' check if document is in vault
            If (isDocumentInVault1(Nothing)) Then
                ' open PDM Professional vault
                If (Not connect()) Then
                    Return False
                End If

                Dim pSelection As IXPlmDocument = getSelection(inventorConnector.GetAddInObject("XPlmInventorAddin.CXPlmAddin"))

                If (Not pSelection Is Nothing AndAlso
                    Not pSelection.Children Is Nothing AndAlso
                    pSelection.Children.Count > 0) Then

                    pDocColl = pSelection.Children
                Else
                    ' open root doc
                    pDocColl = getSelectedModels_Inventor()
                End If

                If (Not pDocColl Is Nothing) Then
                    If (pDocColl.Count > 0) Then

                        ' index is start by 1
                        strFullname = pDocColl.Item(1).ParameterList.FieldCollection.getItemByName2("ModelFullName")

                        ' Builds, for example, explorer /select,"C:\Vault\a.ipt"; the quotes keep
                        ' a path with spaces together as one argument.
                        Dim strExplorerCmd As String = String.Format("{0}{1}{2}", "explorer /select,""", strFullname, """")
                        utilities.Exec(strExplorerCmd, 5)
                        log(1, "explorer was started with cmd :" & strExplorerCmd)
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            ' Errors are logged and reported through errorhandler, which reads the Err the runtime
            ' set for this Catch; the method returns False instead of rethrowing.
            log(1, ex)
            errorhandler()
            Return False
        Finally
            logEnd(1)
        End Try
    End Function

    ''' <summary>
    ''' Resolves a transaction template by alias and fills it from pDoc. A non-empty entry under
    ''' DictionaryEntries in TransactionParam, loaded by getTransactions, takes precedence;
    ''' otherwise the template is read from transactionFile. While TransactionParam is Nothing,
    ''' every template comes from the file.
    ''' </summary>
    Public Function getXMLParameterList(strAlias As String, pDoc As IXPlmDocument) As IParameterList
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), LOGLEVELS.LOGMEDIUM)

            Dim pResultParamList As IParameterList = Nothing

            Dim strTransaction As String = Nothing
            If TransactionParam IsNot Nothing Then
                ' An alias with no text in the dictionary falls back to transactionFile below, so
                ' the dictionary may override only some aliases.
                strTransaction = TransactionParam.getStructure("DictionaryEntries").FieldCollection.getItemByName2(strAlias)
            End If

            If (Not String.IsNullOrEmpty(strTransaction)) Then
                ' reads transaction from dic
                pResultParamList = utilities.GetXmlParameterListFromXMLString(strTransaction, strAlias, pDoc)
                log(10, String.Format("get transaction '{0}' from dic", strAlias))

            Else
                ' reads transaction from file
                pResultParamList = utilities.GetXmlParameterList(transactionFile, strAlias, pDoc)
                log(10, String.Format("get transaction '{0}' from file", strAlias))

            End If

            Return pResultParamList

        Catch ex As Exception
            log(LOGLEVELS.LOGMEDIUM, ex)
            Throw
        Finally
            logEnd(LOGLEVELS.LOGMEDIUM)
        End Try

    End Function


    ''' <summary>
    ''' Sends changeDictionaries with one readTransactionDictionary child. When that child reports
    ''' ResultID 0 and a non-empty DictionaryEntries structure, its parameter list is kept as
    ''' TransactionParam. Any other reply leaves the previous TransactionParam in place.
    ''' </summary>
    Public Sub getTransactions()
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), LOGLEVELS.LOGMEDIUM)

            log(10, String.Format("use transaction file :{0}", transactionFile))
            'change or set dictionary
            Dim pHeadDoc As New CXPlmDocument
            pHeadDoc.ParameterList = getXMLParameterList("changeDictionaries", Nothing)
            pHeadDoc.Children = New CXPlmDocumentCollection
            Dim pDoc As IXPlmDocument = New CXPlmDocument
            ' The child is added before its parameter list is assigned; because the collection
            ' holds the same object, the head sees the list once it is set.
            pHeadDoc.Children.Add(pDoc)
            pDoc.ParameterList = getXMLParameterList("readTransactionDictionary", Nothing)

            log(10, String.Format("dictionary '{0}' are read", transactionFile))

            'Invoke method
            Dim pResult As IXPlmDocument = pdmpConnector.InvokeMethod(pHeadDoc)
            If (Not pResult Is Nothing) Then
                If (Not pResult.Children(1) Is Nothing) Then
                    If (Not pResult.Children(1).ParameterList Is Nothing) Then
                        ' The field is compared with the number 0, so VB converts the text before
                        ' comparing; for example, "0" passes and "3" does not.
                        If (pResult.Children(1).ParameterList.FieldCollection.getItemByName2("ResultID") = 0) Then

                            Dim pStructure As IStructure = pResult.Children(1).ParameterList.getStructure("DictionaryEntries")
                            If Not (pStructure Is Nothing) Then
                                If (pStructure.FieldCollection.Count > 0) Then
                                    log(10, String.Format("dictionary '{0}' was read", transactionFile), pResult.Children(1).ParameterList)
                                    TransactionParam = pResult.Children(1).ParameterList
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            Return

        Catch ex As Exception
            log(LOGLEVELS.LOGMEDIUM, ex)
            Throw
        Finally
            logEnd(LOGLEVELS.LOGMEDIUM)
        End Try
    End Sub


    ''' <summary>
    ''' Returns True when the document's open CAD copy is dirty or, if it is clean, when the server
    ''' reports local version "0" for it. Returns False when pDoc is Nothing or the open-copy lookup
    ''' gives Nothing.
    ''' </summary>
    Function isFilelLocalModified(ByVal pDoc As IXPlmDocument) As Boolean
        Try
            Dim bResult As Boolean = False

            logStart(System.Reflection.MethodBase.GetCurrentMethod, LOGLEVELS.LOGMEDIUM)

            If Not pDoc Is Nothing Then

                Dim strModelFullName As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")

                Dim pFieldCollOfOpenDocs As IFieldCollection = inventorConnector.GetOpenDocuments2()

                Dim pInvDoc As Object = Nothing
                ' The open-document collection is looked up by the exact ModelFullName key, unlike
                ' getDispatchpointer, which compares lower-cased names.
                pInvDoc = pFieldCollOfOpenDocs.getItemByName(strModelFullName).Value

                If Not (pInvDoc Is Nothing) Then
                    ' check dirty
                    If (inventorConnector.IsDirty(pInvDoc)) Then
                        bResult = True
                    Else
                        ' check vault version
                        Dim pDocColl As New CXPlmDocumentCollectionClass
                        pDocColl.Add(pDoc)
                        Dim pFileDetails As IXPlmDocumentCollection = Nothing
                        pFileDetails = getFileDetails_Bulk(pDocColl)

                        If (Not pFileDetails Is Nothing) Then
                            If (pFileDetails.Item(1).ParameterList.FieldCollection.getItemByName2("mlLocalVersion") = "0") Then
                                log(10, String.Format("local version number is 0"))
                                bResult = True
                            End If
                        End If


                    End If
                End If

            End If

            Return bResult

        Catch ex As Exception
            log(LOGLEVELS.LOGMEDIUM, ex)
            Throw
        Finally
            logEnd(LOGLEVELS.LOGMEDIUM)
        End Try
    End Function

    ''' <summary>
    ''' Get the Dispatch Pointer matching to ModelFullName
    ''' </summary>
    ''' <param name="pOpenDocs">Collection of all open Documents.</param>
    ''' <param name="strModelFullName">File path of the model.</param>
    ''' <returns>Dispatch pointer.</returns>
    Public Function getDispatchpointer(pOpenDocs As IFieldCollection, strModelFullName As String) As Object
        ' Finds the object of the open document whose field name equals strModelFullName ignoring
        ' case; for example, "C:\Vault\A.IPT" finds the field "c:\vault\a.ipt". Returns Nothing
        ' when no field matches or the collection is empty.
        Try
            Dim pDisPtr As Object = Nothing

            If (Not pOpenDocs Is Nothing) Then
                If (pOpenDocs.Count > 0) Then
                    Dim strCleanPath As String = strModelFullName.ToLower

                    For Each fld As IField In pOpenDocs
                        If (fld.Name.ToLower = strCleanPath) Then
                            pDisPtr = fld.Value
                            Exit For
                        End If
                    Next
                End If
            End If

            Return pDisPtr

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Get the assembly documents of a document collection
    ''' </summary>
    ''' <param name="pDocColl">input document collection</param>
    ''' <returns>returns an assembly document collection</returns>
    Public Function getAssemblyDocs(ByVal pDocColl As IXPlmDocumentCollection) As IXPlmDocumentCollection
        ' Copies every document of pDocColl into a new collection without checking its type; a
        ' Nothing or empty input gives Nothing.
        Try
            Dim pAssemblyDocumentCollection As IXPlmDocumentCollection = Nothing
            If (Not pDocColl Is Nothing) Then
                If (pDocColl.Count > 0) Then
                    For Each doc As IXPlmDocument In pDocColl
                        If (pAssemblyDocumentCollection Is Nothing) Then pAssemblyDocumentCollection = New CXPlmDocumentCollectionClass
                        pAssemblyDocumentCollection.Add(doc)
                    Next
                End If
            End If

            Return pAssemblyDocumentCollection

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds each open document whose name equals, ignoring case, the ModelFullName of a
    ''' document in pDocColl. The inner loop does not stop at a match, so a path listed twice in
    ''' pDocColl is rebuilt twice.
    ''' </summary>
    Public Sub rebuildDocs(pOpenDocs As IFieldCollection, pDocColl As IXPlmDocumentCollection)
        Try
            If (Not pOpenDocs Is Nothing) Then
                If (pOpenDocs.Count > 0) Then
                    If (Not pDocColl Is Nothing) Then
                        If (pDocColl.Count > 0) Then
                            Dim strModelFullName As String
                            For Each doc As IXPlmDocument In pDocColl
                                strModelFullName = doc.ParameterList.FieldCollection.getItemByName2("ModelFullName").ToLower
                                For Each fld As IField In pOpenDocs
                                    Dim strCleanPath As String = fld.Name.ToLower
                                    If (strModelFullName = strCleanPath) Then
                                        inventorConnector.Rebuild(fld.Value)
                                    End If
                                Next
                            Next
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds an addFiles request with one addFile child per dictionary entry. For each entry
    ''' value, an empty placeholder file is created in its own temp folder and passed as
    ''' ModelFullName, with the value's folder as TargetPath and an empty NewName. Returns Nothing
    ''' for a Nothing or empty dictionary.
    ''' </summary>
    Public Function prepareAddFiles(ByVal pFilesDic As Dictionary(Of String, String)) As IXPlmDocument
        Try
            Dim pInputDoc As IXPlmDocument = Nothing
            If Not (pFilesDic Is Nothing) Then
                If (pFilesDic.Count > 0) Then

                    Dim pChildDoc As IXPlmDocument = Nothing

                    pInputDoc = New CXPlmDocumentClass
                    ' These templates come straight from transactionFile, bypassing the
                    ' TransactionParam dictionary that getXMLParameterList checks first.
                    pInputDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "addFiles", Nothing)


                    For Each kvp As KeyValuePair(Of String, String) In pFilesDic

                        ' A fresh GUID per file keeps placeholders with the same name apart. For
                        ' example, the value "C:\Vault\Parts\a.ipt" gives "<temp>pdm_<guid>\a.ipt"
                        ' with TargetPath "C:\Vault\Parts"; GetTempPath ends with a separator, so
                        ' none is inserted before pdm_.
                        Dim sessionID As String = String.Format("pdm_{0}", Guid.NewGuid.ToString)
                        Dim tempFilePath As String = String.Format("{0}{1}\{2}", System.IO.Path.GetTempPath, sessionID, System.IO.Path.GetFileName(kvp.Value))

                        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(tempFilePath))
                        ' The file is created with WriteThrough, and the Using block releases the
                        ' handle so the placeholder is not held open when it is used later.
                        Using fs As IO.FileStream = IO.File.Create(tempFilePath, 1024, IO.FileOptions.WriteThrough)
                            fs.Close()
                            fs.Dispose()
                        End Using
                        log(4, String.Format("tmp file '{0}' was created", tempFilePath))

                        Dim pFileDoc As IXPlmDocument = New CXPlmDocumentClass
                        pFileDoc.ParameterList = New CParameterListClass
                        pFileDoc.ParameterList.FieldCollection.AddField("ModelFullName", tempFilePath)
                        pFileDoc.ParameterList.FieldCollection.AddField("TargetPath", System.IO.Path.GetDirectoryName(kvp.Value))
                        pFileDoc.ParameterList.FieldCollection.AddField("NewName", "")


                        pChildDoc = New CXPlmDocumentClass
                        pChildDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "addFile", pFileDoc)

                        If (pInputDoc.Children Is Nothing) Then pInputDoc.Children = New CXPlmDocumentCollection
                        pInputDoc.Children.Add(pChildDoc)
                    Next

                End If
            End If

            Return pInputDoc

        Catch ex As Exception
            Throw
        End Try

    End Function

#Region "Logging"

    ''' <summary>
    ''' Every log helper is a no-op while comLog is Nothing or disabled.
    ''' </summary>
    Public Sub logStart(ByVal methodBase As Reflection.MethodBase, ByVal level As Integer)
        ' Enter and Leave entries bracket a method; callers pair each logStart with a logEnd at
        ' the same level, mostly in a Finally block.
        If (comLog?.Enabled = True) Then
            comLog.Enter(pdmpLoggingTagName, level, methodBase.Name)
        End If
    End Sub

    Public Sub logEnd(ByVal level As Integer)
        If (comLog?.Enabled = True) Then
            comLog.Leave(pdmpLoggingTagName, level)
        End If
    End Sub

    ''' <summary>
    ''' Writes a plain text entry at the given level under pdmpLoggingTagName.
    ''' </summary>
    Public Sub log(ByVal level As Integer, ByVal message As String)
        If (comLog?.Enabled = True) Then
            comLog.WriteInfo(pdmpLoggingTagName, level, message)
        End If
    End Sub

    ''' <summary>
    ''' Writes the document's parameter list, so doc must not be Nothing while logging is enabled.
    ''' </summary>
    Public Sub log(ByVal level As Integer, ByVal doc As IXPlmDocument)
        If (comLog?.Enabled = True) Then
            comLog.WriteParameterList(pdmpLoggingTagName, level, doc.ParameterList, True)
        End If
    End Sub

    Public Sub log(ByVal level As Integer, ByVal parameterList As IParameterList)
        If (comLog?.Enabled = True) Then
            comLog.WriteParameterList(pdmpLoggingTagName, level, parameterList, True)
        End If
    End Sub

    ''' <summary>
    ''' An empty message is skipped, but the parameter list is still written.
    ''' </summary>
    Public Sub log(ByVal level As Integer, ByVal message As String, ByVal doc As IXPlmDocument)
        If (comLog?.Enabled = True) Then
            If (Not String.IsNullOrEmpty(message)) Then
                comLog.WriteInfo(pdmpLoggingTagName, level, message)
            End If
            comLog.WriteParameterList(pdmpLoggingTagName, level, doc.ParameterList, True)
        End If
    End Sub

    Public Sub log(ByVal level As Integer, ByVal message As String, ByVal paramList As IParameterList)
        If (comLog?.Enabled = True) Then
            If (Not String.IsNullOrEmpty(message)) Then
                comLog.WriteInfo(pdmpLoggingTagName, level, message)
            End If
            comLog.WriteParameterList(pdmpLoggingTagName, level, paramList, True)
        End If
    End Sub

    ''' <summary>
    ''' ex.ToString() includes the exception type, message and stack trace, and is written as an
    ''' error entry.
    ''' </summary>
    Public Sub log(ByVal level As Integer, ByVal ex As Exception)
        If (comLog?.Enabled = True) Then
            comLog.WriteError(pdmpLoggingTagName, level, ex.ToString())
        End If
    End Sub

#End Region

End Module
