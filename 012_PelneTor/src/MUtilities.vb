' Shared helper module that connects the add-in to the CAD connector, the PDM connector and the
' logging service, and wraps the common operations on them. initApplication must run first: it
' creates the global service objects held in MGlobal, sets up logging, reads the error-handler
' mode and counts callers, so that releaseApplication tears everything down only when the last
' caller leaves. connect and disconnect run the "connect" and "disconnect" transactions from the
' transaction XML file and cache the vault, vault path and user in MGlobal. Traversal, flattening,
' save and file-detail helpers build CXPlmDocument parameter lists, send them through xplmCAD or
' xplmPLM, and write the results back into the documents. Most failures end in errorhandler, which
' logs them and then either shows a dialog or stores the message, depending on the mode.
Imports PDMPConnector
Imports SolmeTro
Imports XPlmComService
Imports CalroTec
Imports XPlmNXConnector
Imports System.Reflection
Imports System.Text
Imports System.Collections.Generic
Imports XPlmComLog
Imports System.Runtime.InteropServices

''' <summary>
''' Module-level state (m_init, appUserCount, m_connected) is shared by every caller in the process,
''' so initialization, connection and release are reference-counted or guarded here rather than per
''' caller.
''' </summary>
Friend Module MUtilities
    ''' <summary>
    ''' Using Log Warning/Errors on xPlm CAD Application and show to user. Silent = Silent Log without showing something / NonSilent = ShowDialog/ LogError On CAD
    ''' </summary>
    <ComVisible(False)>
    Public Enum ErrorHandlerType As Long
        ''' <summary>
        ''' Default mode: errors are logged and also shown to the user in a message box;
        ''' getErrorHandlerType falls back to this when the property is missing or unparsable.
        ''' </summary>
        NonSilent = 0
        ''' <summary>
        ''' Errors are only logged and their message is kept in MGlobal.errorMessage for the caller
        ''' to read; ShowMessageBox also suppresses every dialog in this mode.
        ''' </summary>
        Silent = 1
    End Enum

#Region "Win32DLLImports"
    ''' <summary>
    ''' Used with nCmdShow 1 (SW_SHOWNORMAL in the Win32 API) to restore an already running search
    ''' window before bringing it to the front.
    ''' </summary>
    Private Declare Function ShowWindow Lib "user32" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer
    ''' <summary>
    ''' Gives focus to the window whose handle is passed; paired with ShowWindow when an existing
    ''' search tool is reused instead of starting a new one.
    ''' </summary>
    Private Declare Function SetForegroundWindow Lib "user32" (ByVal handle As IntPtr) As Integer
