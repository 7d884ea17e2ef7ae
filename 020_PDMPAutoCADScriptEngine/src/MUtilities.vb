''' <summary>
''' Module-level helpers that connect this engine to a document-management back end and to a CAD
''' connector, sharing their objects through module-wide variables. initLogging and initApplication
''' create the logger, class factory, utilities and connectors, and releaseApplication tears them
''' down again, closing the logger last. Back-end requests are head documents whose parameter lists
''' come from named transaction definitions, optionally with child documents, sent through the
''' connector's InvokeMethod. connect must succeed first, because the vault and user values it
''' stores feed the vault, check-out and session-name helpers. Failures are either logged and
''' rethrown, or passed to errorhandler, which shows or stores the message depending on
''' errorHandlerType.
''' </summary>
Module MUtilities

    ''' <summary>
    ''' Cached reply of the getVaultViews transaction. It is filled by whichever of
    ''' isDocumentInVault or isDocumentInVault2 runs first, and both reuse it afterwards. Nothing in
    ''' this module clears it once it holds a reply.
    ''' </summary>
    Private m_pViews As CalroTec.IXPlmDocument

    ''' <summary>
    ''' Win32 imports used by openPdmpToolForSearching to show an already running search window and
    ''' bring it to the front. ShowWindow takes the window handle narrowed to Integer.
    ''' </summary>
    Private Declare Function ShowWindow Lib "user32" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer
    Private Declare Function SetForegroundWindow Lib "user32" (ByVal handle As IntPtr) As Integer

    ''' <summary>
    ''' m_init lets initApplication and releaseApplication each do their work only once per
    ''' init/release cycle. m_connected records a successful connect, so later connect calls skip
    ''' the back-end round trip.
    ''' </summary>
    Private m_init As Boolean = False
    Private m_connected As Boolean = False

    ''' <summary>
    ''' Handles exceptions and errors and puts messages for the transactions.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub errorhandler()
        ' Meant for use after On Error GoTo: it reads the legacy Err object and does nothing when
        ' no error is set. errorHandlerType 0 shows a message box and 1 stores the text in
        ' errorMessage. Any other value only clears the error.
        Dim s As String

        If (Err.Number <> 0) Then
            s = Err.Description
            'no user parameter
            If errorHandlerType = 0 Then
                MsgBox(s, vbInformation, "Exception message")
            End If
            If errorHandlerType = 1 Then
                errorMessage = s
            End If

            ' Clearing Err stops a later call from reporting the same error again.
            Err.Clear()
            Exit Sub
        End If
    End Sub
    Public Sub errorhandler(ex As Exception)
        ' Exception overload for Try/Catch callers, routed by errorHandlerType in the same way.
        ' The message-box title comes from a message lookup on utilities, so with type 0 utilities
        ' must already exist. There is no Err state here to clear.
        Dim s As String = ex.Message

        'no user parameter
        If errorHandlerType = 0 Then
            MsgBox(s, vbInformation, utilities.GetMessage("PDMP0023"))
        End If
        If errorHandlerType = 1 Then
            errorMessage = s
        End If

        Exit Sub
    End Sub
    ''' <summary>
    ''' It creates a new Application instance for further use.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function initApplication() As Boolean

        ' Any failure in the constructor chain below jumps to L0, so m_init stays False and the
        ' next call starts over. That retry replaces any objects already created.
        On Error GoTo L0

        ' Once initialisation has succeeded, later calls return True at once.
        If (m_init) Then Return True
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Call logStart(System.Reflection.MethodInfo.GetCurrentMethod, 2)

        factory = New SolmeTro.CXPlmClassFactory
        Call log(3, "XPlmFactory was instantiated")
        ' The application object is made by the factory, so the factory must exist first;
        ' releaseApplication destroys it last for the same reason.
        app = factory.Create()
        Call log(3, "XPlmCOMApplication was instantiated")

        utilities = New SolmeTro.CXPlmUtilities
        Call log(3, "XPlmUtilities was instantiated")

        pdmpConnector = New PDMPConnector.CPDMPConnector
        Call log(3, "PDMPConnector was instantiated")

        autoCADConnector = New XPlmAutoCADConnector.CAutoCAD
        Call log(3, "XPlmAutoCADConnector was instantiated")

        Call logEnd(2)
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        OpenEvent_Available = True
        m_init = True
        Return True

' Reached only through On Error GoTo; the Return True above keeps the success path from falling
' through.
L0:
        Call errorhandler()
        Return False
    End Function

    Public Function createSerialNumber(strSerialNumberName As String) As String
        Try
            ' Builds a two-level request. The head document carries the createSerialNumbers
            ' transaction, filled from an input document holding SerialNumberName, and its single
            ' child carries the createSerialNumber transaction.
            Call logStart(System.Reflection.MethodInfo.GetCurrentMethod, 2)
            'Create Document
            Dim pInputDoc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
            pInputDoc.ParameterList = New CalroTec.CParameterList
            pInputDoc.ParameterList.FieldCollection.AddField("SerialNumberName", strSerialNumberName)

            Dim pOutputDoc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
            pOutputDoc.ParameterList = getXMLParameterList("createSerialNumbers", pInputDoc)

            pOutputDoc.Children = New CalroTec.CXPlmDocumentCollection
            Dim pInputDocCreate As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
            pInputDocCreate.ParameterList = getXMLParameterList("createSerialNumber", Nothing)

            pOutputDoc.Children.Add(pInputDocCreate)

            ' The serial number is read from the SerialNumber field of the reply child at Item(1).
            ' Any failure in the request or in this lookup is logged at level 2 and rethrown,
            ' while the Finally block still writes logEnd.
            Dim strSerialNumber As String = pdmpConnector.InvokeMethod(pOutputDoc).Children.Item(1).ParameterList.FieldCollection.getItemByName2("SerialNumber")
            Call log(3, String.Format("serial number '{0}' was created", strSerialNumber))
            Return strSerialNumber
        Catch ex As Exception
            Call log(2, ex)
            Throw
        Finally
            Call logEnd(2)
        End Try
    End Function
#Region "logging"
    Public Function initLogging() As Boolean
        ' The On Error handler sends any failure, including config text that Convert cannot parse,
        ' to L0, where it is reported and False is returned.
        On Error GoTo L0

        ' An existing log manager is kept, so repeated calls continue the same log.
        If xplmComLogging Is Nothing Then
            'start logging
            xplmComLogging = New XPlmComLog.LogManager
        Else
            'and continue logging
        End If

        Dim theMethod As System.Reflection.MethodBase = Nothing
        theMethod = System.Reflection.MethodInfo.GetCurrentMethod

        Dim str As String = Nothing
        ' Comparing with True makes a Nothing result from the null-conditional read count as not
        ' enabled.
        If xplmComLogging?.Enabled = True Then
            str = "Log already Initialized"
        Else
            ' When utilities does not exist yet it is created here and its configuration files are
            ' loaded, so logging can be set up before initApplication.
            If utilities Is Nothing Then
                utilities = New SolmeTro.CXPlmUtilities
                utilities.ReadXmlConfigurationFiles()
            End If
            Dim strEnabled As String = utilities?.GetProperty("EnablePDMPLogging")
            Dim strLogLevel As String = utilities?.GetProperty("PDMPLogLevel")
            Dim strLogFile As String = utilities?.GetProperty("PDMPLogFile")
            Dim strIncludeDate As String = utilities?.GetProperty("PDMPLogIncludeDate")
            Dim strLogType As String = utilities?.GetProperty("PDMPLogType")
            Dim enabled As Boolean = False
            ' Missing values default to disabled and level 0. For example, PDMPLogLevel "3"
            ' becomes 3 and an empty value stays 0.
            If Not String.IsNullOrEmpty(strEnabled) Then enabled = Convert.ToBoolean(strEnabled)
            Dim iLogLevel As Integer = 0
            If Not String.IsNullOrEmpty(strLogLevel) Then iLogLevel = Convert.ToInt32(strLogLevel)

            If enabled Then
                ' Logging enabled but with no log file returns True without creating a log; str
                ' stays Nothing and later log calls remain no-ops.
                If String.IsNullOrEmpty(strLogFile) Then
                    Return True
                End If
                ' Log type used when none is configured.
                If String.IsNullOrEmpty(strLogType) Then strLogType = "SharedXMLAppendLog"

                Dim aFieldCollection As CalroTec.IFieldCollection = New CalroTec.CFieldCollection
                aFieldCollection.AddField("File", strLogFile)
                aFieldCollection.AddField("Type", strLogType)
                aFieldCollection.AddField("LogLevel", iLogLevel)
                aFieldCollection.AddField("IncludeDate", strIncludeDate)
                aFieldCollection.AddField("Title", System.Reflection.Assembly.GetExecutingAssembly().FullName)
                ' The version text is "V." followed by the assembly version of the assembly that
                ' holds CScriptEngine.
                aFieldCollection.AddField("Version", String.Format("V.{0}", System.Reflection.Assembly.GetAssembly(GetType(PDMPAutoCADScriptEngine.CScriptEngine)).GetName().Version))

                'set up a named source for my logging information
                '"PDMP" is the Name in the XPlmComLog.xml file
                'this is required
                xplmComLogging.RegisterName(pdmpLoggingTagName, pdmpLoggingTagName)

                'this step initializes our common logging object with the value of (loglevel)
                'and here the Log File is defined
                'this is required
                xplmComLogging.Create(aFieldCollection)

                str = "XplmComLog was instantiated"
            End If
        End If

        ' The start and end entries are written after setup, so they land in the new log when it
        ' was just enabled. When logging stays disabled, all three calls do nothing.
        Call logStart(theMethod, 2)
        Call log(3, str)
        Call logEnd(2)

        Return True

L0:
        Call errorhandler()
        Return False
    End Function
#End Region
    Public Function getXMLParameterList(strAlias As String, pDoc As CalroTec.IXPlmDocument) As CalroTec.IParameterList

        Try
            ' Resolves a named transaction to a parameter list filled from pDoc. Only
            ' createSerialNumber, connect and isDocumentInVault2 resolve through here. The other
            ' senders in this module call utilities.GetXmlParameterList on transactionFile
            ' directly and never consult the dictionary.
            Call logStart(System.Reflection.MethodInfo.GetCurrentMethod, 3)
            Dim pParam As CalroTec.IParameterList = Nothing
            Dim strParamList As String
            ' When TransactionParam is Nothing, strParamList stays Nothing, which IsNullOrEmpty
            ' treats as empty, so the file lookup below is used.
            If TransactionParam IsNot Nothing Then
                strParamList = TransactionParam.getStructure("DictionaryEntries").FieldCollection.getItemByName2(strAlias)
            End If
            ' A non-empty XML string stored in the DictionaryEntries structure under the alias
            ' takes precedence over the transaction file.
            If Not String.IsNullOrEmpty(strParamList) Then
                pParam = utilities.GetXmlParameterListFromXMLString(strParamList, strAlias, pDoc)
                log(10, String.Format("get transaction '{0}' from dic", strAlias))
            Else
                pParam = utilities.GetXmlParameterList(transactionFile, strAlias, pDoc)
                log(10, String.Format("get transaction '{0}' from file", strAlias))
            End If
            Return pParam
        Catch ex As Exception
            ' Lookup failures are logged at level 3 and rethrown, so a bad definition reaches the
            ' caller as an exception.
            Call log(3, ex)
            Throw
        Finally
            Call logEnd(3)
        End Try

    End Function

    Public Function releaseApplication() As Boolean
        ' If any release step fails, control jumps to L0 with m_init still True, so a later call
        ' retries the whole release.
        On Error GoTo L0

        ' Without a successful initApplication there is nothing to release, and True is returned.
        If Not m_init Then Return True
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Call logStart(System.Reflection.MethodInfo.GetCurrentMethod, 2)

        ' The CAD connector is quit first, before the objects it may use are dropped.
        autoCADConnector.Quit
        autoCADConnector = Nothing
        Call log(3, "XPlmAutoCADConnector were released")

        pdmpConnector = Nothing
        Call log(3, "PDMPConnector was released")


        utilities = Nothing
        Call log(3, "XPlmUtilities was released")

        app = Nothing
        Call log(3, "XPlmCOMApplication was released")

        ' The factory is destroyed last, because the application above came from it.
        If Not factory Is Nothing Then
            factory.Destroy()
            factory = Nothing
        End If
        Call log(3, "XPlmFactory was released")

        Call log(3, "PDMPLog will be released")
        Call logEnd(2)

        ' The logger is closed only after the final entries are written. From here on
        ' xplmComLogging is Nothing, so every log helper is a no-op until initLogging runs again.
        xplmComLogging.Close()
        xplmComLogging = Nothing
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        m_init = False
        Return True
L0:                           'error handler
        Call errorhandler()
        Return False
    End Function


    Public Function connect(Optional strFileName As String = "") As Boolean

        Try
            ' Opens the back-end session once; while m_connected is set, later calls only return
            ' True. The reply fills the module-wide VaultName, VaultFullPath, User, UserID and
            ' UserFullName. Connector failures are logged and rethrown with m_connected still
            ' False.
            Call logStart(System.Reflection.MethodInfo.GetCurrentMethod, 2)
            Call log(3, "connect = " & Convert.ToString(m_connected))
            If Not m_connected Then

                Dim pHeadDoc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
                Dim pInputDoc As CalroTec.IXPlmDocument
                ' A given file name is used as ModelFullName. Otherwise the active CAD document is
                ' used, and if there is none, a placeholder with an empty ModelFullName.
                If Not String.IsNullOrEmpty(strFileName) Then
                    pInputDoc = New CalroTec.CXPlmDocument
                    pInputDoc.ParameterList = New CalroTec.CParameterList
                    pInputDoc.ParameterList.FieldCollection.AddField("ModelFullName", strFileName)
                Else
                    ' The null-conditional call yields Nothing when the CAD connector has not been
                    ' created, which also leads to the placeholder document.
                    pInputDoc = autoCADConnector?.GetActiveDocument2

                    If pInputDoc Is Nothing Then
                        pInputDoc = New CalroTec.CXPlmDocument
                        pInputDoc.ParameterList = New CalroTec.CParameterList
                        pInputDoc.ParameterList.FieldCollection.AddField("ModelFullName", "")
                    End If
                End If
                Dim pParam As CalroTec.IParameterList = getXMLParameterList("connect", pInputDoc)
                ' A missing connect transaction returns False without contacting the back end.
                If pParam Is Nothing Then
                    Return False
                End If
                pHeadDoc.ParameterList = pParam
                Call log(3, "HEADDOCUMENT", pHeadDoc)
                Dim pOutputDoc As CalroTec.IXPlmDocument = pdmpConnector.InvokeMethod(pHeadDoc)
                VaultName = pOutputDoc.ParameterList.FieldCollection.getItemByName2("Vault")
                VaultFullPath = pOutputDoc.ParameterList.FieldCollection.getItemByName2("VaultFullPath")
                User = pOutputDoc.ParameterList.FieldCollection.getItemByName2("User")
                UserID = pOutputDoc.ParameterList.FieldCollection.getItemByName2("UserID")
                UserFullName = pOutputDoc.ParameterList.FieldCollection.getItemByName2("UserFullName")

                Call log(3, "OUTPUT", pOutputDoc)
                ' Set only after the reply was read, so a failure anywhere above lets the next
                ' call try again.
                m_connected = True
            End If

            Return m_connected

        Catch ex As Exception
            Call log(2, ex)
            Throw
        Finally
            Call logEnd(2)
        End Try

    End Function

    Public Function disconnect() As Boolean

        Try
            ' Sends the disconnect transaction only while connected and returns True also when not
            ' connected. It returns False only when the disconnect definition is missing. Only
            ' VaultName, VaultFullPath and User are cleared; UserID, UserFullName and the cached
            ' session names keep their values.
            Call logStart(System.Reflection.MethodInfo.GetCurrentMethod, 2)
            Call log(3, "connect = " & Convert.ToString(m_connected))

            If m_connected = True Then
                Dim pHeadDoc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
                Dim pTrans As CalroTec.IParameterList = utilities.GetXmlParameterList(transactionFile, "disconnect", Nothing)
                If pTrans Is Nothing Then
                    Return False
                End If
                pHeadDoc.ParameterList = pTrans
                Call log(3, "HEADDOCUMENT", pHeadDoc)
                Dim pOutputDoc As CalroTec.IXPlmDocument = pdmpConnector.InvokeMethod(pHeadDoc)
                VaultName = ""
                VaultFullPath = ""
                User = ""
                Call log(3, "OUTPUT", pOutputDoc)
                m_connected = False

            End If

            Return True

        Catch ex As Exception
            Call log(2, ex)
            Throw
        Finally
            Call logEnd(2)
        End Try

    End Function

    Public Function getFileDetails(aDocs As CalroTec.IXPlmDocumentCollection) As CalroTec.IXPlmDocumentCollection
        Try
            ' Sends one getFileDetails request whose children are one getFileDetail list per input
            ' document, in input order, and returns the reply's children. No reply gives Nothing,
            ' and exceptions pass through unchanged.
            Dim pHeadDoc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
            pHeadDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "getFileDetails", Nothing)
            Dim pInDoc As CalroTec.IXPlmDocument
            For Each pDoc As CalroTec.IXPlmDocument In aDocs
                pInDoc = New CalroTec.CXPlmDocument
                pInDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "getFileDetail", pDoc)
                ' The children collection is created only when the first input is seen, so an
                ' empty input sends a head document without children.
                If pHeadDoc.Children Is Nothing Then pHeadDoc.Children = New CalroTec.CXPlmDocumentCollection
                pHeadDoc.Children.Add(pInDoc)
            Next
            Dim pOutDoc As CalroTec.IXPlmDocument = pdmpConnector.InvokeMethod(pHeadDoc)
            If pOutDoc Is Nothing Then
                Return Nothing
            End If
            Return pOutDoc.Children
        Catch ex As Exception
            Throw
        End Try

    End Function

    Public Function getFileDetails_Bulk(aDocs As CalroTec.IXPlmDocumentCollection) As CalroTec.IXPlmDocumentCollection
        ' Same request shape as getFileDetails, but with the getFileDetails_Bulk head transaction.
        Dim outCollection As CalroTec.IXPlmDocumentCollection
        Try

            outCollection = Nothing

            Dim pHeadDoc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument

            pHeadDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "getFileDetails_Bulk", Nothing)

            Dim pInDoc As CalroTec.IXPlmDocument
            For Each pDoc As CalroTec.IXPlmDocument In aDocs
                pInDoc = New CalroTec.CXPlmDocument
                pInDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "getFileDetail", pDoc)
                If pHeadDoc.Children Is Nothing Then
                    pHeadDoc.Children = New CalroTec.CXPlmDocumentCollection
                End If
                pHeadDoc.Children.Add(pInDoc)
            Next

            Dim pOutDoc As CalroTec.IXPlmDocument = pdmpConnector.InvokeMethod(pHeadDoc)

            If pOutDoc IsNot Nothing Then
                If pOutDoc.Children IsNot Nothing Then
                    outCollection = pOutDoc.Children
                End If
            End If

            ' Nothing is returned both when there is no reply and when the reply has no children,
            ' so callers need only one null check.
            getFileDetails_Bulk = outCollection

        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function isVaultDocument(aDoc As CalroTec.IXPlmDocument) As Boolean
        Try
            ' Asks for the file details of one document. It returns True only when the FileID of
            ' the reply child at Item(1) parses as an Int32 greater than zero. For example "42"
            ' gives True, while "0", "-1", "abc" or an empty value give False. A Nothing input
            ' returns False without any request.
            Dim strID As String
            Dim iID As Integer
            isVaultDocument = False
            If aDoc IsNot Nothing Then
                Dim aDocCollection As CalroTec.IXPlmDocumentCollection = New CalroTec.CXPlmDocumentCollection
                aDocCollection.Add(aDoc)
                Dim pDocs As CalroTec.IXPlmDocumentCollection = getFileDetails(aDocCollection)
                strID = Nothing
                iID = 0
                If pDocs IsNot Nothing Then
                    If pDocs.Count > 0 Then
                        strID = pDocs.Item(1).ParameterList.FieldCollection.getItemByName2("FileID")
                        If Not String.IsNullOrEmpty(strID) Then
                            If Int32.TryParse(strID, iID) Then
                                If iID > 0 Then
                                    isVaultDocument = True
                                End If
                            End If
                        End If

                    End If
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function isDocumentInVault(pDispatch As Object) As Boolean
        Try
            ' Works from a CAD document object, or from the active document when Nothing is
            ' passed, and reads its full name through the CAD connector. No active document or an
            ' empty name gives False. Otherwise the name is tested against each view root in the
            ' Result structure of the cached views reply. Failures other than the active-document
            ' lookup are rethrown.
            isDocumentInVault = False
            Dim strModelFullName As String = Nothing
            Dim isValidDispatch As Boolean = False
            If pDispatch Is Nothing Then
                Try
                    ' A failure here only means there is no active document, so it is swallowed
                    ' and the method goes on to return False.
                    pDispatch = autoCADConnector.GetActiveDocument()
                Catch ex As Exception
                    'do nothing, there is no active doc
                End Try
            End If
            If Not pDispatch Is Nothing Then
                strModelFullName = autoCADConnector.GetFullName(pDispatch)
                If Not String.IsNullOrEmpty(strModelFullName) Then
                    isValidDispatch = True
                End If
            End If

            If isValidDispatch Then
                If Not String.IsNullOrEmpty(strModelFullName) Then
                    If m_pViews Is Nothing Then
                        Dim pDoc As CalroTec.IXPlmDocument
                        pDoc = New CalroTec.CXPlmDocument
                        ' This reads the definition straight from transactionFile, while
                        ' isDocumentInVault2 goes through getXMLParameterList. Whichever runs
                        ' first fills the shared m_pViews cache for both.
                        pDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "getVaultViews", Nothing)
                        If pDoc.ParameterList Is Nothing Then
                            Return False
                        End If
                        m_pViews = pdmpConnector.InvokeMethod(pDoc)
                    End If
                    ' m_pViews stays Nothing when the connector gives no reply, so the next call
                    ' asks the back end again.
                    If m_pViews Is Nothing Then Return False
                    If m_pViews.ParameterList Is Nothing Then Return False
                    Dim oStruc As CalroTec.IStructure = m_pViews.ParameterList.getStructure("Result")
                    If oStruc Is Nothing Then Return False
                    Dim strView As String
                    For Each pField As CalroTec.IField In oStruc.FieldCollection
                        strView = pField.StringValue
                        ' A view matches only when its path is followed by the directory separator (a
                        ' backslash on Windows) anywhere in the lowercased name. For example, view
                        ' "C:\Vault" matches "c:\vault\a.dwg" but not "c:\vault2\a.dwg".
                        If strModelFullName.ToLower.Contains(String.Format("{0}{1}", strView.ToLower, IO.Path.DirectorySeparatorChar)) Then
                            Return True
                        End If
                    Next
                End If
            End If
            Return isDocumentInVault
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Function getBaseDirectory(aModelFullName As String) As String
        ' Returns the folder that utilities derives from the full name, but only when the name
        ' starts with VaultFullPath, ignoring case. Otherwise, and before connect has set
        ' VaultFullPath, it returns Nothing. Example: with VaultFullPath "C:\Vault", both
        ' "c:\vault\a\b.dwg" and "C:\Vault2\x.dwg" pass this prefix test, while "D:\x.dwg" does
        ' not.
        Call logStart(System.Reflection.MethodInfo.GetCurrentMethod, 10)
        getBaseDirectory = Nothing
        If VaultFullPath Is Nothing Then
            Call logEnd(10)
        Else
            If aModelFullName.StartsWith(VaultFullPath, True, Nothing) Then
                getBaseDirectory = utilities.GetPathByFullname(aModelFullName)
            End If
            Call logEnd(10)
        End If
    End Function

    Public Function getBaseDirectoryFromDispachPointer(disp As Object) As String
        ' Resolves the CAD object's full name and passes it to getBaseDirectory; an empty name
        ' gives Nothing. Exceptions are not thrown but reported through errorhandler(ex), after
        ' which Nothing is returned.
        Call logStart(System.Reflection.MethodInfo.GetCurrentMethod, 10)
        Try
            Dim strFullName As String = autoCADConnector.GetFullName(disp)
            If String.IsNullOrEmpty(strFullName) Then Return Nothing

            Return getBaseDirectory(strFullName)
        Catch ex As Exception
            errorhandler(ex)
        Finally
            Call logEnd(10)
        End Try
        Return Nothing
    End Function

    Public Function isDocumentInVault2(strModelFullName As String) As Boolean
        Try
            ' Name-based variant of isDocumentInVault for callers that already hold a full path,
            ' so no CAD object or active document is involved. An empty name returns False before
            ' any back-end request.
            isDocumentInVault2 = False
            If String.IsNullOrEmpty(strModelFullName) Then
                Return False
            End If

            ' The name is lowercased once here, and each view root is lowercased in the loop, so
            ' the containment test below ignores case.
            strModelFullName = strModelFullName.ToLower

            If m_pViews Is Nothing Then
                Dim pDoc As CalroTec.IXPlmDocument
                pDoc = New CalroTec.CXPlmDocument
                ' Unlike isDocumentInVault, the views transaction is resolved through
                ' getXMLParameterList, so a dictionary entry for getVaultViews is honoured here.
                pDoc.ParameterList = getXMLParameterList("getVaultViews", Nothing)
                If pDoc.ParameterList Is Nothing Then
                    Return False
                End If
                m_pViews = pdmpConnector.InvokeMethod(pDoc)
            End If
            If m_pViews Is Nothing Then Return False
            If m_pViews.ParameterList Is Nothing Then Return False
            Dim oStruc As CalroTec.IStructure = m_pViews.ParameterList.getStructure("Result")
            If oStruc Is Nothing Then Return False
            Dim strView As String
            For Each pField As CalroTec.IField In oStruc.FieldCollection
                strView = pField.StringValue.ToLower
                ' The same rule applies as in isDocumentInVault: the view path must be followed by
                ' the directory separator, compared in lower case.
                If strModelFullName.Contains(String.Format("{0}{1}", strView, IO.Path.DirectorySeparatorChar)) Then
                    Return True
                End If
            Next
            Return isDocumentInVault2
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function isCheckedOut(aDoc As CalroTec.IXPlmDocument, ByRef byMe As Boolean) As Boolean
        Try


            ' Reads the lock fields from the bulk file details of one document. The result is True
            ' whenever a lock user is present. byMe is assigned only when the method gets past the
            ' early returns; on those returns the caller's value stays unchanged.
            isCheckedOut = False

            If aDoc Is Nothing Then Return False

            '1st get File Details
            Dim aDocCollection As CalroTec.IXPlmDocumentCollection = New CalroTec.CXPlmDocumentCollection
            aDocCollection.Add(aDoc)
            Dim pDocs As CalroTec.IXPlmDocumentCollection = getFileDetails_Bulk(aDocCollection)
            If pDocs Is Nothing Then Return False
            If Not pDocs.Count > 0 Then Return False
            Dim pDocDetails As CalroTec.IXPlmDocument = pDocs.Item(1)
            Dim strLockUsr As String = pDocDetails.ParameterList.FieldCollection.getItemByName2("mbsLockUser")
            Dim strLockComputer As String = pDocDetails.ParameterList.FieldCollection.getItemByName2("mbsLockComputer")
            Dim strLockPath As String = pDocDetails.ParameterList.FieldCollection.getItemByName2("mbsLockPath")

            If String.IsNullOrEmpty(strLockUsr) Then
                isCheckedOut = False
            Else
                isCheckedOut = True
            End If
            ' This Contains test is case-sensitive and cuts a lock path inside the vault down to
            ' the vault root with a trailing backslash, so a lock in any vault folder matches the
            ' session's vault below.
            If strLockPath.Contains(VaultFullPath & "\") Then
                strLockPath = VaultFullPath & "\"
            End If
            Dim s As String = User & "|" & Net.Dns.GetHostName & "|" & VaultFullPath & "\"
            Dim t As String = strLockUsr & "|" & strLockComputer & "|" & strLockPath
            ' Example: User "u1", host "H1" and VaultFullPath "C:\V" give "u1|H1|C:\V\". A lock by
            ' "U1" on "h1" with path "C:\V\Sub" becomes "U1|h1|C:\V\", and both lowercase to the
            ' same text, so byMe is True.
            If s.ToLower = t.ToLower Then
                byMe = True
            Else
                byMe = False
            End If

            Return isCheckedOut
        Catch ex As Exception
            Throw
        End Try
    End Function

    'Function to get the selected models
    Public Function getSelectedModels_AutoCAD() As CalroTec.IXPlmDocumentCollection
        ' Returns a one-element collection holding the first selected model, or the active
        ' document when nothing is selected. When the active document has ModelType "3", the
        ' selection is not asked for and the active document is used. No active document, or one
        ' without a parameter list, gives Nothing.
        Try
            Call logStart(System.Reflection.MethodInfo.GetCurrentMethod, 2)
            Dim pColl As CalroTec.IXPlmDocumentCollection = Nothing
            Dim pActiveDoc As CalroTec.IXPlmDocument = autoCADConnector.GetActiveDocument2
            If (pActiveDoc IsNot Nothing) AndAlso (pActiveDoc.ParameterList IsNot Nothing) Then
                Dim strModeltype As String = pActiveDoc.ParameterList.FieldCollection.getItemByName2("ModelType")
                Call log(3, "ModelType = " & strModeltype)
                If strModeltype <> "3" Then
                    pColl = autoCADConnector.GetSelectedModels
                End If
                If pColl Is Nothing OrElse pColl.Count < 1 Then
                    If pColl Is Nothing Then pColl = New CalroTec.CXPlmDocumentCollection
                    pColl.Add(pActiveDoc)
                    Call log(3, "pActiveDoc = root")
                Else
                    ' Only the first selected model is kept; any further selections are dropped by
                    ' building a new collection.
                    pActiveDoc = pColl.Item(1)
                    pColl = New CalroTec.CXPlmDocumentCollection
                    pColl.Add(pActiveDoc)
                    Call log(3, "pActiveDoc = a selection")
                End If
            End If
            Return pColl
        Catch ex As Exception
            Call log(2, ex)
            Throw
        Finally
            Call logEnd(2)
        End Try
    End Function

    Public Function updateInputDocuments(pResultTable As CalroTec.ITable, pModelFullName_Doc_Dictionary As Dictionary(Of String, CalroTec.IXPlmDocument)) As Boolean
        ' Collects, in result-table order, the input documents whose ModelFullName appears both in
        ' the table and in the dictionary, and fetches their details in one bulk request. Each
        ' reply's fields are then merged into the input document found again by the reply's
        ' ModelFullName. A null table returns True with no work. Any exception gives False, and
        ' documents updated before it keep their changes.
        Try
            Dim strModelFullName As String
            Dim pDocCollDetails As CalroTec.IXPlmDocumentCollection = Nothing
            Dim pDocCollInput As CalroTec.IXPlmDocumentCollection = Nothing
            Dim pInputDocument As CalroTec.IXPlmDocument
            If Not pResultTable Is Nothing Then
                For Each pFC As CalroTec.IFieldCollection In pResultTable.FieldCollectionTable
                    pInputDocument = Nothing
                    strModelFullName = pFC.getItemByName2("ModelFullName")
                    ' Keys are matched with the dictionary's own comparer, so a name must match a
                    ' key exactly as the comparer defines it. A row listed twice adds the same
                    ' document twice.
                    If pModelFullName_Doc_Dictionary.ContainsKey(strModelFullName) Then
                        pInputDocument = pModelFullName_Doc_Dictionary.Item(strModelFullName)
                        If Not pInputDocument Is Nothing Then
                            If pDocCollInput Is Nothing Then
                                pDocCollInput = New CalroTec.CXPlmDocumentCollection
                            End If
                            pDocCollInput.Add(pInputDocument)
                        End If
                    End If
                Next
                'collected
                If Not pDocCollInput Is Nothing Then
                    pDocCollDetails = getFileDetails_Bulk(pDocCollInput)
                    'getdetails
                    For Each pDoc As CalroTec.IXPlmDocument In pDocCollDetails
                        strModelFullName = pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                        ' Item raises KeyNotFoundException when a reply name is not a key; the
                        ' Catch block turns that into False.
                        pInputDocument = pModelFullName_Doc_Dictionary.Item(strModelFullName)
                        pInputDocument.ParameterList.FieldCollection.Update(pDoc.ParameterList.FieldCollection)
                    Next
                End If
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function isDirty(iDispatch As Object) As Boolean
        Try
            ' Traverses the CAD model from the given object with Nothing as traverse options, then
            ' checks each document in the traversal's Flat collection. It returns True at the
            ' first document whose ModelModifiedCAD is "1"; any other value, including "0" or
            ' empty, counts as unmodified. Exceptions are logged at level 3 and rethrown.
            Call logStart(System.Reflection.MethodInfo.GetCurrentMethod, 3)
            isDirty = False
            Dim pTraverseOptions As CalroTec.ITraverseOptions = Nothing
            Dim pHeadDoc As CalroTec.IXPlmDocument = autoCADConnector.TraverseModel(iDispatch, pTraverseOptions)
            For Each pDoc As CalroTec.IXPlmDocument In pHeadDoc.Flat
                Dim strIsDirty As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelModifiedCAD")
                Dim strModelFullName As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                Call log(3, "ModelFullName = " & strModelFullName & ", isDirty = " & strIsDirty)
                If strIsDirty = "1" Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Call log(3, ex)
            Throw
        Finally
            Call logEnd(3)
        End Try
    End Function

    Public Function invokeAutoCADCoreConsole(aMethodeName As String, aInputParameterList As CalroTec.IParameterList) As Boolean
        Try
            ' Writes a script for the console CAD runtime and runs it. The script text is a
            ' configured format string whose placeholders {0}, {1} and {2} receive the add-in
            ' path, the engine class name and aMethodeName. A template with a higher placeholder
            ' raises FormatException, which is logged and rethrown. Properties are read through a
            ' fresh utilities instance rather than the shared one.
            Call logStart(System.Reflection.MethodInfo.GetCurrentMethod, 3)
            invokeAutoCADCoreConsole = False
            Dim pCurrentUtilities As SolmeTro.CXPlmUtilities = New SolmeTro.CXPlmUtilities
            ' A relative script path lies in the user's temp folder, a relative add-in or console path in the install folder.
            Dim strScript As String = IO.Path.Combine(IO.Path.GetTempPath(), pCurrentUtilities.GetProperty("AutoCADPDMPCoreConsoleScriptPath"))
            Dim strScriptContent As String = pCurrentUtilities.GetProperty("AutoCADPDMPCoreConsoleScript")
            ' Path.Combine returns the second part unchanged when it is already rooted, so an
            ' absolute configured path replaces the base folder.
            Dim strAddinPath As String = IO.Path.Combine(SolmeTro.XPlmConfiguration.InstallDir, pCurrentUtilities.GetProperty("AutoCADPDMPAddinPath"))
            Dim strConsole As String = IO.Path.Combine(SolmeTro.XPlmConfiguration.InstallDir, pCurrentUtilities.GetProperty("AutoCADCoreConsole"))
            strScriptContent = String.Format(strScriptContent, strAddinPath, "PDMPAutoCADScriptEngine.CScriptEngine", aMethodeName)
            ' Any earlier script is deleted before the new content is written, so a leftover file
            ' never supplies the commands.
            If IO.File.Exists(strScript) Then
                IO.File.Delete(strScript)
            End If
            IO.File.WriteAllText(strScript, strScriptContent)

            ' The console and script paths are quoted so paths with spaces reach the console whole.
            pCurrentUtilities.Exec("""" & strConsole & """ /s """ & strScript & """", 1)
            invokeAutoCADCoreConsole = True
        Catch ex As Exception
            Call log(3, ex)
            Throw
        Finally
            Call logEnd(3)
        End Try
    End Function

    Public Function openPdmpToolForSearching() As Boolean
        Try
            ' Requires a connection and connects first when needed; a failed connect returns
            ' False. A running "Search" process whose file description contains the expected
            ' product text is shown and focused. Otherwise the back end is asked to open the tool
            ' through the showSearchTool transaction. True is returned once either path has run.
            Call logStart(System.Reflection.MethodInfo.GetCurrentMethod, 3)
            Dim isOpened As Boolean = False
            If connect("") = False Then Return False

            Dim lisProcess() As System.Diagnostics.Process
            lisProcess = System.Diagnostics.Process.GetProcessesByName("Search")

            If lisProcess.Count > 0 Then
                For Each proc As System.Diagnostics.Process In lisProcess
                    ' If reading MainModule or its version info throws, the exception leaves this
                    ' loop and is rethrown after logging, so the fallback transaction below is not
                    ' sent in that case.
                    Dim versionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(proc.MainModule.FileName)
                    If versionInfo IsNot Nothing AndAlso Not String.IsNullOrEmpty(versionInfo.FileDescription) AndAlso versionInfo.FileDescription.ToUpper.Contains("SOLIDWORKS PDM") Then

                        ' nCmdShow 1 shows the window normally, which also restores it if
                        ' minimised, before it is brought to the foreground. Only the first
                        ' matching process is used.
                        ShowWindow(proc.MainWindowHandle.ToInt32, 1)
                        SetForegroundWindow(proc.MainWindowHandle)
                        isOpened = True
                        Exit For
                    End If
                Next
            Else
                Call log(3, "Search process is not found.")
            End If

            If isOpened = False Then
                'means either excep or proc not found
                Dim pDoc As CalroTec.CXPlmDocument
                pDoc = New CalroTec.CXPlmDocument
                pDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "showSearchTool", Nothing)
                pdmpConnector.InvokeMethod(pDoc)
            End If
            Return True
        Catch ex As Exception
            Call log(3, ex)
            Throw
        Finally
            Call logEnd(3)
        End Try
    End Function

    ''' <summary>
    ''' Get documentParamter and determine if the file is reserved in current Vault
    ''' </summary>
    ''' <param name="fc">Fieldcollection of a document parameterlist.</param>
    ''' <returns>Result as Boolean</returns>
    Friend Function isReserverdInCurrentVault(ByVal fc As CalroTec.IFieldCollection) As Boolean
        ' Builds "|computer|user|path|" in lower case from the lock fields and compares it with
        ' the current session name built from User. If that fails, it compares again with the
        ' session name built from UserFullName. Each session name first loses its trailing "|", so
        ' a lock path below the vault root still matches as a prefix. Example: session
        ' "|h1|u1|c:\v|" becomes "|h1|u1|c:\v", which is a prefix of the lock "|h1|u1|c:\v\sub|",
        ' so the result is True.
        Call logStart(System.Reflection.MethodInfo.GetCurrentMethod, 10)
        Dim lockComputer As String = fc.getItemByName2("mbsLockComputer")
        Dim checkoutUser As String = fc.getItemByName2("mbsLockUser")
        Dim ReservedPath As String = fc.getItemByName2("mbsLockPath")
        Dim aSession As String = buildSessionName(lockComputer, checkoutUser, ReservedPath)
        Dim currentSession As String = getCurrentSessionName()

        ' The length check keeps a single-character name from becoming empty; an empty session
        ' name always skips to the next test.
        If Not String.IsNullOrEmpty(currentSession) AndAlso currentSession.Length > 1 Then
            currentSession = currentSession.Remove(currentSession.Length - 1)
        End If

        'if aSession Contains currentSession Then
        If Not String.IsNullOrEmpty(currentSession) AndAlso aSession.StartsWith(currentSession) Then
            isReserverdInCurrentVault = True
        Else
            Dim currentSessionWithFullnames As String = getCurrentSessionNameWithFullName()

            If Not String.IsNullOrEmpty(currentSessionWithFullnames) AndAlso currentSessionWithFullnames.Length > 1 Then
                currentSessionWithFullnames = currentSessionWithFullnames.Remove(currentSessionWithFullnames.Length - 1)
            End If

            If Not String.IsNullOrEmpty(currentSessionWithFullnames) AndAlso aSession.StartsWith(currentSessionWithFullnames, True, Nothing) Then
                isReserverdInCurrentVault = True
            Else
                isReserverdInCurrentVault = False
            End If
        End If
        Call log(10, "Result: " & isReserverdInCurrentVault.ToString)
        Call logEnd(10)
    End Function

