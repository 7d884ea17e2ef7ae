' Module-level helpers that create and release the COM objects the add-in works through, connect
' to and disconnect from a vault, and answer vault, lock and session questions. Requests are built
' as documents from named transactions in transactionFile through utilities.GetXmlParameterList
' and sent through pdmpConnectorInvoke. The replies fill module-wide values such as LocalVaultDir
' and CurrentUser. initApplication has to run first, since most routines here use app, utilities,
' sde or pdmpConnector. The vault and lock checks read the values connect stores, so connect has
' to run before them. Errors pass through errorhandler and messageboxhandler, and routines bracket
' their work with logStart and logEnd, which write only once logging is enabled.
Imports System.Net
Imports CalroTec
Imports SolmeTro

Module MUtilities

    ''' <summary>
    ''' Win32 window calls used by ShowPDMPSearchUI to bring an existing window to the front; window
    ''' handles are passed as Integer, so callers convert them with ToInt32.
    ''' </summary>
    Private Declare Function ShowWindow Lib "user32" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer

    Private Declare Function SetForegroundWindow Lib "user32" (handle As IntPtr) As Integer

    Public Declare Function IsIconic Lib "user32" (ByVal hwnd As Integer) As Boolean

    Private Declare Function AllowSetForegroundWindow Lib "user32" (ByVal dwProcessId As Integer) As Integer


    ''' <summary>
    ''' Set only after initApplication has created every object, and cleared by releaseApplication;
    ''' while it is True, further initApplication calls do nothing and still return True.
    ''' </summary>
    Dim m_init As Boolean = False
    ''' <summary>
    ''' True only after a connect whose reply carried a field collection. A second connect therefore
    ''' sends no new request, and disconnect sends one only while this is set.
    ''' </summary>
    Dim m_connected As Boolean = False

    ''' <summary>
    ''' errorHandlerType comes from the PDMPErrorSilent property via getErrorHandlerType: 0 shows a
    ''' message box, 1 stores the text in errorMessage instead, and any other value shows nothing.
    ''' The message is logged at level 1 in every case, as info for vbInformation and as a warning
    ''' for any other style.
    ''' </summary>
    Sub messageboxhandler(ByVal errorText As String, ByVal title As String, Optional ByVal type As MsgBoxStyle = vbInformation)
        If (errorHandlerType = 0) Then MsgBox(errorText, type, title)
        If (errorHandlerType = 1) Then errorMessage = errorText

        log(System.Reflection.MethodBase.GetCurrentMethod, 1, "Message: Title = " + title + ", Text = " + errorText, type)
    End Sub


    ''' <summary>
    ''' Reports the current Err state, if there is one, then clears it so that a later call does not
    ''' report the same error again.
    ''' </summary>
    Sub errorhandler()

        If (Err.Number <> 0) Then
            Dim errDescription As String = Err.Description

            log(System.Reflection.MethodBase.GetCurrentMethod, 1, "Error Description = " + errDescription)
            messageboxhandler(errDescription, "Exception message", vbInformation)
            Err.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Acts only when Err.Number is nonzero, so a call made while Err is clear neither logs nor
    ''' shows anything. When it acts, the full exception text goes to the log, but only ex.Message
    ''' reaches the user.
    ''' </summary>
    Sub errorhandler(ex As Exception)

        If (Err.Number <> 0) Then
            log(System.Reflection.MethodBase.GetCurrentMethod, 1, ex)
            messageboxhandler(ex.Message, "Exception message", vbInformation)
            Err.Clear()
        End If

    End Sub

    ''' <summary>
    ''' The order matters: app comes from the factory, and getErrorHandlerType and initXPlmComLog
    ''' both read properties from app, so they run after it. logStart is called only once
    ''' initXPlmComLog has had a chance to enable logging.
    ''' </summary>
    Function initApplication() As Boolean
        Initapplication = False
        Try
            ' If an earlier attempt threw, m_init is still False, so this attempt recreates the
            ' connector, factory and utilities objects from scratch.
            If Not (m_init) Then


                pdmpConnector = New PDMPConnector.CPDMPConnector()
                factory = New CXPlmClassFactoryClass()
                ' An existing global service is kept, since setErrorMessageToGlobalSource creates
                ' one on its own when it finds none.
                If (xplmGlobalService Is Nothing) Then
                    xplmGlobalService = New XPlmComService.CGlobalServiceClass
                End If
                app = factory.Create()
                utilities = New CXPlmUtilitiesClass()

                errorHandlerType = getErrorHandlerType()

                initXPlmComLog()

                logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)
                log(System.Reflection.MethodBase.GetCurrentMethod, 1, "Initialized Application: " + System.Reflection.Assembly.GetExecutingAssembly.Location)

                sde = New XPlmSolidDesignerConnector.CSolidDesignerClass
                ' Both flags are read once, here. GetBoolFromStringVal turns a missing property
                ' into False, so measurement and traversal with properties stay off unless they
                ' are configured.
                doPerformanceMeasurement = GetBoolFromStringVal(app.GetProperty("SolidDesignerPDMPDoPerformanceMeasurement"))
                traverseWithProperties = GetBoolFromStringVal(app.GetProperty("SolidDesignerPDMPTraverseWithProperties"))

                ' Set last, so a failure anywhere above leaves the module uninitialised and makes
                ' the function return False through the Catch.
                m_init = True
                logEnd(System.Reflection.MethodBase.GetCurrentMethod, 1)
            End If
            Initapplication = True
        Catch ex As Exception
            errorhandler(ex)
        End Try

    End Function

    ''' <summary>
    ''' Drops the COM references held by the module; factory also gets an explicit Destroy call
    ''' before its reference is released. Nothing is released when the module was never initialised,
    ''' and the result is True in that case as well.
    ''' </summary>
    Function releaseApplication() As Boolean
        Releaseapplication = False

        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            If (m_init = True) Then
                sde = Nothing
                pdmpConnector = Nothing
                utilities = Nothing
                app = Nothing
                xplmGlobalService = Nothing
                If Not factory Is Nothing Then
                    factory.Destroy()
                    factory = Nothing
                End If
                ' Cleared so that a later initApplication builds everything again. The logging
                ' object is not released here, so logEnd in the Finally can still write.
                m_init = False
            End If
            Releaseapplication = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 1)
        End Try
    End Function

    ''' <summary>
    ''' The requests in this module are sent through here, except the one in getFilesInLocalCache,
    ''' which calls the connector directly. When doPerformanceMeasurement is on, the call is timed
    ''' and reported under the function module name taken from the request's XPlmHeader structure.
    ''' </summary>
    Function pdmpConnectorInvoke(ByVal pInput As CalroTec.IXPlmDocument) As CalroTec.IXPlmDocument

        logStart(System.Reflection.MethodBase.GetCurrentMethod, 5)


        Dim watch As Stopwatch = Nothing
        If doPerformanceMeasurement Then
            watch = Stopwatch.StartNew()
        End If
        Dim result As CalroTec.IXPlmDocument = pdmpConnector.InvokeMethod(pInput)

        If doPerformanceMeasurement Then
            Dim callingFunction = "unknown PDMP Function"
            ' Each link of the chain is checked for Nothing so that a request without an
            ' XPlmHeader structure or fields is still timed; it is then reported as unknown PDMP
            ' Function.
            If Not pInput Is Nothing AndAlso Not pInput.ParameterList Is Nothing AndAlso Not pInput.ParameterList.getStructure("XPlmHeader") Is Nothing AndAlso Not pInput.ParameterList.getStructure("XPlmHeader").FieldCollection Is Nothing Then
                callingFunction = pInput.ParameterList.getStructure("XPlmHeader").FieldCollection().getItemByName2("functionmodule")
            End If

            doPerformanceOutput(watch, callingFunction, "Invoke PDMP call")

        End If


        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 5)
        pdmpConnectorInvoke = result
    End Function

    ''' <summary>
    ''' Does nothing when watch is Nothing, which is the case whenever measurement was off at the
    ''' start of the call. The watch is stopped first, so the reported time excludes the forced
    ''' collection and the memory reads. Example: 2.36 seconds formats as 2.4 with F1, and a working
    ''' set of 104857600 bytes gives 102400 k.
    ''' </summary>
    Public Sub doPerformanceOutput(watch As Stopwatch, fnc As String, intro As String)
        If Not watch Is Nothing Then
            watch.Stop()
            ' The collection runs before the memory figures are read, at the cost of a pause on
            ' every measured call.
            GC.Collect()
            Dim elapsedSeconds As String = watch.Elapsed.TotalSeconds.ToString("F1")

            Dim process As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess()
            'The WorkingSet is the general physical memory currently used by a process, unless the OS needs it.
            ' Convert from Byte to Kbyte (based on 1024)
            Dim usedWorkingSet As String = (process.WorkingSet64 / 1024).ToString()
            ' The PagedMemorySize is the backup memory of a process. It physical has to exist and is used if not enough RAM is available.
            ' Convert from Byte to Kbyte (based on 1024)
            Dim usedPagedMemorySize As String = (process.PagedMemorySize64 / 1024).ToString()
            ' Both divisions yield Double, so the k figures can carry a fractional part.
            Dim sendString As String = intro & ": " & fnc & ": " & elapsedSeconds & " sec. Mem. Usage: " & usedWorkingSet & " k, Paged Memory: " & usedPagedMemorySize & " k~%"
            ' The text is sent as a format command through the sde connector rather than through
            ' the log helpers.
            sde.SendCommand("(format T """ & sendString & """)")
        End If
    End Sub


    ''' <summary>
    ''' Connects only once: while m_connected is True, nothing is sent and the result is True. An
    ''' optional model full name is added to the request document, which is passed to
    ''' GetXmlParameterList. The reply fills CurrentVaultName, LocalVaultDir, CurrentUser and
    ''' CurrentUserFullName, which the session and vault checks below read.
    ''' </summary>
    Function connect(Optional ByVal modelFullName As String = Nothing) As Boolean

        Try
            If Not m_connected Then
                logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)
                Dim doc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocumentClass
                If Not String.IsNullOrEmpty(modelFullName) Then
                    doc.ParameterList = New CParameterListClass
                    doc.ParameterList.FieldCollection = New CFieldCollectionClass
                    doc.ParameterList.FieldCollection.AddField("ModelFullName", modelFullName)
                End If
                Dim paramList As CalroTec.IParameterList = utilities.GetXmlParameterList(transactionFile, "connect", doc)
                ' A connect transaction that cannot be loaded ends the call with False before
                ' anything is sent.
                If paramList Is Nothing Then
                    connect = False
                    Exit Function
                End If
                doc.ParameterList = paramList
                Dim reply As CalroTec.IXPlmDocument = pdmpConnectorInvoke(doc)
                doc = Nothing
                ' A reply without a field collection leaves m_connected False, so the result is
                ' False and the next call tries again. The connector property below is set either
                ' way.
                If Not reply Is Nothing Then
                    Dim replyFields As CalroTec.IFieldCollection = reply.ParameterList.FieldCollection
                    If Not replyFields Is Nothing Then
                        CurrentVaultName = replyFields.getItemByName2("Vault")
                        LocalVaultDir = replyFields.getItemByName2("VaultFullPath")
                        CurrentUser = replyFields.getItemByName2("User")
                        CurrentUserFullName = replyFields.getItemByName2("UserFullName")
                        ' Called only after the four values are stored, because the session names
                        ' are built from the host name, the user names and LocalVaultDir.
                        setCurrentSessionName()
                        m_connected = True
                    End If
                End If
                log(System.Reflection.MethodBase.GetCurrentMethod, 4, "SD: calling SetSolidDesignerConnectorProperty")
                sde.SetSolidDesignerConnectorProperty("SolidDesignerCreateBitmapPreview", "false")
                logEnd(System.Reflection.MethodBase.GetCurrentMethod, 3)
            End If
            connect = m_connected
        Catch ex As Exception
            errorhandler(ex)
            connect = False
        End Try

    End Function


    ''' <summary>
    ''' Sends the disconnect transaction, then clears every session value without checking the
    ''' reply, so the module counts as disconnected as long as the request did not throw. Exit
    ''' Function inside the Try still runs the Finally, so logStart and logEnd stay paired on that
    ''' path.
    ''' </summary>
    Function disconnect() As Boolean
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)
            If m_connected Then
                Dim doc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocumentClass
                Dim paramList As CalroTec.IParameterList = utilities.GetXmlParameterList(transactionFile, "disconnect", Nothing)
                If paramList Is Nothing Then
                    disconnect = False
                    Exit Function
                End If
                doc.ParameterList = paramList
                pdmpConnectorInvoke(doc)
                doc = Nothing
                CurrentVaultName = Nothing
                LocalVaultDir = Nothing
                CurrentUser = Nothing
                ' The full-name values are reset to String.Empty and the others to Nothing.
                ' setCurrentSessionName tests both with IsNullOrEmpty, so either form triggers a
                ' rebuild after the next connect.
                CurrentUserFullName = String.Empty
                CurrentSessionName = Nothing
                CurrentSessionNameWithFullName = String.Empty
                m_connected = False
            End If

            'Always return true for the moment. This method cannot capture the correct value under all circumstances.
            'E.g. when the Addin is connected, no documents are in local cache and the user clicks Disconnect in the Addin and immediately reconnects, everything works fine.
            'In the other case, when the Addin is connected, no documents are in local cache and the user clicks Disconnect in the SolidWorks UI (Tools) to remove the Addin from memory and the user does a Disconnect in the UI, Solidworks crashes.
            'This solution works fine as long as we don't consider reference counting. 
            disconnect = True
        Catch ex As Exception
            errorhandler(ex)
            disconnect = False
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 3)
        End Try
    End Function

    ''' <summary>
    ''' String.Compare with ignoreCase True compares by the current culture. Two Nothing values
    ''' count as equal, but Nothing and an empty string do not.
    ''' </summary>
    Function stringEqualsIgnoreCase(s1 As String, s2 As String) As Boolean
        stringEqualsIgnoreCase = (String.Compare(s1, s2, True) = 0)
    End Function


    ''' <summary>
    ''' Sends the getVaultViews transaction. isDirectoryInAVault reads the reply's Result structure
    ''' and treats each field in it as one vault view path.
    ''' </summary>
    Private Function getVaultViews() As CalroTec.IXPlmDocument
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 5)
        Dim request As CalroTec.CXPlmDocumentClass = New CalroTec.CXPlmDocumentClass
        request.ParameterList = utilities.GetXmlParameterList(transactionFile, "getVaultViews")
        Dim result As CalroTec.IXPlmDocument = pdmpConnectorInvoke(request)
        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 5)
        getVaultViews = result
    End Function

    ''' <summary>
    ''' Builds one parent request from getFilesInLocalCache plus one child request per document from
    ''' getFileInLocalCache, then sends them together in a single call. Only whether the reply is
    ''' Nothing is checked; its content is not read. With an empty collection, the request goes out
    ''' with no children.
    ''' </summary>
    Function getFilesInLocalCache(aDocColl As CalroTec.IXPlmDocumentCollection) As Boolean
        getFilesInLocalCache = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 7)
            Dim request As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocumentClass
            request.ParameterList = utilities.GetXmlParameterList(transactionFile, "getFilesInLocalCache")

            For Each doc As CalroTec.IXPlmDocument In aDocColl
                Dim childRequest As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocumentClass
                childRequest.ParameterList = utilities.GetXmlParameterList(transactionFile, "getFileInLocalCache", doc)
                If request.Children Is Nothing Then request.Children = New CalroTec.CXPlmDocumentCollectionClass
                request.Children.Add(childRequest)
            Next doc
            ' Called on the connector directly rather than through pdmpConnectorInvoke, so this
            ' call is never timed.
            Dim result As CalroTec.IXPlmDocument = pdmpConnector.InvokeMethod(request)
            If Not result Is Nothing Then
                log(System.Reflection.MethodBase.GetCurrentMethod, 9, "Local files retrieved successfully.")
                getFilesInLocalCache = True
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 7)
        End Try
    End Function

    ''' <summary>
    ''' Asks for the vault views on every call, so each check costs one request. A Result structure
    ''' with no fields gives False.
    ''' </summary>
    Function isDirectoryInAVault(ByVal baseDirectory As String) As Boolean
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)
        Dim vaultViews As CalroTec.IStructure
        vaultViews = getVaultViews().ParameterList.getStructure("Result")
        If vaultViews.FieldCollection.Count > 0 Then
            ' Example: a view c:/vaults/eng becomes C:\VAULTS\ENG, which is contained in
            ' C:\VAULTS\ENG\PARTS, so a baseDirectory of C:\Vaults\Eng\Parts gives True.
            For Each viewField As CalroTec.IField In vaultViews.FieldCollection
                ' Empty entries are skipped because every string contains the empty string, which
                ' would put every directory in a vault. The match is a case-insensitive substring
                ' test, not a prefix test. The callers give backslash paths, so a view's slashes count as backslashes.
                If (Not String.IsNullOrEmpty(viewField.StringValue)) AndAlso (baseDirectory.ToUpper.Contains(viewField.StringValue.ToUpper.Replace("/", "\"))) Then
                    log(System.Reflection.MethodBase.GetCurrentMethod, 3, "Directory is in vault")
                    logEnd(System.Reflection.MethodBase.GetCurrentMethod, 3)
                    isDirectoryInAVault = True
                    Exit Function
                End If
            Next viewField
        End If
        log(System.Reflection.MethodBase.GetCurrentMethod, 3, "Directory is outside of the vault")
        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 3)
        Return False
    End Function

    ''' <summary>True when the path lies in the connected local vault directory: a case-insensitive prefix
    ''' test (current culture) up to a folder boundary, with / taken as \.</summary>
    Function isInLocalVault(aFullName As String) As Boolean
        ' Example: with LocalVaultDir C:\Vault\ the prefix is C:\Vault\, so c:/vault/a.pkg
        ' matches, while C:\VaultX\a.pkg and C:\Vault itself do not. LocalVaultDir must not be
        ' Nothing here.
        Return aFullName.Replace("/", "\").StartsWith(LocalVaultDir.Replace("/", "\").TrimEnd("\"c) & "\", True, Nothing)
    End Function

    ''' <summary>
    ''' Returns Nothing when not connected or when the model lies outside the local vault; otherwise
    ''' it returns the path from utilities.GetPathByFullname.
    ''' </summary>
    Function getBaseDirectory(aModelFullName As String) As String
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)

        ' LocalVaultDir is Nothing before connect and after disconnect, and the Replace call in
        ' isInLocalVault would throw on it, so Exit Function returns the default Nothing.
        If (LocalVaultDir Is Nothing) Then
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)
            Exit Function
        End If

        getBaseDirectory = Nothing

        ' The vault prefix test ignores case.
        If isInLocalVault(aModelFullName) = True Then
            getBaseDirectory = utilities.GetPathByFullname(aModelFullName)
        End If
        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)
    End Function

    ''' <summary>
    ''' Goes from a model object to its base directory through the model full name stored as an
    ''' attribute on it. Any failure, including one inside getModelFullNameFromAttribute, is
    ''' reported and gives Nothing. The Return inside the Try still runs the Finally.
    ''' </summary>
    Function getBaseDirectoryFromDispachPointer(disp As Object) As String
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)

            Dim pdmpModelFullName As String = getModelFullNameFromAttribute(disp)
            If String.IsNullOrEmpty(pdmpModelFullName) Then Return Nothing

            Return getBaseDirectory(pdmpModelFullName)
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' The attribute name and key are not fixed here; they come from the GetModelFullNameAttribute
    ''' transaction. The object's parcel path from sde.GetName is then used to read that attribute.
    ''' There is no Try here, so errors reach the caller.
    ''' </summary>
    Function getModelFullNameFromAttribute(disp As Object) As String
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)

        Dim params As CalroTec.IParameterList = utilities.GetXmlParameterList(transactionFile, "GetModelFullNameAttribute")
        Dim attributeName As String = params.FieldCollection.getItemByName2("AttributeName")
        Dim modelFullNameKey As String = params.FieldCollection.getItemByName2("ModelFullNameKey")

        log(System.Reflection.MethodBase.GetCurrentMethod, 10, "SD: calling GetName")
        Dim parcelPath As String = sde.GetName(disp, Nothing)

        log(System.Reflection.MethodBase.GetCurrentMethod, 10, "SD: calling GetAttribute")
        Dim modelFullName As String = sde.GetAttribute(parcelPath, attributeName, modelFullNameKey)

        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)

        Return modelFullName
    End Function

    ''' <summary>
    ''' Names are built only when they are empty, so once set they stay until disconnect clears
    ''' them. Two forms are kept, one with the user name and one with the full name, because
    ''' isReserverdInCurrentVault compares lock entries against both. Without a local vault
    ''' directory, only CurrentSessionName is cleared.
    ''' </summary>
    Private Sub setCurrentSessionName()
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)

        If Not String.IsNullOrEmpty(LocalVaultDir) Then

            If String.IsNullOrEmpty(CurrentSessionName) Then
                CurrentSessionName = buildSessionName(Dns.GetHostName(), CurrentUser, LocalVaultDir)
            End If

            If String.IsNullOrEmpty(CurrentSessionNameWithFullName) Then
                CurrentSessionNameWithFullName = buildSessionName(Dns.GetHostName(), CurrentUserFullName, LocalVaultDir)

            End If
        Else
            CurrentSessionName = Nothing

        End If
        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)
    End Sub

    ''' <summary>
    ''' Builds the name lazily when it is Nothing; an empty string is returned as it is. Any
    ''' exception yields an empty string, which isReserverdInCurrentVault treats as no match.
    ''' </summary>
    Private Function getCurrentSessionName() As String
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)

            If CurrentSessionName Is Nothing Then
                setCurrentSessionName()
            End If

            Return CurrentSessionName
        Catch ex As Exception
            log(System.Reflection.MethodBase.GetCurrentMethod, 10, "Exception in getCurrentSessionName")
            Return ""
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)
        End Try
    End Function

    ''' <summary>
    ''' Unlike getCurrentSessionName, this rebuilds on an empty value as well as on Nothing, and it
    ''' logs the name it returns.
    ''' </summary>
    Function getCurrentSessionNameWithFullName() As String
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)
            If String.IsNullOrEmpty(CurrentSessionNameWithFullName) Then
                setCurrentSessionName()
            End If

            log(System.Reflection.MethodBase.GetCurrentMethod, 10, "Current Session name (with full name) is " + CurrentSessionNameWithFullName)

            Return CurrentSessionNameWithFullName
        Catch ex As Exception
            log(System.Reflection.MethodBase.GetCurrentMethod, 10, "Exception in getCurrentSessionNameWithFullName")
            Return ""
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)
        End Try
    End Function

    ''' <summary>
    ''' Joins the parts between vertical bars and lower-cases the whole string (current culture), so
    ''' session names can be compared directly. Only one trailing backslash is removed, and dir must
    ''' not be Nothing, since EndsWith is called on it. Example: WS01, JDoe and C:\Vault\ give
    ''' |ws01|jdoe|c:\vault|.
    ''' </summary>
    Private Function buildSessionName(machine As String, user As String, dir As String) As String
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)
        If (dir.EndsWith("\") = True) Then
            dir = dir.Remove(dir.Length - 1)
        End If

        Dim result As String = "|" + machine + "|" + user + "|" + dir + "|"
        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)
        Return result.ToLower
    End Function

    ''' <summary>
    ''' Passes the inverse of the reserved flag to SetReadStatus, so a document reserved by this
    ''' session gets False and any other document gets True. Errors are reported, and SetReadStatus
    ''' is then skipped.
    ''' </summary>
    Sub updateLockIcon(docFields As CalroTec.IFieldCollection)
        Try

            logStart(System.Reflection.MethodBase.GetCurrentMethod, 5)
            Dim parcelPath As String = docFields.getItemByName2("ParcelPath")
            Dim isReserved As Boolean = isReserverdInCurrentVault(docFields)
            log(System.Reflection.MethodBase.GetCurrentMethod, 6, "SD: calling SetReadStatus for parcel path " & parcelPath)
            sde.SetReadStatus(parcelPath, Not isReserved)
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 5)
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether the lock fields name this machine, user and vault directory. The lock entry
    ''' is turned into a session name the same way as the current one. The current name then loses
    ''' its closing bar, so it matches the vault directory itself or any folder below it. Example:
    ''' |ws01|jdoe|c:\vault| becomes the prefix |ws01|jdoe|c:\vault. A lock path C:\Vault\Sub gives
    ''' |ws01|jdoe|c:\vault\sub|, which starts with the prefix plus a backslash, so the result is
    ''' True; C:\Vault2 gives False.
    ''' </summary>
    Friend Function isReserverdInCurrentVault(docFields As CalroTec.IFieldCollection) As Boolean
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)

        Dim mbsLockComputer As String = docFields.getItemByName2("mbsLockComputer")
        Dim mbsLockUser As String = docFields.getItemByName2("mbsLockUser")
        Dim mbsLockPath As String = docFields.getItemByName2("mbsLockPath")
        Dim lockSessionName As String = buildSessionName(mbsLockComputer, mbsLockUser, mbsLockPath)
        Dim currentSessionPrefix As String = getCurrentSessionName()
        ' The Length > 1 test keeps a lone bar from being cut down to an empty prefix, which would
        ' skip the check.
        If Not String.IsNullOrEmpty(currentSessionPrefix) AndAlso currentSessionPrefix.Length > 1 Then currentSessionPrefix = currentSessionPrefix.Remove(currentSessionPrefix.Length - 1)
        ' This first test is ordinal, which works because buildSessionName lower-cases both sides.
        If (Not String.IsNullOrEmpty(currentSessionPrefix)) AndAlso (lockSessionName.StartsWith(currentSessionPrefix & "|") OrElse lockSessionName.StartsWith(currentSessionPrefix & "\")) = True Then
            isReserverdInCurrentVault = True
        Else
            ' A second chance for lock entries that carry the user's full name instead of the user
            ' name; this comparison ignores case by the current culture.
            Dim currentSessionPrefixWithFullName As String = getCurrentSessionNameWithFullName()
            If Not String.IsNullOrEmpty(currentSessionPrefixWithFullName) AndAlso currentSessionPrefixWithFullName.Length > 1 Then currentSessionPrefixWithFullName = currentSessionPrefixWithFullName.Remove(currentSessionPrefixWithFullName.Length - 1)
            If (Not String.IsNullOrEmpty(currentSessionPrefixWithFullName)) AndAlso (lockSessionName.StartsWith(currentSessionPrefixWithFullName & "|", True, Nothing) OrElse lockSessionName.StartsWith(currentSessionPrefixWithFullName & "\", True, Nothing)) = True Then
                isReserverdInCurrentVault = True
            Else
                isReserverdInCurrentVault = False
            End If
        End If

        log(System.Reflection.MethodBase.GetCurrentMethod, 10, "Result: " & isReserverdInCurrentVault.ToString)
        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)
    End Function

    ''' <summary>
    ''' With no model full name attribute the result is True, and it is also True when
    ''' getFileDetailsBulk returns False. Otherwise, isReserverdInCurrentVault decides from the
    ''' fields of docColl(1).
    ''' </summary>
    Friend Function isDrawingReservedInCurrentVault() As Boolean
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)
        log(System.Reflection.MethodBase.GetCurrentMethod, 10, "SD: calling GetAttribute")
        Dim modelFullName As String = sde.GetAttribute("1", "XPLM", ":MODELFULLNAME")

        If String.IsNullOrEmpty(modelFullName) Then
            log(System.Reflection.MethodBase.GetCurrentMethod, 10, "Result: True")
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)
            Return True
        Else
            ' A one-document collection carrying only the ModelFullName field is what
            ' getFileDetailsBulk receives.
            Dim docColl As CalroTec.IXPlmDocumentCollection = New CalroTec.CXPlmDocumentCollectionClass
            Dim doc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocumentClass
            doc.ParameterList = New CParameterListClass
            doc.ParameterList.FieldCollection = New CFieldCollectionClass
            Dim modelFullNameField As CalroTec.IField = New CalroTec.CFieldClass
            modelFullNameField.Name = "ModelFullName"
            modelFullNameField.Value = modelFullName
            doc.ParameterList.FieldCollection.Add(modelFullNameField)
            docColl.Add(doc)
            If Not getFileDetailsBulk(docColl) Then
                log(System.Reflection.MethodBase.GetCurrentMethod, 10, "Result: True")
                logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)
                Return True
            End If
            Dim isReserved As Boolean = isReserverdInCurrentVault(docColl(1).ParameterList.FieldCollection)
            log(System.Reflection.MethodBase.GetCurrentMethod, 10, "Result: " & isReserved.ToString)
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)
            Return isReserved
        End If

    End Function


    ''' <summary>
    ''' Compares against the same model full name attribute that isDrawingReservedInCurrentVault
    ''' reads, ignoring case.
    ''' </summary>
    Function isCurrentDrawing(ByVal modelFullName As String) As Boolean
        Dim currentModelFullName As String = sde.GetAttribute("1", "XPLM", ":MODELFULLNAME")

        ' With no current model full name the result is False, even when modelFullName is empty too.
        If Not String.IsNullOrEmpty(currentModelFullName) Then
            isCurrentDrawing = stringEqualsIgnoreCase(modelFullName, currentModelFullName)
        Else
            isCurrentDrawing = False
        End If

        Return isCurrentDrawing

    End Function

    ''' <summary>
    ''' Brings an already running process named Search to the front instead of starting one, using
    ''' only processes whose file description contains the fixed product text. Every matching
    ''' process is handled in turn, and the result is True when at least one was handled. When none
    ''' runs, the result is False and only a log entry is written.
    ''' </summary>
    Function ShowPDMPSearchUI() As Boolean
        ShowPDMPSearchUI = False
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)

        Dim procs As Process() = Process.GetProcessesByName("Search")
        If procs.Count > 0 Then
            log(System.Reflection.MethodBase.GetCurrentMethod, 10, "Search process found.")
            For Each proc As Process In procs
                Dim myFileVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(proc.MainModule.FileName)
                If (Not myFileVersionInfo Is Nothing AndAlso Not String.IsNullOrEmpty(myFileVersionInfo.FileDescription)) Then
                    If myFileVersionInfo.FileDescription.ToUpper.Contains("SOLIDWORKS PDM") Then
                        log(System.Reflection.MethodBase.GetCurrentMethod, 10, "Show Search process window.")

                        ' A minimised window gets ShowWindow with command 9. Any other window is
                        ' brought forward by first allowing that process to set the foreground
                        ' window, then calling SetForegroundWindow. Each zero return is logged
                        ' together with Err.LastDllError.
                        If (IsIconic(proc.MainWindowHandle.ToInt32) = True) Then
                            Dim showWindowResult As Int32 = ShowWindow(proc.MainWindowHandle.ToInt32, 9)
                            log(System.Reflection.MethodBase.GetCurrentMethod, 10, "Return value of ShowWindow is " & showWindowResult.ToString)
                            If (showWindowResult = False) Then
                                Dim lastErr As Int64 = Err.LastDllError
                                log(System.Reflection.MethodBase.GetCurrentMethod, 10, "Error code of ShowWindow is " & lastErr.ToString)
                            End If
                        Else
                            Dim allowForegroundResult As Int64 = AllowSetForegroundWindow(proc.Id)
                            log(System.Reflection.MethodBase.GetCurrentMethod, 10, "Return value of AllowSetForegroundWindow is " & allowForegroundResult.ToString)
                            If (allowForegroundResult = False) Then
                                Dim lastErr As Int64 = Err.LastDllError
                                log(System.Reflection.MethodBase.GetCurrentMethod, 10, "Error code of AllowSetForegroundWindow is " & lastErr.ToString)
                            End If
                            Dim setForegroundResult As Int32 = SetForegroundWindow(proc.MainWindowHandle)

                            log(System.Reflection.MethodBase.GetCurrentMethod, 10, "Return value of SetForegroundWindow is " & setForegroundResult.ToString)
                            If (setForegroundResult = False) Then
                                Dim lastErr As Int64 = Err.LastDllError
                                log(System.Reflection.MethodBase.GetCurrentMethod, 10, "Error code of SetForegroundWindow is " & lastErr.ToString)
                            End If
                        End If
                        ShowPDMPSearchUI = True
                    End If
                End If
            Next proc
        Else
            log(System.Reflection.MethodBase.GetCurrentMethod, 2, "Search process is not found.")

        End If
        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)
    End Function

    ''' <summary>
    ''' updateProps True forces True without reading the transaction. Otherwise the field named by
    ''' mode in the PropertyUpdate transaction decides, read through GetBoolFromStringVal; a missing
    ''' transaction or field gives False.
    ''' </summary>
    Function getPropertyUpdateTransactionValue(mode As String, Optional updateProps As Boolean = False) As Boolean
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)
        If (updateProps = True) Then
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)
            Return True
        End If

        Dim res As Boolean = False
        If (transactionExists("PropertyUpdate")) Then

            ' The transaction is loaded a second time here, after transactionExists has already
            ' loaded it once.
            Dim field As CalroTec.IField = utilities.GetXmlParameterList(transactionFile, "PropertyUpdate").getFieldFromFieldCollection(mode)
            If Not field Is Nothing Then
                res = GetBoolFromStringVal(field.StringValue)
            End If

        End If

        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)
        Return res
    End Function

    ''' <summary>
    ''' The same lookup as getPropertyUpdateTransactionValue, for
    ''' DisplayMessageOnUnprocessedOrFailedObjects and without an override; a missing transaction or
    ''' field gives False.
    ''' </summary>
    Function getDisplayMessageTransactionValue(mode As String) As Boolean
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)
        Dim res As Boolean = False

        If (transactionExists("DisplayMessageOnUnprocessedOrFailedObjects")) Then

            Dim field As CalroTec.IField = utilities.GetXmlParameterList(transactionFile, "DisplayMessageOnUnprocessedOrFailedObjects").getFieldFromFieldCollection(mode)
            If Not field Is Nothing Then
                res = GetBoolFromStringVal(field.StringValue)
            End If
        End If

        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)
        Return res

    End Function


    ''' <summary>
    ''' Existence is decided only by whether GetXmlParameterList throws; a call that returns Nothing
    ''' still counts as existing.
    ''' </summary>
    Function transactionExists(aliasname As String) As Boolean
        Dim res As Boolean = True
        Try
            utilities.GetXmlParameterList(transactionFile, aliasname)
        Catch ex As Exception
            res = False
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Creates a folder under the temp path, named by a GUID from utilities.CreateGuid. On failure
    ''' the error is reported and String.Empty is returned. The Finally logs whatever value the
    ''' function name holds at that point, so an empty result is logged too.
    ''' </summary>
    Function createTempSubDir() As String
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)

        createTempSubDir = String.Empty
        Try
            Dim newGuid As String = utilities.CreateGuid
            Dim path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath, newGuid)
            Dim createdDirectory As System.IO.DirectoryInfo = System.IO.Directory.CreateDirectory(path)
            If (createdDirectory.Exists <> False) Then
                createTempSubDir = path
            End If

        Catch ex As Exception
            errorhandler(ex)

        Finally
            log(System.Reflection.MethodBase.GetCurrentMethod, 10, "New Temp Sub Dir: " & createTempSubDir)
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)

        End Try

    End Function

    ''' <summary>
    ''' A drawing wins outright: the first document whose ModelType is exactly DRAWING
    ''' (case-sensitive) is returned. Otherwise the document with the shortest non-empty ParcelPath
    ''' is taken, and on a tie the first one wins. Example: paths /a/b and /a give the /a document.
    ''' Nothing is returned when no document has a parcel path.
    ''' </summary>
    Function getTopmostObject(docColl As CalroTec.IXPlmDocumentCollection) As CalroTec.IXPlmDocument
        Dim topDoc As CalroTec.IXPlmDocument = Nothing

        For Each doc As CalroTec.IXPlmDocument In docColl
            Dim modelType = doc.ParameterList.FieldCollection.getItemByName2("ModelType")
            If (String.Equals("DRAWING", modelType)) Then
                getTopmostObject = doc
                Exit Function
            End If
        Next doc

        Dim shortestLength = System.Int32.MaxValue
        For Each doc As CalroTec.IXPlmDocument In docColl
            Dim parcelPath As String = doc.ParameterList.FieldCollection.getItemByName2("ParcelPath")
            If Not String.IsNullOrEmpty(parcelPath) Then
                Dim parcelPathLength As Integer = parcelPath.Length
                If parcelPathLength < shortestLength Then
                    shortestLength = parcelPathLength
                    topDoc = doc
                End If
            End If
        Next doc

        Return topDoc
    End Function

    ''' <summary>
    ''' The PDMPUseFileForErrorMessageTransfer property picks the channel, the same way as in
    ''' setErrorMessageToGlobalSource. When it is off or missing, the ErrorMessage field of the
    ''' global service is read; when it is on, ErrorMessage.txt in the temp folder is read. Every
    ''' failure, such as a missing file, is swallowed and gives Nothing.
    ''' </summary>
    Function getErrorMessageFromGlobalSource() As String
        Dim errorMessage As String = Nothing
        Try
            Dim propValue As String = app.GetProperty("PDMPUseFileForErrorMessageTransfer")
            If (String.IsNullOrEmpty(propValue) = True) OrElse (GetBoolFromStringVal(propValue) = False) Then
                Dim globalFields As CalroTec.IFieldCollection = xplmGlobalService.FieldCollection
                If Not globalFields Is Nothing Then
                    errorMessage = globalFields.getItemByName2("ErrorMessage")
                End If
            Else
                Using reader As New System.IO.StreamReader(IO.Path.Combine(IO.Path.GetTempPath, "ErrorMessage.txt"))
                    errorMessage = reader.ReadToEnd()
                End Using
            End If
        Catch ex As Exception
        End Try
        Return errorMessage
    End Function

    ''' <summary>
    ''' Writes to the same channel that getErrorMessageFromGlobalSource reads. Messages accumulate:
    ''' in field mode each new text is appended after a line break, and in file mode it becomes a
    ''' new line of the file. Errors are swallowed.
    ''' </summary>
    Sub setErrorMessageToGlobalSource(errorText As String)
        Try
            Dim propValue As String = app.GetProperty("PDMPUseFileForErrorMessageTransfer")
            If (String.IsNullOrEmpty(propValue) = True) OrElse (GetBoolFromStringVal(propValue) = False) Then
                If (xplmGlobalService Is Nothing) Then
                    xplmGlobalService = New XPlmComService.CGlobalServiceClass
                End If

                If (xplmGlobalService.FieldCollection Is Nothing) Then
                    xplmGlobalService.FieldCollection = New CFieldCollectionClass()
                End If

                Dim fld As CalroTec.IField = xplmGlobalService.FieldCollection.getItemByName("ErrorMessage")
                If (fld Is Nothing) Then
                    fld = New CalroTec.CFieldClass()
                    fld.Name = "ErrorMessage"
                    fld.Value = errorText

                    xplmGlobalService.FieldCollection.Add(fld)
                Else
                    fld.Value = fld.StringValue + Environment.NewLine + errorText
                End If
            Else
                Using writer As New System.IO.StreamWriter(IO.Path.Combine(IO.Path.GetTempPath, "ErrorMessage.txt"), True)
                    writer.WriteLine(errorText)
                End Using
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only the file is deleted; an ErrorMessage field in the global service keeps its text.
    ''' </summary>
    Sub resetErrorMessageInGlobalSource()
        Try
            Dim fileName As String = IO.Path.Combine(IO.Path.GetTempPath, "ErrorMessage.txt")
            If (utilities.FileExist2(fileName) = True) Then
                IO.File.Delete(fileName)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Every log helper writes only when xplmComLogging exists and is enabled. With no logger, ?.
    ''' yields Nothing, the comparison gives Nothing, and If treats that as False. Of the method
    ''' argument only Name is used, and only here; Leave takes no name, so Enter and Leave pair up
    ''' by call order.
    ''' </summary>
    Sub logStart(ByVal method As Reflection.MethodBase, ByVal level As Integer)
        If (xplmComLogging?.Enabled = True) Then
            xplmComLogging.Enter(pdmpLoggingTagName, level, method.Name)
        End If
    End Sub

    Sub logEnd(ByVal method As Reflection.MethodBase, ByVal level As Integer)
        If (xplmComLogging?.Enabled = True) Then
            xplmComLogging.Leave(pdmpLoggingTagName, level)
        End If
    End Sub

    Sub log(ByVal method As Reflection.MethodBase, ByVal level As Integer, ByVal message As String)
        If (xplmComLogging?.Enabled = True) Then
            xplmComLogging.WriteInfo(pdmpLoggingTagName, level, message)
        End If
    End Sub

    Sub log(ByVal method As Reflection.MethodBase, ByVal level As Integer, ByVal doc As CalroTec.IXPlmDocument)
        If (xplmComLogging?.Enabled = True) Then
            xplmComLogging.WriteXPlmDocument(pdmpLoggingTagName, level, doc, 1, True)
        End If
    End Sub

    Sub log(ByVal method As Reflection.MethodBase, ByVal level As Integer, ByVal parameterList As CalroTec.IParameterList)
        If (xplmComLogging?.Enabled = True) Then
            xplmComLogging.WriteParameterList(pdmpLoggingTagName, level, parameterList, True)
        End If
    End Sub

    Sub log(ByVal method As Reflection.MethodBase, ByVal level As Integer, ex As Exception)
        If (xplmComLogging?.Enabled = True) Then
            xplmComLogging.WriteError(pdmpLoggingTagName, level, ex.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Only a style of exactly vbInformation is logged as info; any other style, including
    ''' vbInformation combined with extra flags, is logged as a warning.
    ''' </summary>
    Sub log(ByVal method As Reflection.MethodBase, ByVal level As Integer, ByVal message As String, type As MsgBoxStyle)
        If (xplmComLogging?.Enabled = True) Then
            If (type = vbInformation) Then
                xplmComLogging.WriteInfo(pdmpLoggingTagName, level, message)
            Else
                xplmComLogging.WriteWarning(pdmpLoggingTagName, level, message)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Accepts 1 or true in any case; everything else gives False. Example: 1 and TRUE give True,
    ''' while 0, yes and true with a leading space give False. Empty or Nothing returns the default
    ''' False through Exit Function.
    ''' </summary>
    Function GetBoolFromStringVal(ByVal booleanString As String) As Boolean

        logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)
        Dim res As Boolean = False

        If String.IsNullOrEmpty(booleanString) Then
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)
            Exit Function

        Else
            If Len(booleanString) = 1 Then
                If booleanString = "1" Then res = True
            Else
                If booleanString.ToLower = "true" Then
                    res = True
                End If
            End If
        End If

        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 10)
        Return res
    End Function


    ''' <summary>
    ''' Any failure, such as a non-numeric value or app being Nothing, leaves the default 0.
    ''' messageboxhandler shows what each value does.
    ''' </summary>
    Function getErrorHandlerType() As Integer
        Dim res As Integer = 0 'Dialog Box Message
        Try
            Dim value As String
            value = app.GetProperty("PDMPErrorSilent")
            If (Not String.IsNullOrEmpty(value)) Then res = System.Convert.ToInt32(value)
        Catch ex As Exception
        End Try

        getErrorHandlerType = res
    End Function

    ''' <summary>
    ''' Creates the logger once and returns False without reconfiguring it when it is already
    ''' enabled. While app is Nothing, app?. gives Nothing for every setting, which leaves logging
    ''' off. With logging on but no file name, the result is True and no log is created. A
    ''' non-numeric PDMPLogLevel throws; the error is reported and the result is False.
    ''' </summary>
    Function initXPlmComLog() As Boolean
        Dim result As Boolean = False
        Try
            If xplmComLogging Is Nothing Then
                xplmComLogging = New XPlmComLog.LogManager
            End If
            If xplmComLogging?.Enabled = True Then
                log(System.Reflection.MethodBase.GetCurrentMethod, 10, "Log already Initialized")
                Exit Function
            End If

            Dim logEnabledStr As String = app?.GetProperty("EnablePDMPLogging")
            Dim logLevelStr As String = app?.GetProperty("PDMPLogLevel")
            Dim logFile As String = app?.GetProperty("PDMPLogFile")
            Dim logIncludeDateStr As String = app?.GetProperty("PDMPLogIncludeDate")
            Dim logType As String = app?.GetProperty("PDMPLogType")

            Dim logEnabled As Boolean = GetBoolFromStringVal(logEnabledStr)
            Dim logLevel As Integer = 0
            If (Not String.IsNullOrEmpty(logLevelStr)) Then logLevel = System.Convert.ToInt32(logLevelStr)

            If logEnabled Then
                If String.IsNullOrEmpty(logFile) Then Return True
                ' Without a configured type, the log defaults to SharedXMLAppendLog.
                If String.IsNullOrEmpty(logType) Then logType = "SharedXMLAppendLog"
                Dim fields As CalroTec.IFieldCollection = New CalroTec.CFieldCollectionClass
                fields.AddField("File", logFile)
                fields.AddField("Type", logType)
                fields.AddField("LogLevel", logLevel)
                fields.AddField("IncludeDate", logIncludeDateStr)
                fields.AddField("Title", System.Reflection.Assembly.GetExecutingAssembly.FullName)
                ' The version is taken from the assembly that defines CScriptEngine and is
                ' prefixed with V.
                fields.AddField("Version", String.Format("V.{0}", System.Reflection.Assembly.GetAssembly(GetType(CScriptEngine)).GetName().Version))

                xplmComLogging.RegisterName(pdmpLoggingTagName, pdmpLoggingTagName)
                result = xplmComLogging.Create(fields)
            End If

        Catch ex As Exception
            errorhandler(ex)
        End Try
        Return result
    End Function


End Module