#End Region


    ''' <summary>
    ''' Handling Errors
    ''' </summary>
    Public Sub errorhandler(ByRef exception As Exception)
        ' The raw message is kept separately because the dialog and the silent-mode global show
        ' only this short text, while the log gets the full, path-stripped exception text.
        Dim errorMessage As String = exception.Message
        'Get the detailed error message, but remove full path info and write to log
        Dim exDdetailsWithoutFullPath As String = FormatExceptionToString(exception)
        'Reset some internal errorHandling Flags
        Err.Clear()
        ' The mode comes from the "PDMPErrorSilent" property parsed as an integer, so values other
        ' than 0 or 1 (for example "2") fall to Case Else and are logged without any dialog or
        ' stored message.
        Select Case MGlobal.errorHandlerType
            Case ErrorHandlerType.NonSilent 'nonsilent
                log(LogLevel.Error, exDdetailsWithoutFullPath)
                ' The dialog body is resource text "NX0021", a blank line and the exception
                ' message; the caption is resource "NX0020". GetResourceText returns an empty
                ' string if the lookup fails, so the dialog still appears.
                Windows.Forms.MessageBox.Show(String.Format("{0}{1}{1}{2}", MUtilities.GetResourceText("0021"), Environment.NewLine, errorMessage), MUtilities.GetResourceText("0020"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Case ErrorHandlerType.Silent 'silent
                log(LogLevel.Error, exDdetailsWithoutFullPath)
                ' Only the latest error survives here, because each silent error overwrites the
                ' previous value.
                MGlobal.errorMessage = errorMessage
            Case Else
                log(LogLevel.Error, exDdetailsWithoutFullPath)
        End Select
    End Sub


    ''' <summary>
    ''' Turns an exception into log text in which each file path is reduced to its file name, so
    ''' local directory layouts do not end up in the log.
    ''' </summary>
    Private Function FormatExceptionToString(ByRef ex As Exception) As String

        Dim result As String
        Try
            Dim resultSb As New Text.StringBuilder
            ' Each piece is searched on its own, so a path is found per line of the stack trace
            ' rather than once for the whole text.
            Dim exLines() As String = ex.ToString.Split(vbCrLf)
            'Matching paths in detailed exception message and extracting filenames
            Dim regExp As String = "((?:[a-zA-Z]\:){0,1}(?:[\\/][\w.]+){1,})"
            'search matches and replace filenames
            For Each exLine As String In exLines
                Dim pathMatches As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(exLine, regExp, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                If pathMatches.Success Then
                    Dim fileName As String = ""
                    ' Path.GetFileName can throw on characters that are invalid in a path; only
                    ' then is the xPlm utility tried, and if that also fails the path is replaced
                    ' by an empty string.
                    Try 'Primarily we will try to resolve the filename with System.IO.Path.GetFileName method for better performance
                        fileName = System.IO.Path.GetFileName(pathMatches.Value)
                    Catch e As Exception
                        Try 'Now we will try it with xPlm...
                            fileName = New CXPlmUtilities().GetNameByPath(pathMatches.Value)
                        Catch e2 As Exception
                        End Try
                    End Try
                    exLine = exLine.Replace(pathMatches.Value, fileName)
                End If
                resultSb.Append(exLine)
            Next
            result = resultSb.ToString
        Catch ex2 As Exception
            ' If anything in the formatting fails, the log still receives at least the plain
            ' exception message.
            result = ex.Message
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Get usefull information from the application and result in global infoset
    ''' </summary>
    Public Function initApplication() As Boolean
        ' Stays False whenever an exception is raised, for example when a required property is
        ' missing; in that case appUserCount is not incremented and m_init stays False, so the
        ' next call retries the whole setup.
        Dim result As Boolean = False
        Try
            ' The factory is always created, but it is used only when xplmApp has not been created
            ' yet.
            Dim locAppFact As New CXPlmClassFactory
            ' Each global is created only if it is still Nothing, so repeated calls from several
            ' entry points reuse the same service objects.
            If xplmGlobalService Is Nothing Then
                xplmGlobalService = New CGlobalService
            End If

            If xplmApp Is Nothing Then
                xplmApp = locAppFact.Create
            End If

            If xplmPLM Is Nothing Then
                xplmPLM = New CPDMPConnector
            End If

            If xplmCAD Is Nothing Then
                xplmCAD = New CNXConnector
            End If

            ' One-time setup runs only once between releases. initLogging must come before
            ' logStart, because logStart writes only when comLog is enabled, and
            ' getErrorHandlerType relies on xplmApp having been created above.
            If Not m_init Then
                initLogging()
                logStart()
                MGlobal.errorHandlerType = getErrorHandlerType()

                'Post Save Event Registration
                If GetXPlmProperty("NXEvent_SaveNotify") = "TRUE" Then
                    ' The comparison is case-sensitive here (GetXPlmProperty is called without
                    ' toUpper), so only an exact "TRUE" enables the flag; a missing property
                    ' throws and aborts initialization.
                    PelneTor.MGlobal.PostSaveEventEnabled = True
                Else
                    PelneTor.MGlobal.PostSaveEventEnabled = False
                End If

                ' The main window of the host process is stored as a 32-bit integer for use as the
                ' owner of dialogs.
                PelneTor.MGlobal.ParentWindowHandle = Process.GetCurrentProcess().MainWindowHandle.ToInt32

                m_init = True
                logEnd()
            End If
            ' Every successful call adds one user, including the calls that skip setup; each one
            ' must be matched by releaseApplication for the teardown to happen.
            appUserCount += 1
            result = True
        Catch ex As Exception
            errorhandler(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reverses initApplication. Each call removes one user, and only when the count reaches zero
    ''' are the factory destroyed and the four global services cleared.
    ''' </summary>
    Public Function releaseApplication() As Boolean
        Dim result As Boolean = False


        Try
            logStart()
            ' The count never goes below zero, so an extra release call simply triggers the
            ' teardown again.
            If appUserCount > 0 Then appUserCount -= 1
            If appUserCount = 0 Then
                Dim factory As CXPlmClassFactory = New CXPlmClassFactory()
                factory.Destroy()
                PelneTor.MGlobal.xplmCAD = Nothing
                PelneTor.MGlobal.xplmPLM = Nothing
                PelneTor.MGlobal.xplmApp = Nothing
                PelneTor.MGlobal.xplmGlobalService = Nothing
                result = True
                ' Resetting m_init makes the next initApplication run logging setup, mode
                ' detection and the window-handle capture again.
                m_init = False
            End If

            ' The result is True after every call that does not throw, whether or not the teardown
            ' happened.
            result = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Reads the error-handler mode from the "PDMPErrorSilent" property. Integer.TryParse sets
    ''' handler to 0 (NonSilent) on text such as "yes", and any exception, for example xplmApp being
    ''' Nothing, also leaves NonSilent.
    ''' </summary>
    Private Function getErrorHandlerType() As Integer
        Dim handler As Integer = ErrorHandlerType.NonSilent
        Try
            Dim errHandler As String = PelneTor.MGlobal.xplmApp.GetProperty("PDMPErrorSilent")
            If Not String.IsNullOrEmpty(errHandler) Then
                Integer.TryParse(errHandler, handler)
            End If
        Catch ex As Exception
        End Try
        Return handler
    End Function
    ''' <summary>
    ''' Connect PDMP 
    ''' </summary>
    Public Function connect(Optional modelFullName As String = Nothing) As Boolean
        Try
            ' Connection happens once per process until disconnect clears m_connected; later calls
            ' return True without contacting PDM.
            If Not m_connected Then

                logStart()

                ' In mock mode no transaction runs, so CurrentVaultName, LocalVaultDir and
                ' CurrentUser keep whatever values they already had.
                If PelneTor.MGlobal.PDMPMock Then
                    m_connected = True
                    log(LogLevel.Debug, "PDMPMock - NO Connect dialog")
                Else

                    Dim xplmUtil = New CXPlmUtilities
                    Dim xdoc As CXPlmDocument = New CXPlmDocument
                    ' An optional model name is offered to the "connect" transaction template as
                    ' the field ModelFullName, so the template can build its parameters for that
                    ' model.
                    If Not String.IsNullOrEmpty(modelFullName) Then
                        xdoc.ParameterList = New CParameterList
                        xdoc.ParameterList.FieldCollection = New CFieldCollection
                        xdoc.ParameterList.FieldCollection.AddField("ModelFullName", modelFullName)
                    End If
                    Dim param As IParameterList = xplmUtil.GetXmlParameterList(PelneTor.MGlobal.transactionXmlFile, "connect", xdoc)
                    ' A missing or failing "connect" template returns False without setting
                    ' m_connected, so the next call tries again.
                    If param Is Nothing Then
                        Return False
                    Else
                        xdoc.ParameterList = param
                        Dim PLMresult As CXPlmDocument = xplmPLM.InvokeMethod(xdoc)
                        xdoc = Nothing
                        If PLMresult IsNot Nothing Then
                            Dim PLMresultFieldCollection As CFieldCollection = PLMresult.ParameterList.FieldCollection
                            If PLMresultFieldCollection IsNot Nothing Then
                                ' The vault name, local vault path and user returned by PDM are
                                ' cached globally; openPDMPVault and openPdmpToolForSearching read
                                ' them later.
                                PelneTor.MGlobal.CurrentVaultName = PLMresultFieldCollection.getItemByName2("Vault")
                                PelneTor.MGlobal.LocalVaultDir = PLMresultFieldCollection.getItemByName2("VaultFullPath")
                                PelneTor.MGlobal.CurrentUser = PLMresultFieldCollection.getItemByName2("User")
                            End If
                        End If
                    End If
                    ' The module counts as connected even when PDM returned no result document, in
                    ' which case the cached vault details keep their previous values.
                    m_connected = True
                End If


                logEnd()
            End If
            Return m_connected
        Catch ex As Exception
            errorhandler(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Disconnect PDMP 
    ''' </summary>
    Public Function disconnect() As Boolean
        ' Returns True both after a real disconnect and when no connection existed; it returns
        ' False only if the template is missing or an exception is raised.
        Try
            logStart()
            If m_connected Then
                Dim xplmUtil = New CXPlmUtilities
                Dim xdoc As New CXPlmDocument
                Dim param As IParameterList = xplmUtil.GetXmlParameterList(PelneTor.MGlobal.transactionXmlFile, "disconnect")
                If param Is Nothing Then Return False
                xdoc.ParameterList = param
                ' The result document is not inspected; the cached session data below is cleared
                ' regardless of what PDM returned.
                Dim PLMresult As CXPlmDocument = xplmPLM.InvokeMethod(xdoc)
                xdoc = Nothing

                'Clear all informations
                PelneTor.MGlobal.CurrentVaultName = String.Empty
                PelneTor.MGlobal.LocalVaultDir = String.Empty
                PelneTor.MGlobal.CurrentUser = String.Empty
                PelneTor.MGlobal.CurrentSessionName = String.Empty
                m_connected = False
            End If
            Return True
        Catch ex As Exception
            errorhandler(ex)
            Return False
        Finally
            logEnd()
        End Try
    End Function

    ''' <summary>
    ''' True after initApplication finished its one-time setup; cleared by releaseApplication at
    ''' zero users.
    ''' </summary>
    Private m_init As Boolean = False
    ''' <summary>
    ''' Number of outstanding initApplication calls that have not yet been released.
    ''' </summary>
    Private appUserCount As Integer
    ''' <summary>
    ''' Guards connect so that the PDM "connect" transaction runs only once until disconnect.
    ''' </summary>
    Private m_connected As Boolean = False

    ''' <summary>
    ''' Creates the shared LogManager and, if it is not yet enabled, configures it from the PDMP
    ''' logging properties read through xplmApp.
    ''' </summary>
    Public Function initLogging() As Boolean

        Dim result As Boolean = False

        Try
            ' The manager is created only once; later calls reuse it and only retry the
            ' configuration while it is still disabled.
            If comLog Is Nothing Then
                comLog = New LogManager
            End If

            ' The ?. operators let this run even before xplmApp exists; every property then comes
            ' back as Nothing and logging stays disabled.
            If Not comLog?.Enabled Then
                'Get if Logging is enabled by PDMP property
                Dim pdmpEnable As String = PelneTor.MGlobal.xplmApp?.GetProperty("EnablePDMPLogging")
                'taken  the loglevel for PelneTor engine
                Dim logLevel As String = PelneTor.MGlobal.xplmApp?.GetProperty("PDMPLogLevel")
                'taken  the logfile for logging
                Dim logFile As String = PelneTor.MGlobal.xplmApp?.GetProperty("PDMPLogFile")
                'taken  the emable include date information in each log message
                Dim logIncludeDateFormat As String = PelneTor.MGlobal.xplmApp?.GetProperty("PDMPLogIncludeDate")
                'type of logging
                Dim logType As String = PelneTor.MGlobal.xplmApp?.GetProperty("PDMPLogType")

                Dim bEnablePDMPLogging As Boolean = False

                ' Convert.ToBoolean accepts only "True" or "False" in any letter case; any other
                ' text throws, ends in errorhandler, and the function then returns False.
                If Not String.IsNullOrEmpty(pdmpEnable) Then bEnablePDMPLogging = Convert.ToBoolean(pdmpEnable)

                Dim iLogLevel As Integer = 0
                ' A non-numeric level throws in the same way; an empty level means level 0.
                If Not String.IsNullOrEmpty(logLevel) Then iLogLevel = Convert.ToInt32(logLevel)

                If bEnablePDMPLogging Then
                    If String.IsNullOrEmpty(logFile) Then
                        ' Logging was requested but no file was named, so the call succeeds
                        ' without creating a log and comLog stays disabled.
                        Return True
                    Else
                        If String.IsNullOrEmpty(logType) Then
                            ' When no log type is configured, the shared XML append log type is
                            ' used.
                            logType = "SharedXMLAppendLog"
                        End If
                        Dim fieldCollection As IFieldCollection = New CFieldCollection()
                        fieldCollection.AddField("File", logFile)
                        fieldCollection.AddField("Type", logType)
                        fieldCollection.AddField("LogLevel", iLogLevel)
                        fieldCollection.AddField("IncludeDate", logIncludeDateFormat)
                        fieldCollection.AddField("Title", Assembly.GetExecutingAssembly.FullName)
                        ' The logged version is that of the assembly containing CScriptEngine,
                        ' while Title holds the full name of the executing assembly.
                        fieldCollection.AddField("Version", String.Format("V.{0}", Assembly.GetAssembly(GetType(CScriptEngine)).GetName().Version))

                        ' The tag is registered before Create so that every later Enter, Leave and
                        ' Write call that passes pdmpLoggingTagName refers to this log.
                        comLog.RegisterName(PelneTor.MGlobal.pdmpLoggingTagName, PelneTor.MGlobal.pdmpLoggingTagName)

                        'Create log
                        comLog.Create(fieldCollection)

                    End If
                End If
            End If
            ' Every path that does not throw returns True, including the case where logging is
            ' disabled.
            Return True


        Catch ex As Exception
            errorhandler(ex)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Enter by log
    ''' </summary>
    Public Sub logStart()
        'add log
        If comLog?.Enabled Then
            ' Frame 1 of the new stack trace is the method that called logStart, so the log entry
            ' carries the caller's name rather than "logStart".
            Dim oCurrentMethod As MethodBase = New StackTrace().GetFrame(1).GetMethod()
            ' Entries use level 1 here; callers that need another level use the overload below,
            ' and logEnd must be called with the same level to balance the entry.
            comLog.Enter(PelneTor.MGlobal.pdmpLoggingTagName, 1, oCurrentMethod.Name)
        End If

    End Sub
    ''' <summary>
    ''' Enter by log
    ''' </summary>
    Public Sub logStart(ByVal level As Integer)

        If comLog?.Enabled Then
            ' Same caller lookup as the parameterless overload, with the level supplied by the
            ' caller.
            Dim oCurrentMethod As MethodBase = New StackTrace().GetFrame(1).GetMethod()
            comLog.Enter(PelneTor.MGlobal.pdmpLoggingTagName, level, oCurrentMethod.Name)
        End If


    End Sub
    ''' <summary>
    ''' Leave log
    ''' </summary>
    Public Sub logEnd()

        'remove log
        If comLog?.Enabled Then
            ' Closes the level-1 entry opened by logStart; every logStart in this module is paired
            ' with a logEnd, mostly inside Finally blocks.
            comLog.Leave(PelneTor.MGlobal.pdmpLoggingTagName, 1)
        End If
    End Sub
    ''' <summary>
    ''' Leave log
    ''' </summary>
    Public Sub logEnd(ByVal level As Integer)
        'remove log
        If comLog?.Enabled Then
            ' Must use the same level that was passed to logStart(level) so the enter and leave
            ' entries match.
            comLog.Leave(PelneTor.MGlobal.pdmpLoggingTagName, level)
        End If
    End Sub
    ''' <summary>
    ''' log information
    ''' </summary>
    Public Sub log(level As Integer, message As String)
        'add Log
        If comLog?.Enabled Then
            ' Like every log overload here, this does nothing while comLog is Nothing or disabled,
            ' so it can be called before initLogging.
            comLog.WriteInfo(PelneTor.MGlobal.pdmpLoggingTagName, level, message)
        End If
    End Sub

    ''' <summary>
    ''' log information
    ''' </summary>
    Public Sub log(level As Integer, doc As IXPlmDocument)
        'add Log
        If comLog?.Enabled Then
            ' The whole parameter list of the document is written; doc itself must not be Nothing
            ' when logging is enabled.
            comLog.WriteParameterList(PelneTor.MGlobal.pdmpLoggingTagName, level, doc.ParameterList, True)

        End If

    End Sub

    ''' <summary>
    ''' log information
    ''' </summary>
    Public Sub log(level As Integer, parameterList As IParameterList)
        'add Log
        If comLog?.Enabled Then
            ' Writes the given parameter list directly, for callers that have no surrounding
            ' document.
            comLog.WriteParameterList(PelneTor.MGlobal.pdmpLoggingTagName, level, parameterList, True)

        End If
        Return

    End Sub


    ''' <summary>
    ''' The function will be log exception 
    ''' </summary>
    Public Sub log(level As Integer, ex As Exception)
        'add Log
        If comLog?.Enabled Then
            ' Writes the full exception text through WriteError, paths included, unlike
            ' errorhandler, which strips paths first.
            comLog.WriteError(PelneTor.MGlobal.pdmpLoggingTagName, level, ex.ToString)
        End If

    End Sub


    ''' <summary>
    ''' Get o resource message like "NX0019" from CAD resource.
    ''' </summary>
    ''' <param name="idNumber">Number of resource message like "NX0019"</param>
    Public Function GetResourceText(idNumber As String, Optional prefix As String = "") As String
        ' GetResourceText is used inside errorhandler, so it swallows its own failures to avoid
        ' raising a second error while one is being reported.
        logStart()
        Dim result As String = String.Empty
        Try
            ' The default prefix is "NX": id "0021" becomes key "NX0021", while prefix "M" with id
            ' "0007" becomes "M0007".
            If prefix.Length > 0 Then
                result = PelneTor.MGlobal.xplmApp.GetMessage(String.Format("{0}{1}", prefix, idNumber))
            Else
                result = PelneTor.MGlobal.xplmApp.GetMessage(String.Format("{0}{1}", "NX", idNumber))
            End If


        Catch e As Exception
            ' A failed lookup is logged and an empty string is returned, so callers always get a
            ' string.
            log(LogLevel.Error, e)
        Finally
            logEnd()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Get required xPLM property
    ''' </summary>
    ''' <param name="key">key of property</param>
    Public Function GetXPlmProperty(key As String, Optional toUpper As Boolean = False) As String
        ' Unlike GetResourceText, this rethrows on failure: a missing property stops the calling
        ' operation, which is why initApplication, the save helpers and TraverseModel require
        ' their properties to be defined.
        logStart()
        Dim value As String = ""
        Try
            Dim prop As String = String.Empty
            prop = PelneTor.MGlobal.xplmApp.GetProperty(key)
            ' Only Nothing counts as missing; an empty property value passes through and is
            ' returned as an empty string.
            If prop Is Nothing Then
                Throw New ApplicationException(String.Format("Error getting xPLM Property ""{0}"". {1} Current process canceled!", key, vbCrLf))
            End If
            ' Environment references are expanded, so a value such as "%TEMP%\search.exe" comes
            ' back with the real temporary folder in place of %TEMP%.
            prop = Environment.ExpandEnvironmentVariables(prop)
            If toUpper Then
                ' Callers pass toUpper = True to compare against "TRUE" without regard to case.
                prop = prop.ToUpper()
            End If
            value = prop
            log(1, String.Format("Looking for Property: {0} - Result: {1}", key, prop))
        Catch ex As Exception
            log(LogLevel.Error, String.Format("Missing XPlm-Property: {0}", key))
            Throw ex
        Finally
            logEnd()
        End Try

        Return value
    End Function

    ''' <summary>
    ''' Single place for user dialogs. In Silent mode nothing is shown and defaultDlgResult is
    ''' returned, so callers must choose a default that lets the process continue safely.
    ''' </summary>
    Public Function ShowMessageBox(ByVal [text] As String, ByVal caption As String, ByVal msgBoxButtons As MessageBoxButtons, ByVal msgBoxIcon As MessageBoxIcon, Optional ByVal defaultDlgResult As DialogResult = DialogResult.OK) As DialogResult
        Try
            logStart()
            If MGlobal.errorHandlerType = ErrorHandlerType.Silent Then
                log(LogLevel.Trace, "ErrorHandlerType = Silent! No messages will be displayed!")
                Return defaultDlgResult
            Else
                Dim runningEnv As Integer = 1
                Dim result As DialogResult = defaultDlgResult

                ' An empty caption is replaced by the module-wide caption from
                ' MGlobal.MessageBoxCaption.
                If String.IsNullOrEmpty(caption) Then caption = PelneTor.MGlobal.MessageBoxCaption

                If runningEnv Then
                    result = MessageBox.Show([text], caption, msgBoxButtons, msgBoxIcon)
                End If
                Return result
            End If
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try
    End Function

    ''' <summary>
    ''' Flattens a document tree into two collections: DocumentList holds each ModelFullName once
    ''' (the first occurrence seen), and DocumentMultiList keeps every occurrence under its
    ''' lower-case key. Either collection is created if the caller passes Nothing.
    ''' </summary>
    Public Sub Flat(ByRef iDocument As CXPlmDocument, ByRef DocumentList As CXPlmDocumentCollection, ByRef DocumentMultiList As CXPlmMultiMapDocumentCollection, Optional ByVal upperCaseKey As Boolean = False, Optional bottomToTopSort As Boolean = False)

        Try
            logStart()

            Dim key As String = String.Empty

            If DocumentList Is Nothing Then
                DocumentList = New CXPlmDocumentCollection
            End If
            If DocumentMultiList Is Nothing Then
                DocumentMultiList = New CXPlmMultiMapDocumentCollection
            End If

            If iDocument Is Nothing Then
                Throw New Exception("Passed Document is NullPointer")
            End If
            If iDocument.ParameterList Is Nothing Then
                Throw New Exception("Passed Document for Flat Operation has no ParameterList")
            End If

            ' The key is lower case by default, and upper case only for the top document when
            ' upperCaseKey is set, because the recursive calls pass False.
            key = iDocument.ParameterList.FieldCollection.getItemByName2("ModelFullName").ToLower
            If upperCaseKey Then
                key = key.ToUpper()
            End If

            ' Bottom-to-top order visits the children first. For a root R with child C,
            ' DocumentList becomes C, R; without the flag it is R, C. Children are always
            ' flattened top-down, since the recursion passes False.
            If bottomToTopSort Then

                If iDocument.Children IsNot Nothing Then
                    For Each child As CXPlmDocument In iDocument.Children
                        Flat(child, DocumentList, DocumentMultiList, False, False)
                    Next
                End If
                ' The Find check runs before Add, so a model used twice is listed once in
                ' DocumentList but twice in DocumentMultiList.
                If DocumentMultiList.Find(key) Is Nothing Then
                    DocumentList.Add(iDocument)
                End If
                DocumentMultiList.Add(key, iDocument)

            Else

                If DocumentMultiList.Find(key) Is Nothing Then
                    DocumentList.Add(iDocument)
                End If
                DocumentMultiList.Add(key, iDocument)

                If iDocument.Children IsNot Nothing Then
                    For Each child As CXPlmDocument In iDocument.Children
                        Flat(child, DocumentList, DocumentMultiList, False, False)
                    Next
                End If
            End If
        Catch ex As Exception
            ' Errors, including a Nothing document or a missing ParameterList, go to errorhandler,
            ' so the caller gets the partially filled collections and no exception.
            errorhandler(ex)
        Finally
            logEnd()
        End Try
    End Sub

    ''' <summary>
    ''' Saves a model through the CAD connector and returns the value from Save2. Missing save
    ''' options are filled from properties, and errors are only logged, in which case 0 is returned.
    ''' </summary>
    Public Function CADLocalSave(modelFullName As String, Optional saveOptions As CalroTec.CFieldCollection = Nothing, Optional ByRef saveFileResults As CFieldCollection = Nothing) As Integer
        Dim value As Integer = 0
        Dim PostSaveEventEnabled = PelneTor.MGlobal.PostSaveEventEnabled
        Try
            ' The global post-save flag is False only while this save runs; the Finally block
            ' restores the saved value even if the save throws.
            PelneTor.MGlobal.PostSaveEventEnabled = False
            If saveOptions Is Nothing Then
                saveOptions = New CFieldCollection
                ' Options that are not supplied default from properties compared without regard to
                ' case: "TRUE" gives "1", anything else gives "0". CloseAfterSave always defaults
                ' to "0".
                If GetXPlmProperty("NXSaveWorkPartOnly").ToUpper() <> "TRUE" Then
                    saveOptions.AddField("WorkPartOnly", "0")
                Else
                    saveOptions.AddField("WorkPartOnly", "1")
                End If
                If GetXPlmProperty("NXSaveWithGenerateThumbnails").ToUpper() <> "TRUE" Then
                    saveOptions.AddField("GenerateThumbnail", "0")
                Else
                    saveOptions.AddField("GenerateThumbnail", "1")
                End If
                saveOptions.AddField("CloseAfterSave", "0")
            Else
                ' Options the caller already set are kept; only the missing ones are added, so a
                ' caller can override just WorkPartOnly and still get the configured thumbnail
                ' setting.
                If saveOptions.getItemByName("WorkPartOnly") Is Nothing Then
                    If GetXPlmProperty("NXSaveWorkPartOnly").ToUpper() <> "TRUE" Then
                        saveOptions.AddField("WorkPartOnly", "0")
                    Else
                        saveOptions.AddField("WorkPartOnly", "1")
                    End If
                End If

                If saveOptions.getItemByName("GenerateThumbnail") Is Nothing Then
                    If GetXPlmProperty("NXSaveWithGenerateThumbnails").ToUpper() <> "TRUE" Then
                        saveOptions.AddField("GenerateThumbnail", "0")
                    Else
                        saveOptions.AddField("GenerateThumbnail", "1")
                    End If
                End If

                If saveOptions.getItemByName("CloseAfterSave") Is Nothing Then
                    saveOptions.AddField("CloseAfterSave", "0")
                End If
            End If
            ' saveFileResults is passed on by reference; the connector fills it with one field per
            ' file that was not saved, and SaveLocalFile reads it afterwards.
            value = xplmCAD.Save2(modelFullName, saveOptions, saveFileResults)
        Catch ex As Exception
            ' The exception is only logged, so failures reach the caller solely through the return
            ' value and saveFileResults.
            Dim message As String = FormatExceptionToString(ex)
            log(LogLevel.Error, message)
        Finally
            PelneTor.MGlobal.PostSaveEventEnabled = PostSaveEventEnabled
        End Try
        Return value
    End Function

    ''' <summary>
    ''' Throwing wrapper around CADLocalSave that turns the per-file failures reported in
    ''' saveFileResults into an exception, unless NXIgnoreErrorOnLocalSave is TRUE.
    ''' </summary>
    Public Sub SaveLocalFile(modelFullName As String)
        Try
            Dim saveFileResults As CFieldCollection = Nothing
            CADLocalSave(modelFullName, Nothing, saveFileResults)

            ' And does not short-circuit, so NXIgnoreErrorOnLocalSave is read whenever results
            ' exist, even if empty, and a missing property throws from GetXPlmProperty.
            If saveFileResults IsNot Nothing AndAlso (saveFileResults.Count > 0 And GetXPlmProperty("NXIgnoreErrorOnLocalSave", True) <> "TRUE") Then
                Dim errorMessage As New Text.StringBuilder()
                ' With two failures the text starts "2 Error(s) during save of "<model>":" and is
                ' followed by one line per file with its name and the reported reason.
                errorMessage.AppendLine(String.Format("{0} Error(s) during save of ""{1}"":", saveFileResults.Count, modelFullName))
                For Each fld As CField In saveFileResults
                    errorMessage.AppendLine(String.Format("File ""{0}"" not saved! ""{1}""", fld.Name, fld.StringValue))
                Next
                Throw New Exception(errorMessage.ToString)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as CADLocalSave: the post-save flag is off during SaveAs2, errors are only
    ''' logged, and 0 is returned when an exception occurs.
    ''' </summary>
    Public Function CADLocalSaveAs(modelFullName As String, newModelFullName As String, Optional ByRef saveFileResults As CFieldCollection = Nothing) As Integer
        Dim value As Integer = 0
        Dim PostSaveEventEnabled = PelneTor.MGlobal.PostSaveEventEnabled
        Try
            PelneTor.MGlobal.PostSaveEventEnabled = False
            value = xplmCAD.SaveAs2(modelFullName, newModelFullName, saveFileResults)
        Catch ex As Exception
            Dim message As String = FormatExceptionToString(ex)
            log(LogLevel.Error, message)
        Finally
            PelneTor.MGlobal.PostSaveEventEnabled = PostSaveEventEnabled
        End Try
        Return value
    End Function

    ''' <summary>
    ''' Throwing wrapper around CADLocalSaveAs; the error text names the source model, not the new
    ''' name.
    ''' </summary>
    Public Sub SaveAsLocalFile(modelFullName As String, newModelFullName As String)
        Try
            Dim saveFileResults As CFieldCollection = Nothing
            CADLocalSaveAs(modelFullName, newModelFullName, saveFileResults)

            ' Same non-short-circuit rule as SaveLocalFile: NXIgnoreErrorOnLocalSave must be
            ' defined whenever results are returned.
            If saveFileResults IsNot Nothing AndAlso (saveFileResults.Count > 0 And GetXPlmProperty("NXIgnoreErrorOnLocalSave", True) <> "TRUE") Then
                Dim errorMessage As New Text.StringBuilder()
                errorMessage.AppendLine(String.Format("{0} Error(s) during save of ""{1}"":", saveFileResults.Count, modelFullName))
                For Each fld As CField In saveFileResults
                    errorMessage.AppendLine(String.Format("File ""{0}"" not saved! ""{1}""", fld.Name, fld.StringValue))
                Next
                Throw New Exception(errorMessage.ToString)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Runs the batch check for a single document; no multi-map is passed, so only this document
    ''' receives the collaboration data.
    ''' </summary>
    Public Function GetPlmKnownStatusForDocument(ByRef document As CXPlmDocument) As Boolean
        Dim retVal As Boolean = False
        Try
            logStart()
            Dim iDocList As CXPlmDocumentCollection
            iDocList = New CXPlmDocumentCollection
            iDocList.Add(document)
            Dim iDocMultiList As CXPlmMultiMapDocumentCollection = Nothing
            retVal = GetPlmKnownStatusForDocuments(iDocList, iDocMultiList)

        Catch ex As Exception
            errorhandler(ex)

        Finally
            logEnd()

        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Asks PDM for file details of all documents in one call. Each document that PDM knows (its
    ''' result carries a FileID) gets an XPlmCollaboration structure, which is then copied to every
    ''' other occurrence of the same model in multidocumentList.
    ''' </summary>
    Public Function GetPlmKnownStatusForDocuments(ByRef documentList As CXPlmDocumentCollection, ByRef multidocumentList As CXPlmMultiMapDocumentCollection) As Boolean
        Dim retVal As Boolean = False
        Try
            logStart()

            Dim efu As CXPlmUtilities
            efu = New CXPlmUtilities

            Dim docs As CXPlmDocumentCollection

            'Create a new dictionary to map ModelFullName (as lowercase) to doc object
            Dim documentDictionary As New Dictionary(Of String, CXPlmDocument)
            ' Keys are lower-cased ModelFullName values, so names differing only in case map to
            ' the first document listed, and later duplicates are ignored.
            For Each xPlmDocument As CXPlmDocument In documentList
                Dim modelFullname As String = xPlmDocument.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                If Not documentDictionary.ContainsKey(modelFullname.ToLower()) Then
                    documentDictionary.Add(modelFullname.ToLower(), xPlmDocument)
                End If
            Next


            docs = getFileDetails(documentList)

            If docs IsNot Nothing Then

                For Each docDetails As CXPlmDocument In docs

                    ' Results without a FileID stand for files PDM does not know; they are only
                    ' traced and left unchanged.
                    If docDetails.ParameterList.FieldCollection.getItemByName("FileID") IsNot Nothing Then


                        Dim modelFullname As String = docDetails.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                        Dim documentToUpdate As CXPlmDocument = Nothing

                        ' PDM must return the same ModelFullName, ignoring case; otherwise the
                        ' lookup fails and the else branch aborts the whole check.
                        If documentDictionary.ContainsKey(modelFullname.ToLower) Then
                            documentToUpdate = documentDictionary.Item(modelFullname.ToLower)
                        End If

                        If documentToUpdate IsNot Nothing Then
                            SetCollaboration(documentToUpdate, docDetails.ParameterList)

                            'Now also check all Multidocumentlist entries and add collaboration field
                            If multidocumentList IsNot Nothing Then
                                ' The multi-map is keyed by lower-case ModelFullName, matching the
                                ' keys Flat writes by default.
                                Dim occurrences As CXPlmMultiMapDocumentCollection = multidocumentList.Find(modelFullname.ToLower)
                                If occurrences IsNot Nothing Then
                                    Dim occurrence As CXPlmDocument = occurrences.GetHeadElement
                                    Do While Not (occurrence Is Nothing)
                                        Dim StructCollab As CStructure = occurrence.ParameterList.StructureCollection.getItemByName("XPlmCollaboration")
                                        If StructCollab Is Nothing Then
                                            StructCollab = New CStructure
                                            StructCollab.Name = "XPlmCollaboration"
                                            occurrence.ParameterList.StructureCollection.Add(StructCollab)
                                        End If
                                        ' Each occurrence gets a clone of the fields that
                                        ' SetCollaboration just produced, so later edits on one
                                        ' occurrence do not change the others. This relies on
                                        ' SetCollaboration having created that structure; if it
                                        ' returned False the structure may be missing and the
                                        ' lookup throws.
                                        StructCollab.FieldCollection.Update(documentToUpdate.ParameterList.StructureCollection.getItemByName("XPlmCollaboration").FieldCollection.clone)
                                        occurrence = occurrences.GetNextElement
                                    Loop
                                End If
                            End If

                        Else
                            Dim errMessage As New Text.StringBuilder
                            errMessage.AppendLine("During check in PDMP ModelFullName was modified!")
                            errMessage.AppendLine(String.Format("Now: {0}", modelFullname))
                            errMessage.AppendLine("Available:")
                            For Each k As String In documentDictionary.Keys
                                errMessage.AppendLine(k)
                            Next
                            log(LogLevel.Error, errMessage.ToString)
                            ' The known keys are written to the log before throwing, so the
                            ' differing name can be found there; the exception ends in
                            ' errorhandler and the function returns False.
                            Throw New Exception("During check in PDMP ModelFullName was modified! See Details in Log!")
                        End If

                    Else
                        log(LogLevel.Trace, String.Format("PLM Unknown: {0}", docDetails.ParameterList.FieldCollection.getItemByName2("ModelFullName")))
                    End If
                Next


            End If
            retVal = True
        Catch ex As Exception
            errorhandler(ex)

        Finally
            logEnd()

        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Builds the collaboration fields for one document and runs the "setCollaboration" transaction
    ''' script on them, then stores the result in the document's XPlmCollaboration structure.
    ''' Returns True only when the script returned a parameter list.
    ''' </summary>
    Public Function SetCollaboration(ByVal iDoc As CXPlmDocument, ByVal fileDetails As CParameterList) As Boolean

        Dim retVal As Boolean = False
        Try
            logStart()

            Dim plmUtilities As CXPlmUtilities
            plmUtilities = New CXPlmUtilities

            'Now prepare Input Parameter List for the TransactionScript "setCollaboration"

            Dim iParList As CParameterList
            Dim oParList As CParameterList

            Dim iFieldCol As CFieldCollection
            iFieldCol = New CFieldCollection

            Dim iField As CField
            iField = New CField
            Dim iModelFullName As String

            Dim iModelName As String

            iModelName = iDoc.ParameterList.FieldCollection.getItemByName2("ModelName")
            ' The document's own ModelFullName field object is reused in the new collection
            ' instead of a copy; iDoc must contain this field or the next line throws.
            iField = iDoc.ParameterList.FieldCollection.getItemByName("ModelFullName")
            iModelFullName = iField.StringValue

            Dim oField As CField
            oField = New CField
            oField.Name = "ModelStamp"
            ' ModelStamp is computed locally from the file on disk at this moment, not taken from
            ' PDM.
            oField.Value = plmUtilities.GetFileStamp(iModelFullName)
            iFieldCol.Add(iField)
            iFieldCol.Add(oField)
            ' FileID and FolderID come from the PDM file details; GetPlmKnownStatusForDocuments
            ' calls this method only when FileID is present.
            iFieldCol.Add(fileDetails.FieldCollection.getItemByName("FileID"))
            iFieldCol.Add(fileDetails.FieldCollection.getItemByName("FolderID"))


            iParList = New CParameterList
            ' The PDM details are merged in first and the local fields second, so ModelFullName,
            ' ModelStamp, FileID and FolderID from iFieldCol take precedence over equally named
            ' detail fields.
            iParList.FieldCollection.Update(fileDetails.FieldCollection)
            iParList.FieldCollection.Update(iFieldCol)

            oParList = plmUtilities.GetXmlParameterList(PelneTor.MGlobal.transactionXmlFile, "setCollaboration", iParList)

            Dim structCollab As CStructure = New CStructure

            If oParList IsNot Nothing Then
                ' Output fields of the script are merged over the input fields, so script results
                ' win over the values prepared above.
                iFieldCol.Update(oParList.FieldCollection)

                structCollab = iDoc.ParameterList.StructureCollection.getItemByName("XPlmCollaboration")

                If structCollab Is Nothing Then
                    structCollab = New CStructure
                    structCollab.Name = "XPlmCollaboration"
                    ' A new structure takes iFieldCol itself; an existing structure is updated
                    ' instead, which keeps any of its fields the script did not return.
                    structCollab.FieldCollection = iFieldCol
                    iDoc.ParameterList.StructureCollection.Add(structCollab)
                Else
                    structCollab.FieldCollection.Update(iFieldCol)
                End If
                retVal = True
            End If
        Catch ex As Exception
            errorhandler(ex)

        Finally
            logEnd()

        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Prepares every document in order and stops at the first one that fails, returning False;
    ''' documents after it are left unprocessed.
    ''' </summary>
    Public Function PrepareDocuments(ByRef iDocumentList As CXPlmDocumentCollection, Optional ByRef saveResultInfos As CFieldCollection = Nothing) As Boolean
        Dim retVal As Boolean = False

        Try
            logStart()
            For Each doc As CXPlmDocument In iDocumentList
                If Not PrepareDocument(doc) Then
                    Exit Try
                End If
            Next
            retVal = True
        Catch ex As Exception
            errorhandler(ex)

        Finally
            logEnd()

        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Currently preparation consists only of model-type identification, without a multi-map.
    ''' </summary>
    Public Function PrepareDocument(ByRef iDocument As CXPlmDocument) As Boolean
        Dim retVal As Boolean = False

        Try
            logStart()

            If Not IdentifyModelType(iDocument) Then
                Exit Try
            End If
            retVal = True
        Catch ex As Exception
            errorhandler(ex)


        Finally
            logEnd()

        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Sets the document's ModelType2, unless the user exit "On_DefineModelTypeOfDocument" reports
    ''' that it has already handled the type, and copies ModelType and ModelType2 to every
    ''' occurrence in the optional multi-map.
    ''' </summary>
    Public Function IdentifyModelType(ByRef iDoc As CXPlmDocument, Optional ByRef iDocMultiMapList As CXPlmMultiMapDocumentCollection = Nothing) As Boolean
        Dim retVal As Boolean = False

        Try
            logStart()

            Dim oDoc As CXPlmDocument
            oDoc = New CXPlmDocument()
            HandleUserExit("On_DefineModelTypeOfDocument", iDoc, oDoc)

            ' The user exit signals that it handled the case by setting TYPE = "A" in its RETURN
            ' structure. oDoc must contain that structure after the exit, otherwise this line
            ' throws and the method returns False through errorhandler.
            If oDoc.ParameterList.StructureCollection.getItemByName("RETURN").FieldCollection.getItemByName2("TYPE") = "A" Then 'User Event has implemented this function!, no need to identify model type by name.

                retVal = True
                Exit Try
            End If

            Dim newModelType As String = String.Empty
            Dim modelType2Field As CField = Nothing

            ' "PRT" inside ModelType2 is replaced by the ModelType value. Example: ModelType2
            ' "PRT" with ModelType "ABC" becomes "ABC", while a ModelType2 without "PRT" stays
            ' unchanged.
            newModelType = iDoc.ParameterList.FieldCollection.getItemByName2("ModelType2").Replace("PRT", iDoc.ParameterList.FieldCollection.getItemByName2("ModelType")) 'Take care of PRT-File Types and resolve this to the source model type automatically
            modelType2Field = iDoc.ParameterList.FieldCollection.getItemByName("ModelType2")
            If modelType2Field IsNot Nothing Then
                modelType2Field.Value = newModelType
            End If

            'Also bring the new model type infos to the multidoclist entries
            If iDocMultiMapList IsNot Nothing Then
                Dim iDocList As CXPlmMultiMapDocumentCollection = Nothing
                Dim key As String = String.Empty

                Dim iD As CXPlmDocument = Nothing

                ' The lower-case key matches the default keys Flat writes into the multi-map.
                key = iDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName").ToLower
                iDocList = iDocMultiMapList.Find(key)

                If iDocList IsNot Nothing Then
                    iD = iDocList.GetHeadElement

                    Do While Not (iD Is Nothing)

                        Dim modelTypeField As CField = iD.ParameterList.FieldCollection.getItemByName("ModelType")
                        modelType2Field = iD.ParameterList.FieldCollection.getItemByName("ModelType2")

                        If modelTypeField IsNot Nothing Then
                            ' Occurrences get the ModelType of the source document and the
                            ' ModelType2 computed above, so all copies of one model agree after
                            ' identification.
                            modelTypeField.Value = iDoc.ParameterList.FieldCollection.getItemByName("ModelType").Value
                        End If
                        If modelType2Field IsNot Nothing Then
                            modelType2Field.Value = newModelType
                        End If

                        iD = iDocList.GetNextElement
                    Loop
                End If
            End If


            retVal = True
        Catch ex As Exception
            errorhandler(ex)

        Finally
            logEnd()

        End Try
        Return retVal
    End Function
    ''' <summary>
    ''' Loads a model with the supplied load options, or just displays it if it is already loaded.
    ''' The connector's current load options are read first and put back after the open, so the
    ''' temporary options do not remain in effect.
    ''' </summary>
    Public Function open(modelFullName As String, ByRef iLoadOptions As CFieldCollection) As Boolean
        Dim result As Boolean = False
        Try
            logStart()
            If Not PelneTor.MGlobal.xplmCAD.IsLoaded(modelFullName) Then
                Dim loadOptions As IFieldCollection = PelneTor.MGlobal.xplmCAD.GetLoadOptions
                ' If the current options cannot be read, the open is refused, because they could
                ' not be restored afterwards.
                If loadOptions Is Nothing Then
                    Throw New ApplicationException("Error getting load options from NX!")
                End If
                PelneTor.MGlobal.xplmCAD.SetLoadOptions(iLoadOptions)
                PelneTor.MGlobal.xplmCAD.Open(modelFullName, True)
                PelneTor.MGlobal.xplmCAD.SetLoadOptions(loadOptions)
            Else
                ' For an already loaded model iLoadOptions is ignored; the model only becomes the
                ' display part.
                PelneTor.MGlobal.xplmCAD.SetDisplayPart(modelFullName)
            End If
            result = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try
        Return result

    End Function

    ''' <summary>
    ''' Traverses a model through the CAD connector with drawings and properties, fills
    ''' iTraverseFlatList, checks for missing files and prepares every listed document. Returns the
    ''' root document, or Nothing on an empty name or a failed traversal.
    ''' </summary>
    Public Function TraverseModel(ModelFullName As String, ByRef iTraverseFlatList As CXPlmDocumentCollection) As CXPlmDocument
        Dim result As CXPlmDocument = Nothing
        Dim traverseWithOpenNonLoaded As Boolean
        Dim traverseWithExternalReferences As Boolean
        Try
            logStart()
            If ModelFullName.Trim.Length = 0 Then
                ' The user is told that the name is empty; in Silent mode no dialog appears and
                ' Nothing is simply returned.
                ShowMessageBox(GetResourceText("0007", "M"), "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            End If

            ' Both switches are read without regard to case; a missing property throws and is
            ' handled by errorhandler, so no traversal takes place.
            If MUtilities.GetXPlmProperty("NXTraverseWithOpenNonLoaded", True) = "TRUE" Then
                traverseWithOpenNonLoaded = True
            End If
            If MUtilities.GetXPlmProperty("NXTraverseWithExternalReferences", True) = "TRUE" Then
                traverseWithExternalReferences = True
            End If

            Dim options As CNXTraverseOptions = New CNXTraverseOptions()
            options.Drawings = True
            options.ExternalReferences = traverseWithExternalReferences
            options.Properties = True
            options.ReturnMultiMap = False ' Multimap causes Parent/Child exceptions
            options.OpenNonLoaded = traverseWithOpenNonLoaded
            options.Levels = -1


            ' The result is assigned before the missing-file check, so when HandleMissingFiles
            ' throws, the root document is still returned, but PrepareDocuments is skipped for it.
            result = PelneTor.MGlobal.xplmCAD.TraverseModel(ModelFullName, options, iTraverseFlatList)

            HandleMissingFiles()

            PrepareDocuments(iTraverseFlatList)
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Raises an exception listing the files the CAD connector reports as missing, unless
    ''' NXIgnoreMissingParts is TRUE; it is meant to be called right after a traversal.
    ''' </summary>
    Public Sub HandleMissingFiles()
        Try
            logStart()
            Dim missingFiles As CFieldCollection = Nothing
            If GetXPlmProperty("NXIgnoreMissingParts", True) = "TRUE" Then
                log(LogLevel.Trace, "NXIgnoreMissingParts switched on. So, no handling of missing files allowed (missing files should be ignored!)")
                Exit Sub
            End If

            missingFiles = xplmCAD.GetMissingFiles
            If missingFiles IsNot Nothing AndAlso missingFiles.Count > 0 Then
                Dim msgText As String = GetResourceText("0075")
                Dim myMessage As New Text.StringBuilder
                myMessage.AppendLine(msgText)
                myMessage.AppendLine()
                ' Missing entries are grouped by field name. Fields (A, x), (A, y), (B, z) give
                ' the lines "A:", "    -> x", "    -> y", "B:", "    -> z" below the resource text
                ' "NX0075".
                Dim myDic As New Dictionary(Of String, List(Of String))
                For Each aField As CField In missingFiles
                    If myDic.ContainsKey(aField.Name) Then
                        myDic.Item(aField.Name).Add(aField.StringValue)
                    Else
                        Dim myList As New List(Of String)
                        myList.Add(aField.StringValue)
                        myDic.Add(aField.Name, myList)
                    End If
                Next
                For Each kvp As KeyValuePair(Of String, List(Of String)) In myDic
                    myMessage.AppendLine(String.Format("{0}:", kvp.Key))
                    For Each v As String In kvp.Value
                        myMessage.AppendLine(String.Format("    -> {0}", v))
                    Next
                Next
                ' The exception is passed on to the caller; in TraverseModel it reaches
                ' errorhandler and is shown or stored there.
                Throw New Exception(myMessage.ToString)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            logEnd()
        End Try
    End Sub

    ''' <summary>
    ''' Brings up the PDM search tool. If a "Search" process whose file description contains
    ''' "SOLIDWORKS PDM" is already running, its window is restored and focused; otherwise the
    ''' configured tool is started for the current vault.
    ''' </summary>
    Public Function openPdmpToolForSearching() As Boolean
        Dim result As Boolean = False
        Try
            ' initApplication and connect both have to succeed, since the vault name used in the
            ' arguments comes from the connection.
            If initApplication() Then

                logStart()
                If connect() Then

                    Dim pdmpPath As String = MUtilities.GetXPlmProperty("NXPDMPPathToSearchTool")
                    ' A missing path or a file that does not exist produces an error message built
                    ' from resources "PDMP0081" and "PDMP0027" instead of an exception.
                    If String.IsNullOrEmpty(pdmpPath) OrElse Not My.Computer.FileSystem.FileExists(pdmpPath) Then
                        MUtilities.ShowMessageBox(MUtilities.GetResourceText("0081", "PDMP"), MUtilities.GetResourceText("0027", "PDMP"), MessageBoxButtons.OK, MessageBoxIcon.Error, DialogResult.OK)
                    Else
                        Dim pdmpSearchProcess = Process.GetProcessesByName("Search")
                        If pdmpSearchProcess.Count > 0 Then
                            For Each pdmpProc In pdmpSearchProcess
                                Dim fileVersion As FileVersionInfo
                                ' Reading MainModule of a process owned by another user can throw;
                                ' that ends the whole call through errorhandler.
                                fileVersion = FileVersionInfo.GetVersionInfo(pdmpProc.MainModule.FileName)
                                If fileVersion IsNot Nothing AndAlso
                                    Not String.IsNullOrEmpty(fileVersion.FileDescription) AndAlso
                                    fileVersion.FileDescription.ToUpper.Contains("SOLIDWORKS PDM") Then
                                    ShowWindow(pdmpProc.MainWindowHandle.ToInt32, 1)
                                    SetForegroundWindow(pdmpProc.MainWindowHandle)
                                    ' Leaving the Try after focusing an existing window keeps
                                    ' result False, although the tool is already on screen.
                                    Exit Try
                                End If
                            Next
                        Else
                            log(LogLevel.Debug, "Search process is not found.")
                        End If

                        Dim searchToolProcess As New Process()
                        ' The vault name cached by connect is passed after "/V:"; "/HP" is passed
                        ' unchanged on every start.
                        searchToolProcess.StartInfo.Arguments = String.Format("/V:{0} /HP", MGlobal.CurrentVaultName)
                        searchToolProcess.StartInfo.FileName = pdmpPath
                        searchToolProcess.Start()
                        result = True
                    End If
                End If
            End If
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Opens Windows Explorer in the local vault folder cached by connect and, when a selected CAD
    ''' object's file exists, highlights that file.
    ''' </summary>
    Public Function openPDMPVault() As Boolean
        ' result starts as True, so the function returns True whenever no exception occurs, even
        ' if the connection fails or the vault folder does not exist.
        Dim result As Boolean = True
        Try
            logStart()
            If connect() Then
                Dim plmUtilities As New CXPlmUtilities
                ' LocalVaultDir is filled by connect from the PDM "VaultFullPath" field; if that
                ' folder does not exist, nothing is opened.
                If IO.Directory.Exists(MGlobal.LocalVaultDir) Then
                    'Default
                    Dim selectFile As String = MGlobal.LocalVaultDir & "\."

                    'Get selected parameter
                    Dim tbl As CTable = MGlobal.xplmCAD.GetSelectedObjects
                    ' Only the first selected object is used; FieldCollectionTable is indexed from
                    ' 1.
                    If (tbl IsNot Nothing AndAlso Not tbl.FieldCollectionTable Is Nothing AndAlso tbl.FieldCollectionTable.Count > 0) Then
                        Dim modelFullName As String = tbl.FieldCollectionTable(1).getItemByName2("ModelFullName")
                        If Not String.IsNullOrEmpty(modelFullName) Then
                            If plmUtilities.FileExist2(modelFullName) Then
                                log(LogLevel.Debug, "Open PDMP Vault for file " + modelFullName)
                                selectFile = modelFullName
                            Else
                                log(LogLevel.Debug, String.Format("Open PDMP Vault fails since file {0} does not exist", modelFullName))
                            End If
                        Else
                            log(LogLevel.Debug, "Open PDMP Vault fails since ModelFullName is NOTHING")
                        End If
                    End If
                    'open folder and set focus
                    Dim explorerCommand As String = String.Format("explorer /select,""{0}""", selectFile)
                    plmUtilities.Exec(explorerCommand, 5)
                    result = True
                End If
            End If
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Sends a single request for many documents: a root parameter list from the "getFileDetails"
    ''' template, with one child per input built by the "getFileDetail" template from that document.
    ''' Returns the result document's children in the order PDM returns them, or Nothing when PDM
    ''' returns no document.
    ''' </summary>
    Public Function getFileDetails(aDocs As CXPlmDocumentCollection) As CXPlmDocumentCollection
        Dim result As CXPlmDocumentCollection
        Try
            Dim plmUtilities = New CXPlmUtilities()

            Dim rootDoc As CXPlmDocument = New CXPlmDocument()
            rootDoc.ParameterList = plmUtilities.GetXmlParameterList(PelneTor.MGlobal.transactionXmlFile, "getFileDetails")
            For Each d As CXPlmDocument In aDocs
                Dim childDoc As CXPlmDocument = New CXPlmDocument()
                childDoc.ParameterList = plmUtilities.GetXmlParameterList(PelneTor.MGlobal.transactionXmlFile, "getFileDetail", d)
                ' Children are created only when there is at least one input, so an empty input
                ' sends a root document without children.
                If (rootDoc.Children Is Nothing) Then
                    rootDoc.Children = New CXPlmDocumentCollection()
                End If
                rootDoc.Children.Add(childDoc)
            Next

            Dim pdmpResultDoc As CXPlmDocument = PelneTor.MGlobal.xplmPLM.InvokeMethod(rootDoc)

            If pdmpResultDoc Is Nothing Then
                Return Nothing
            End If
            result = pdmpResultDoc.Children

        Catch ex As Exception
            ' Exceptions are passed on unchanged; callers such as GetPlmKnownStatusForDocuments
            ' and isCheckedOut handle them.
            Throw

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reports whether PDM marks the document's file as locked. It answers True by default, so it
    ''' also returns True for a Nothing document, an empty PDM result or an IsLocked value that is
    ''' not a valid Boolean.
    ''' </summary>
    Public Function isCheckedOut(aDoc As IXPlmDocument) As Boolean
        Try

            Dim result As Boolean = True

            If aDoc IsNot Nothing Then
                'checking file
                Dim aDocs As CXPlmDocumentCollection = New CXPlmDocumentCollection()
                Dim detailDocs As IXPlmDocumentCollection
                Dim isLocked As String = Nothing
                Dim isLockedBool As Boolean = False

                aDocs.Add(aDoc)

                detailDocs = getFileDetails(aDocs)

                If detailDocs IsNot Nothing AndAlso detailDocs.Count > 0 Then
                    ' Only the first detail entry is read, which corresponds to the single
                    ' document sent; the collection is indexed from 1.
                    isLocked = detailDocs(1).ParameterList.FieldCollection.getItemByName2("IsLocked")

                    ' Boolean.TryParse accepts "True" or "False" in any letter case; any other
                    ' text keeps the default True.
                    If Not String.IsNullOrEmpty(isLocked) AndAlso Boolean.TryParse(isLocked, isLockedBool) Then
                        result = isLockedBool
                    End If
                End If
            End If

            Return result

        Catch e As Exception
            Throw
        End Try
    End Function

End Module