#Region "SessionName"
    Private Sub setCurrentSessionName()
        ' Fills each cached session name only while it is empty, so both keep the values of the
        ' session that first built them. Before connect has set VaultFullPath, only
        ' CurrentSessionName is reset to Nothing, and the full-name variant is left as it was.
        Call logStart(System.Reflection.MethodInfo.GetCurrentMethod, 10)
        If Not String.IsNullOrEmpty(VaultFullPath) Then
            If String.IsNullOrEmpty(CurrentSessionName) Then
                CurrentSessionName = buildSessionName(Net.Dns.GetHostName(), User, VaultFullPath)
            End If
            If String.IsNullOrEmpty(CurrentSessionNameWithFullName) Then
                CurrentSessionNameWithFullName = buildSessionName(Net.Dns.GetHostName(), UserFullName, VaultFullPath)
            End If
        Else
            CurrentSessionName = Nothing
        End If
        Call logEnd(10)
    End Sub

    Private Function getCurrentSessionName() As String
        Try
            ' Builds the session name lazily on first request. Any exception is logged at level 10
            ' and turned into "".
            Call logStart(System.Reflection.MethodInfo.GetCurrentMethod, 10)
            If CurrentSessionName Is Nothing Then
                setCurrentSessionName()
            End If
            getCurrentSessionName = CurrentSessionName
        Catch ex As Exception
            Call log(10, "Exception in getCurrentSessionName")
            Return ""
        Finally
            Call logEnd(10)
        End Try
    End Function


    Public Function getCurrentSessionNameWithFullName() As String
        Try
            ' Same lazy pattern for the session name built from the full user name; it is rebuilt
            ' whenever empty and logged at level 10.
            Call logStart(System.Reflection.MethodInfo.GetCurrentMethod, 10)

            If String.IsNullOrEmpty(CurrentSessionNameWithFullName) Then
                setCurrentSessionName()
            End If
            Call log(10, "Current Session name (with full name) is " & CurrentSessionNameWithFullName)
            getCurrentSessionNameWithFullName = CurrentSessionNameWithFullName
        Catch ex As Exception
            Call log(10, "Exception in getCurrentSessionNameWithFullName")
            Return ""
        Finally
            Call logEnd(10)
        End Try
    End Function

    Private Function buildSessionName(machine As String, userName As String, dir As String) As String
        ' Joins the parts as "|machine|user|dir|" in lower case after dropping one trailing
        ' backslash from dir, so "C:\Vault\" and "C:\Vault" give the same name. Example:
        ' ("H1","U1","C:\Vault\") gives "|h1|u1|c:\vault|".
        Call logStart(System.Reflection.MethodInfo.GetCurrentMethod, 10)
        'make sure, the vault path has no backslash
        If dir.EndsWith("\") Then dir = dir.Remove(dir.Length - 1)

        Dim sessionName As String = "|" & machine & "|" & userName & "|" & dir & "|"

        Call logEnd(10)
        Return sessionName.ToLower
    End Function
#End Region


    ''' <summary>
    ''' Looks up the definition in transactionFile only, filled from pDisp, and hands it back
    ''' through the ByRef argument. That argument is cleared first, so a failed lookup never leaves
    ''' the caller's earlier value in place.
    ''' </summary>
    Public Function transactionExists(aliasname As String, ByRef transactionParameterList As CalroTec.IParameterList, pDisp As Object) As Boolean
        ' An exception or a lookup that returns Nothing counts as a missing transaction.
        transactionParameterList = Nothing
        Try
            transactionParameterList = utilities.GetXmlParameterList(transactionFile, aliasname, pDisp)
        Catch ex As Exception
            Return False
        End Try
        Return transactionParameterList IsNot Nothing
    End Function


#Region "logging"
    ''' <summary>
    ''' Each helper compares Enabled with True, so it does nothing both when the log manager is
    ''' Nothing and when logging is disabled. logStart passes the method name and logEnd only the
    ''' level; callers pair them with equal levels, as the Finally blocks above do.
    ''' </summary>
    Public Sub logStart(method As System.Reflection.MethodBase, minLogLevel As Integer)
        If xplmComLogging?.Enabled = True Then
            xplmComLogging.Enter(pdmpLoggingTagName, minLogLevel, method.Name)
        End If
    End Sub

    Public Sub logEnd(level As Integer)
        If xplmComLogging?.Enabled = True Then
            xplmComLogging.Leave(pdmpLoggingTagName, level)
        End If
    End Sub

    Public Sub log(level As Integer, [message] As String)
        If xplmComLogging?.Enabled = True Then
            xplmComLogging.WriteInfo(pdmpLoggingTagName, level, [message])
        End If
    End Sub

    ''' <summary>
    ''' Writes the optional message and then the document's parameter list. When logging is on, doc
    ''' must not be Nothing, because its ParameterList is read.
    ''' </summary>
    Public Sub log(level As Integer, message As String, doc As CalroTec.IXPlmDocument)
        If xplmComLogging?.Enabled = True Then
            If Not String.IsNullOrEmpty(message) Then
                xplmComLogging.WriteInfo(pdmpLoggingTagName, level, message)
            End If
            xplmComLogging.WriteParameterList(pdmpLoggingTagName, level, doc.ParameterList, True)
        End If
    End Sub

    ''' <summary>
    ''' Same as the document overload, but takes the parameter list directly.
    ''' </summary>
    Public Sub log(level As Integer, message As String, paramList As CalroTec.IParameterList)
        If xplmComLogging?.Enabled = True Then
            If Not String.IsNullOrEmpty(message) Then
                xplmComLogging.WriteInfo(pdmpLoggingTagName, level, message)
            End If
            xplmComLogging.WriteParameterList(pdmpLoggingTagName, level, paramList, True)
        End If
    End Sub

    ''' <summary>
    ''' ToString writes the exception type, message and stack trace, not only the message.
    ''' </summary>
    Public Sub log(level As Integer, ex As Exception)
        If xplmComLogging?.Enabled = True Then
            xplmComLogging.WriteError(pdmpLoggingTagName, level, ex.ToString)
        End If
    End Sub
#End Region

    Public Function IsOpenedReadonly(aModelFullName As String) As Boolean

        ' A blank or whitespace-only name raises ArgumentNullException. A name the CAD connector
        ' reports as not open gives False; otherwise the connector's read-only flag for that
        ' document is returned.
        If String.IsNullOrWhiteSpace(aModelFullName) Then Throw New ArgumentNullException(NameOf(aModelFullName))

        Dim doc = autoCADConnector.GetDocument(aModelFullName)

        If (doc Is Nothing) Then
            Return False
        End If

        Return autoCADConnector.IsReadOnly(doc)
    End Function

End Module
