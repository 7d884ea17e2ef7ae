Imports System.Runtime.InteropServices
Imports PDMPInventorScriptengine.MAddin

''' <summary>
''' Hidden from COM. Each public Sub takes an input and an output container. Most commands exist
''' twice, once for IParameterList and once for IXPlmDocument. Neither overload reads its arguments,
''' so both bodies must be kept in step by hand.
''' </summary>
<ComVisible(False)>
Public Class CMainModule

    Private Declare Function ShowWindow Lib "user32" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer
    Private Declare Function SetForegroundWindow Lib "user32" (ByVal handle As IntPtr) As Integer

    Public Sub New()
    End Sub

    Public Sub info(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        '*********************************************************************************
        ' Description:	the method shows the about dialog
        '
        ' Input Parameters: None
        '
        ' Returns:	None
        '
        ' History:
        ' Date		    Modification
        ' 28.03.2018	Initial version
        '
        '*********************************************************************************
        On Error GoTo err
        Dim aboutDlg As New XPlmComDialogs.CXPlmAboutDlg
        ' initialize Application Object
        If Not initApplication() Then Exit Sub

        ' app is passed only after initApplication has returned True.
        aboutDlg.Show(app)

        Exit Sub
err:
        ' The parameterless form is used under On Error, where no exception object is available.
        errorhandler()
    End Sub

    Public Sub connect(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        '*********************************************************************************
        ' Description:	the method connects to the entered Enterprise using XPDM UI
        '
        ' Input Parameters:	pInput.fieldCollection.get_ItemByName2("EDMServerName)
        '                   pInput.fieldCollection.get_ItemByName2("EDMVaultName)
        '                   pInput.fieldCollection.get_ItemByName2("EDMUserName)
        '                   pInput.fieldCollection.add("EDMPassword", password);
        '
        ' Returns:	None
        '
        ' History:
        ' Date		    Modification
        ' 28.03.2018	Initial version
        '
        '*********************************************************************************
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub

        ' pInput is not read here, so the server, vault and user fields named in the header are
        ' not passed to connect.
        MUtilities.connect("")

        Exit Sub
err:
        errorhandler()
    End Sub

    Public Sub disconnect(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        '*********************************************************************************
        ' Description:	the method disconnects a EDM session.
        '
        ' Input Parameters: none
        '
        ' Returns:	none
        '
        ' History:
        ' Date		    Modification
        ' 28.03.2018	Initial version
        '
        '*********************************************************************************
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub

        MUtilities.disconnect()

        Exit Sub
err:
        errorhandler()
    End Sub

    ''' <summary>
    ''' Checks out the current selection. Which files are taken is decided inside MAccess, because
    ''' pInput is not read. The Workspace Browser is refreshed only when the checkout returns True,
    ''' so a cancelled or failed checkout leaves the browser as it was.
    ''' </summary>
    Public Sub checkout(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        '*********************************************************************************
        ' Description:	the method checks out the selectes file / files
        '
        ' Input Parameters: pInput.Field.add("SelectionSet", $"{Connector.progID}SelectionSet") add on vault selection only
        'or pInput.Field.add("File", $"{Connector.progID}File")) add on file selection only
        ' Returns:	none
        '
        ' History:
        ' Date		    Modification
        ' 28.03.2018	Initial version
        ' 16.02.2020    Command 'Undo Checkout' works also if file is not checked out + refresh
        '*********************************************************************************
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub

        If MAccess.checkout(True) Then
            ' refresh Workspace Browser
            If Not MUtilities.refreshWorkspaceBrowser(AddinContext, True) Then Exit Sub
        End If

        ' Keeps normal completion from running on into the err label.
        Exit Sub
err:
        errorhandler()
    End Sub

    ''' <summary>
    ''' Same steps as the IParameterList overload above. Keep the two bodies identical.
    ''' </summary>
    Public Sub checkout(ByRef pInput As CalroTec.IXPlmDocument, ByRef pOutput As CalroTec.IXPlmDocument)
        '*********************************************************************************
        ' Description:	the method checks out the selectes file / files
        '
        ' Input Parameters: pInput.Field.add("SelectionSet", $"{Connector.progID}SelectionSet") add on vault selection only
        '                   pInput.Field.add("File", $"{Connector.progID}File")) add on file selection only
        '
        ' Returns:	none
        '
        ' History:
        ' Date		    Modification
        ' 2020-02-16    Command 'Undo Checkout' works also if file is not checked out + refresh
        '*********************************************************************************
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub

        If MAccess.checkout(True) Then
            ' refresh Workspace Browser
            If Not MUtilities.refreshWorkspaceBrowser(AddinContext, True) Then Exit Sub
        End If

        Exit Sub
err:
        errorhandler()
    End Sub

    ''' <summary>
    ''' Same pattern as checkout. The browser is refreshed only when undoCheckout returns True.
    ''' </summary>
    Public Sub undoCheckout(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        '*********************************************************************************
        ' Description:	the method undo checkout the selectes file / files
        '
        ' Input Parameters: pInput.Field.add("SelectionSet", $"{Connector.progID}SelectionSet") add on vault selection only
        'or pInput.Field.add("File", $"{Connector.progID}File")) add on file selection only
        ' Returns:	none
        '
        ' History:
        ' Date		    Modification
        ' 28.03.2018	Initial version
        ' 16.02.2020    Command 'Undo Checkout' works also if file is not checked out + refresh
        '*********************************************************************************
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub

        If MAccess.undoCheckout() Then
            ' refresh Workspace Browser
            If Not MUtilities.refreshWorkspaceBrowser(AddinContext, True) Then Exit Sub
        End If

        Exit Sub
err:
        errorhandler()
    End Sub

    ''' <summary>
    ''' Same steps as the IParameterList overload above.
    ''' </summary>
    Public Sub undoCheckout(ByRef pInput As CalroTec.IXPlmDocument, ByRef pOutput As CalroTec.IXPlmDocument)
        '*********************************************************************************
        ' Description:	the method undo checkout the selectes file / files
        '
        ' Input Parameters: pInput.Field.add("SelectionSet", $"{Connector.progID}SelectionSet") add on vault selection only
        'or pInput.Field.add("File", $"{Connector.progID}File")) add on file selection only
        '
        ' Returns:	none
        '
        ' History:
        ' Date		    Modification
        ' 28.03.2018	Initial version
        ' 16.02.2020    Command 'Undo Checkout' works also if file is not checked out + refresh
        '*********************************************************************************
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub

        If MAccess.undoCheckout() Then
            ' refresh Workspace Browser
            If Not MUtilities.refreshWorkspaceBrowser(AddinContext, True) Then Exit Sub
        End If

        Exit Sub
err:
        errorhandler()
    End Sub

    Public Sub checkin(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        '*********************************************************************************
        ' Description:	the method checks in the selectes file / files
        '
        'Input Parameters: pInput.Field.add("SelectionSet", $"{Connector.progID}SelectionSet") add on vault selection only
        'or pInput.Field.add("File", $"{Connector.progID}File")) add on file selection only
        '
        ' Returns:	none
        '
        ' History:
        ' Date		    Modification
        ' 28.03.2018	Initial version
        ' 16.02.2020    Command 'Undo Checkout' works also if file is not checked out + refresh
        '*********************************************************************************
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub

        ' The result only decides whether the Workspace Browser is refreshed. False ends the
        ' command with no further message from here.
        If MAccess.checkin(True) Then
            ' refresh Workspace Browser
            If Not MUtilities.refreshWorkspaceBrowser(AddinContext, True) Then Exit Sub
        End If

        Exit Sub
err:
        errorhandler()
    End Sub
    Public Sub checkin(ByRef pInput As CalroTec.IXPlmDocument, ByRef pOutput As CalroTec.IXPlmDocument)
        '*********************************************************************************
        ' Description:	the method checks in the selectes file / files
        '
        'Input Parameters: pInput.Field.add("SelectionSet", $"{Connector.progID}SelectionSet") add on vault selection only
        '                   pInput.Field.add("File", $"{Connector.progID}File")) add on file selection only
        '
        ' Returns:	none
        '
        ' History:
        ' Date		    Modification
        ' 28.03.2018	Initial version
        ' 16.02.2020    Command 'Undo Checkout' works also if file is not checked out + refresh
        '*********************************************************************************
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub

        ' Same steps as the IParameterList overload above.
        If MAccess.checkin(True) Then
            ' refresh Workspace Browser
            If Not MUtilities.refreshWorkspaceBrowser(AddinContext, True) Then Exit Sub
        End If

        Exit Sub
err:
        errorhandler()
    End Sub

    Public Sub showProperties(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        '*********************************************************************************
        ' Description:	the method shows properties of the selected document
        '
        ' Input Parameters: none
        '
        ' Returns:	none
        '
        ' History:
        ' Date		    Modification
        ' 28.03.2018	Initial version
        '
        '*********************************************************************************
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub

        ' showProperties has no follow-up step, so both results end the command.
        If MProperties.showProperties() Then
        Else
            Exit Sub
        End If

        Exit Sub
err:
        errorhandler()
    End Sub
    Public Sub showProperties(ByRef pInput As CalroTec.IXPlmDocument, ByRef pOutput As CalroTec.IXPlmDocument)
        '*********************************************************************************
        ' Description:	the method shows properties of the selected document
        '
        ' Input Parameters: none
        '
        ' Returns:	none
        '
        ' History:
        ' Date		    Modification
        ' 28.03.2018	Initial version
        '
        '*********************************************************************************
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub

        If MProperties.showProperties() Then
        Else
            Exit Sub
        End If

        Exit Sub
err:
        errorhandler()
    End Sub

    ''' <summary>
    ''' The selected version is resolved inside MHistory. pInput and pOutput are not read or written
    ''' here, so the FullPath and NewFileName fields named in the header are not handled by this
    ''' method.
    ''' </summary>
    Public Sub getVersion(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        '*********************************************************************************
        ' Description:	the method gets the selected version
        '
        ' Input Parameters:	pInput.fieldCollection.get_ItemByName2("FullPath").Value
        '                   pInput.fieldCollection.get_ItemByName2("NewFileName").Value = newFile
        '                   pOutput.fieldCollection.get_ItemByName2("NewFileName").Value NewPdmpPath
        '
        ' Returns:	none
        '
        ' History:
        ' Date		    Modification
        ' 28.03.2018	Initial version
        ' 16.02.2020    Command 'Undo Checkout' works also if file is not checked out + refresh
        '*********************************************************************************
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub

        If MHistory.getVersion() Then
            ' refresh Workspace Browser
            If Not MUtilities.refreshWorkspaceBrowser(AddinContext, True) Then Exit Sub
        End If

        Exit Sub
err:
        errorhandler()
    End Sub

    Public Sub getVersion(ByRef pInput As CalroTec.IXPlmDocument, ByRef pOutput As CalroTec.IXPlmDocument)
        '*********************************************************************************
        ' Description:	the method gets the selected version
        '
        ' Input Parameters:	pInput.fieldCollection.get_ItemByName2("FullPath").Value
        '                   pInput.fieldCollection.get_ItemByName2("NewFileName").Value = newFile
        '                   pOutput.fieldCollection.get_ItemByName2("NewFileName").Value NewPdmpPath
        '
        ' Returns:	none
        '
        ' History:
        ' Date		    Modification
        ' 2020-02-16    Command 'Undo Checkout' works also if file is not checked out + refresh
        '*********************************************************************************
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub

        If MHistory.getVersion() Then
            ' refresh Workspace Browser
            If Not MUtilities.refreshWorkspaceBrowser(AddinContext, True) Then Exit Sub
        End If

        Exit Sub
err:
        errorhandler()
    End Sub

    ''' <summary>
    ''' The latest version is fetched inside MHistory, and the browser is refreshed only on success.
    ''' The SelectionSet field named in the header is not read here.
    ''' </summary>
    Public Sub getLatestVersion(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        '*********************************************************************************
        ' Description:	the method gets the latest version
        '
        ' Input Parameters:	pInput.fieldCollection.get_ItemByName2("SelectionSet").Vaule
        ' Returns:	none
        '
        ' History:
        ' Date		    Modification
        ' 02.07.2017	Initial version
        ' 16.02.2020    Command 'Undo Checkout' works also if file is not checked out + refresh
        '*********************************************************************************
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub

        If MHistory.getLatestVersion() Then
            ' refresh Workspace Browser
            If Not MUtilities.refreshWorkspaceBrowser(AddinContext, True) Then Exit Sub
        End If

        Exit Sub
err:
        errorhandler()
    End Sub

    Public Sub getLatestVersion(ByRef pInput As CalroTec.IXPlmDocument, ByRef pOutput As CalroTec.IXPlmDocument)
        '*********************************************************************************
        ' Description:	the method gets the latest version
        '
        ' Input Parameters:	pInput.fieldCollection.get_ItemByName2("SelectionSet").Vaule
        ' Returns:	none
        '
        ' History:
        ' Date		    Modification
        ' 2020-02-16    Command 'Undo Checkout' works also if file is not checked out + refresh
        '*********************************************************************************
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub

        If MHistory.getLatestVersion() Then
            ' refresh Workspace Browser
            If Not MUtilities.refreshWorkspaceBrowser(AddinContext, True) Then Exit Sub
        End If

        Exit Sub
err:
        errorhandler()
    End Sub

    ' from workspace browser select the subfile and search for master file in PDMP Tool
    Public Sub openPdmpToolForSearching(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)


        ' Uses Try/Catch instead of On Error. Only the application object is needed, not the
        ' Inventor connector.
        Try
            ' initialize Application Object
            If Not initApplication() Then
                Exit Sub
            End If

            MUtilities.openPdmpToolForSearching()

        Catch ex As Exception
            errorhandler(ex)
        End Try


    End Sub

    Public Sub openPdmpToolForSearching(ByRef pInput As CalroTec.IXPlmDocument, ByRef pOutput As CalroTec.IXPlmDocument)


        Try
            ' initialize Application Object
            If Not initApplication() Then
                Exit Sub
            End If

            MUtilities.openPdmpToolForSearching()

        Catch ex As Exception
            errorhandler(ex)
        End Try


    End Sub
    ' from workspace browser select the subfile and open the latest revision indexed in PDMP Tool
    Public Sub openPDMPVault(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)


        Try
            ' initialize Application Object
            If Not initApplication() Then
                Exit Sub
            End If

            MUtilities.openPDMPVault()

        Catch ex As Exception
            errorhandler()
        End Try


    End Sub


    Public Sub openPDMPVault(ByRef pInput As CalroTec.IXPlmDocument, ByRef pOutput As CalroTec.IXPlmDocument)


        Try
            ' initialize Application Object
            If Not initApplication() Then
                Exit Sub
            End If

            MUtilities.openPDMPVault()

        Catch ex As Exception
            errorhandler()
        End Try


    End Sub
    ''' <summary>
    ''' changeState decides which files change state. The browser is refreshed only when it returns
    ''' True.
    ''' </summary>
    Public Sub changeStates(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        '*********************************************************************************
        ' Description:	the method cahnges the state of the selected version.
        '
        ' Input Parameters:	pInput.fieldCollection.get_ItemByName2("SelectionSet").Vaule
        ' Returns:	none
        '
        ' History:
        ' Date		    Modification
        ' 03.07.2017	Initial version
        ' 16.02.2020    Command 'Undo Checkout' works also if file is not checked out + refresh
        '*********************************************************************************
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub

        If changeState() Then
            ' refresh Workspace Browser
            If Not MUtilities.refreshWorkspaceBrowser(AddinContext, True) Then Exit Sub
        End If

        Exit Sub
err:
        errorhandler()
    End Sub

    Public Sub changeStates(ByRef pInput As CalroTec.IXPlmDocument, ByRef pOutput As CalroTec.IXPlmDocument)
        '*********************************************************************************
        ' Description:	the method cahnges the state of the selected version.
        '
        ' Input Parameters:	pInput.fieldCollection.get_ItemByName2("SelectionSet").Vaule
        ' Returns:	none
        '
        ' History:
        ' Date		    Modification
        ' 2020-02-16    Command 'Undo Checkout' works also if file is not checked out + refresh
        '*********************************************************************************
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub

        If changeState() Then
            ' refresh Workspace Browser
            If Not MUtilities.refreshWorkspaceBrowser(AddinContext, True) Then Exit Sub
        End If

        Exit Sub
err:
        errorhandler()
    End Sub

    ''' <summary>
    ''' The parts list is built by createCADBOM, and the browser is refreshed only when it returns
    ''' True.
    ''' </summary>
    Public Sub updateCADBOM(ByRef pInput As CalroTec.IXPlmDocument, ByRef pOutput As CalroTec.IXPlmDocument)
        '*********************************************************************************
        ' Description:	the method updates of CADBOM
        '
        ' Input Parameters:	pInput.fieldCollection.get_ItemByName2("SelectionSet").Vaule
        ' Returns:	none
        '
        ' History:
        ' Date		    Modification
        ' 2020-02-16    Command 'Undo Checkout' works also if file is not checked out + refresh
        '*********************************************************************************
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub

        If createCADBOM() Then
            ' refresh Workspace Browser
            If Not MUtilities.refreshWorkspaceBrowser(AddinContext, True) Then Exit Sub
        End If

        Exit Sub
err:
        errorhandler()
    End Sub

    Public Sub updateCADBOM(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        '*********************************************************************************
        ' Description:	the method updates of CADBOM
        '
        ' Input Parameters:	pInput.fieldCollection.get_ItemByName2("SelectionSet").Vaule
        ' Returns:	none
        '
        ' History:
        ' Date		    Modification
        ' 2020-02-16    Command 'Undo Checkout' works also if file is not checked out + refresh
        '*********************************************************************************
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub


        If createCADBOM() Then
            ' refresh Workspace Browser
            If Not MUtilities.refreshWorkspaceBrowser(AddinContext, True) Then Exit Sub
        End If

        Exit Sub
err:
        errorhandler()
    End Sub

    ''' <summary>
    ''' Files are opened by MLoad, and the browser is refreshed afterwards so that their status
    ''' shows.
    ''' </summary>
    Public Sub openFile(ByRef pInput As CalroTec.IXPlmDocument, ByRef pOutput As CalroTec.IXPlmDocument)
        '*********************************************************************************
        ' Description:	the method opens the file(s)
        '
        ' Input Parameters:	pInput.fieldCollection.get_ItemByName2("SelectionSet").Vaule
        ' Returns:	none
        '
        ' History:
        ' Date		    Modification
        ' 09.07.2017	Initial version
        ' 16.02.2020    Command 'Undo Checkout' works also if file is not checked out + refresh
        '*********************************************************************************
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub

        If MLoad.openFile() Then
            ' refresh Workspace Browser
            If Not MUtilities.refreshWorkspaceBrowser(AddinContext, True) Then Exit Sub
        End If

        Exit Sub
err:
        errorhandler()
    End Sub
    Public Sub openFile(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        '*********************************************************************************
        ' Description:	the method opens the file(s)
        '
        ' Input Parameters:	pInput.fieldCollection.get_ItemByName2("SelectionSet").Vaule
        ' Returns:	none
        '
        ' History:
        ' Date		    Modification
        ' 09.07.2017	Initial version
        ' 16.02.2020    Command 'Undo Checkout' works also if file is not checked out + refresh
        '*********************************************************************************
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub

        If MLoad.openFile() Then
            ' refresh Workspace Browser
            If Not MUtilities.refreshWorkspaceBrowser(AddinContext, True) Then Exit Sub
        End If

        Exit Sub
err:
        errorhandler()
    End Sub

    ''' <summary>
    ''' Entry point shared by outside processes and the vault. Without the EdmCmdDataCollection
    ''' table, the call is forwarded into the Inventor add-in by method name. With the table, the
    ''' host process must be one of the four listed, otherwise an exception is raised and reported.
    ''' A Nothing pInput only produces the log entries.
    ''' </summary>
    Public Sub exProcToInProc(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        '*********************************************************************************
        ' Description:	the method is an interface from external processes to Inventor In-process
        '
        ' Input Parameters:
        '
        ' Return Parameters: none
        '
        ' History:
        ' Date		        Modification
        ' 09.03.2018
        '
        '*********************************************************************************
        On Error GoTo err
        ' Every path after this line reaches logEnd(1), the err label included, so start and end
        ' entries in the log stay paired.
        Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        Call log(1, "pInput parameters are ", pInput)

        If Not pInput Is Nothing Then
            Const methodName As String = "MethodName"
            Const vault As String = "Vault"
            ' getItemByName2 yields the field value directly. getItemByName, used elsewhere,
            ' yields the field, whose Value must be read.
            Dim vaultName As String = pInput.FieldCollection.getItemByName2(vault)
            ' Passed unchanged to RunMacro2 as the name of the method to run in-process.
            Dim methodName2Call As String = pInput.FieldCollection.getItemByName2(methodName)

            ' The presence of this table is what tells a vault call apart from an outside-process
            ' call.
            If pInput.getTable("EdmCmdDataCollection") Is Nothing Then
                Call log(3, "Table 'EdmCmdDataCollection' does not exist")
                '
                ' this is a call from a external process to the Inventor in-process
                '
                SolmeTro.ComRegistry.CreateObject("XPlmInventorConnector.CInventor").GetAddinObject("XPlmInventorAddin.CXPlmAddin").
                    RunMacro2("PDMPInventorScriptengine.CScriptEngine", methodName2Call, pInput, pOutput)

            Else
                ' check the mainModule 
                Dim mainModule As String = Process.GetCurrentProcess.MainModule.ModuleName
                ' Lowercased so that the comparison with the lowercase names below does not depend
                ' on how the executable name is cased.
                mainModule = mainModule.ToLower
                Call log(3, $"MainModule = {mainModule}")
                ' type of call is from Vault to Inventor's in-process
                If Not (mainModule = "edmserver.exe" OrElse mainModule = "addinsrv.exe" OrElse
                        mainModule = "explorer.exe" OrElse mainModule = "xplmcomservice.exe") Then
                    ' Any other host is refused. The exception goes to the err label, where it is
                    ' logged and passed to errorhandler.
                    Throw New Exception($"MainModule '{mainModule}' is not expected")
                End If
            End If
        End If
        Call logEnd(1)
        Exit Sub
err:
        ' The error text is logged before it is handed on, and logEnd still runs so the log stays
        ' balanced.
        Call log(1, Err.Description)
        Call errorhandler()
        Call logEnd(1)
    End Sub

    ' event handler for Inventor exit
    Public Sub InventorEvent_ExitNotify(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        On Error GoTo err
        ' The string passed is this Sub's own name. Renaming the Sub requires changing the string
        ' as well.
        If HandleEvent("InventorEvent_ExitNotify", pInput, pOutput) Then
        End If

        Exit Sub
err:
        errorhandler()
    End Sub
    ' event handler for Inventor start
    Public Sub InventorEvent_StartNotify(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        On Error GoTo err
        If HandleEvent("InventorEvent_StartNotify", pInput, pOutput) Then
        End If

        Exit Sub
err:
        errorhandler()
    End Sub

    ''' <summary>
    ''' Only the application object is set up. The Inventor connector is left to the first command
    ''' or event that needs it.
    ''' </summary>
    Public Sub Inventor_Start(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        '*********************************************************************************
        ' Description:	initialize the application when Inventor starts
        '
        '*********************************************************************************
        On Error GoTo err
        Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

        ' initialize Application Object
        If Not initApplication() Then Exit Sub

        Call logEnd(1)
        Exit Sub
err:
        Call log(1, Err.Description)
        Call errorhandler()
        Call logEnd(1)
    End Sub

    ''' <summary>
    ''' Runs even if initApplication never ran in this session, because releaseApplication is called
    ''' without setting anything up first.
    ''' </summary>
    Public Sub Inventor_Exit(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        '*********************************************************************************
        ' Description:	release objects when Inventor exists
        '
        '*********************************************************************************
        On Error GoTo err
        Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

        releaseApplication()

        Call logEnd(1)
        Exit Sub
err:
        Call log(1, Err.Description)
        Call errorhandler()
        Call logEnd(1)
    End Sub

    ''' <summary>
    ''' Both initializations run before logging starts, so a failed initialization leaves no start
    ''' entry in the log.
    ''' </summary>
    Public Sub InventorEvent_OpenDocument(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)

        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub

        Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        Call log(1, "InventorEvent_OpenDocument Parameters are ", pInput)
        '
        ' need not make a reaction on this event
        '
        Call log(1, "do nothing ", pInput)

        Call logEnd(1)
        Exit Sub
err:
        Call log(1, Err.Description)
        Call errorhandler()
        Call logEnd(1)
    End Sub

    ''' <summary>
    ''' Reacts when a vaulted document changes. If the file is not checked out and the local copy is
    ''' the latest version, the user is asked whether to check it out. An outdated copy is only
    ''' reported, never checked out. Files checked out by someone else get a notice.
    ''' </summary>
    Public Sub InventorEvent_DocumentChange(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)

        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub

        Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        Call log(1, "InventorEvent_DocumentChange Parameters are ", pInput)
        ' Only the timing value 4097 is handled. Every other timing passes through with logging
        ' only.
        If pInput.FieldCollection.getItemByName("EventTimingEnum").Value = 4097 Then
            Dim modelDocDispatch = pInput.FieldCollection.getItemByName("ModelDoc").Value
            ' Documents outside the vault are ignored. The vault connection is only attempted for
            ' vaulted ones.
            If isDocumentInVault1(modelDocDispatch) Then
                If Not MUtilities.connect("") Then Exit Sub
                Dim fullFileName As String = inventorConnector.GetFullName(modelDocDispatch)
                ' A document name with no file on disk is skipped.
                If System.IO.File.Exists(fullFileName) Then
                    Dim myDoc As New CalroTec.CXPlmDocument
                    Dim checkedOutByMyself As Boolean = False
                    ' isCheckedOut and getFileDetails_Bulk both read the path from the
                    ' ModelFullName field of this list.
                    myDoc.ParameterList = New CalroTec.CParameterList
                    myDoc.ParameterList.FieldCollection.AddField("ModelFullName", fullFileName)
                    ' checkedOutByMyself is read after this call, so isCheckedOut is the only
                    ' place it gets a value other than False.
                    If Not isCheckedOut(myDoc, checkedOutByMyself) Then
                        ' the file is not checked out
                        If CheckoutAgain Then
                            ' CheckoutAgain gates the whole prompt. Once it is False, later change
                            ' events of this session skip the version lookup and the question.
                            Dim isLatestVersion As Boolean = False
                            Dim myDocs As New CalroTec.CXPlmDocumentCollectionClass
                            myDocs.Add(myDoc)
                            ' The bulk lookup gets a one-element collection, so its single result
                            ' is read at index 1.
                            Dim myFiles As CalroTec.IXPlmDocumentCollection = getFileDetails_Bulk(myDocs)
                            ' The local and latest version fields are compared for equality.
                            ' Example: local 5 and latest 5 leads to the prompt. Local 3 and
                            ' latest 5 leads to the outdated-copy message.
                            If myFiles(1).ParameterList.FieldCollection.getItemByName2("mlLocalVersion") = myFiles(1).ParameterList.FieldCollection.getItemByName2("mlLatestVersion") Then
                                isLatestVersion = True
                            End If
                            If isLatestVersion Then
                                ' IsOK is the key under which the message box reports the OK
                                ' button. ApplyForAll is the key of the checkbox added below.
                                Dim buttonId As String = "IsOK"
                                ' The message is a format string, and the full file name fills its
                                ' {0} placeholder.
                                Dim prompt As String = String.Format(utilities.GetMessage("PDMP0120"), fullFileName)
                                Dim title As String = utilities.GetMessage("PDMP0023")
                                Dim buttonsCheckBoxes As New Dictionary(Of String, String)
                                buttonsCheckBoxes.Add("ApplyForAll", utilities.GetMessage("PDMP0121"))
                                ' The result holds one Boolean per key: IsOK for the button and
                                ' ApplyForAll for each checkbox passed in.
                                Dim result As Dictionary(Of String, Boolean) = com.fenratra.BelteDor.UserControls.XPlmMessageBox.Show(prompt, title, True, buttonsCheckBoxes)
                                ' Dictionary.Item throws when the key is absent, which sends the
                                ' handler to the err label.
                                Dim ok As Boolean = result.Item(buttonId)
                                ' Declining with Apply for all ticked sets CheckoutAgain to False.
                                ' Declining without it keeps it True. Agreeing never changes it.
                                If Not ok Then CheckoutAgain = Not result.Item("ApplyForAll")
                                If ok Then
                                    ' local version is the latest version
                                    If Not MAccess.checkout(myDoc, True) Then Exit Sub
                                End If
                                ' This is reached after the prompt whether the user agreed or
                                ' declined. A failed checkout leaves the handler before this line.
                                pOutput.FieldCollection.AddField("RETURN_VALUE", "0")
                            Else
                                ' local version is not the latest version
                                If Not checkedOutByMyself Then MsgBox(String.Format(app.GetMessage("PDMP0123"), System.Environment.NewLine))
                                ' The outdated copy is not checked out. The user only gets the
                                ' message, and only when the file is not checked out by them.
                                pOutput.FieldCollection.AddField("RETURN_VALUE", "0")
                            End If
                        End If
                    Else
                        ' A checkout by the current user needs no message. Any other checkout is
                        ' reported as held by another user.
                        If Not checkedOutByMyself Then MsgBox("'" & fullFileName & "' is checked by another user. ", vbInformation, utilities.GetMessage("PDMP0023"))
                    End If
                End If
            End If
        End If
        Call logEnd(1)
        Exit Sub
err:
        Call log(1, Err.Description)
        ' On error the caller still receives RETURN_VALUE 0, the same value the normal paths
        ' write.
        pOutput.FieldCollection.AddField("RETURN_VALUE", "0")
        Call errorhandler()
        Call logEnd(1)
    End Sub

    Public Sub InventorEvent_BrowserPane_OnActivate(ByRef pInput As CalroTec.CParameterList, ByRef pOutput As CalroTec.CParameterList)

        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub

        Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
        Call log(1, "InventorEvent_BrowserPane_OnActivate Parameters are ", pInput)
        ' Stores the pane context that every later refreshWorkspaceBrowser call in this class
        ' passes on. A command run before any activation uses whatever value was stored earlier.
        AddinContext = pInput
        ' This call passes False, where the command entry points pass True.
        If Not MUtilities.refreshWorkspaceBrowser(AddinContext, False) Then Exit Sub


        Call logEnd(1)
        Exit Sub
err:
        Call log(1, Err.Description)
        Call errorhandler()
        Call logEnd(1)
    End Sub

    Public Sub InventorEvent_NewDocument(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        Try
            Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            Call log(1, "InventorEvent_NewDocument Parameters are ", pInput)

            ' Compared as the string "4098". DocumentChange instead compares a field Value with
            ' the number 4097.
            If pInput.FieldCollection.getItemByName2("EventTimingEnum") = "4098" Then
                ' check active document next to given new document
                Dim activeDoc = pInput.FieldCollection.getItemByName("ModelDoc").Value
                ' Initialization runs only for the handled timing, so other timings cost nothing
                ' beyond logging.
                If Not initApplication() Then
                    ' initialize Application Object
                    Exit Sub
                End If
                If Not initInventorConnector() Then
                    ' initialize Inventor Connector
                    Exit Sub
                End If
                Call log(2, "application and inventor connector were initialized")
                ' The new document is saved only when it is the document Inventor has active.
                ' Equals compares it with the ModelDoc object from the event.
                If inventorConnector.GetActiveDocument IsNot Nothing AndAlso inventorConnector.GetActiveDocument.Equals(activeDoc) Then
                    Call saveNewInventorDocument(pInput)
                Else
                    Call log(2, "rootDoc and given modelDoc are not equal")
                End If
            End If

        Catch ex As Exception
            Call log(1, ex)
            errorhandler(ex)
        Finally
            Call logEnd(1)
        End Try
    End Sub

    ''' <summary>
    ''' Logging only. Finally makes logEnd run even if logging the parameters throws. The handlers
    ''' below follow the same shape.
    ''' </summary>
    Public Sub InventorEvent_CloseDocument(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)

        Try
            Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            Call log(1, "InventorEvent_CloseDocument Parameters are ", pInput)

        Catch ex As Exception
            Call log(1, ex)
            errorhandler(ex)
        Finally
            Call logEnd(1)
        End Try
    End Sub

    Public Sub InventorEvent_SaveDocument(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        Try
            Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            Call log(1, "InventorEvent_SaveDocument Parameters are ", pInput)

        Catch ex As Exception
            Call log(1, ex)
            errorhandler(ex)
        Finally
            Call logEnd(1)
        End Try
    End Sub

    Public Sub InventorEvent_ActivateDocument(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        Try
            Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            Call log(1, "InventorEvent_ActivateDocument Parameters are ", pInput)

        Catch ex As Exception
            Call log(1, ex)
            errorhandler(ex)
        Finally
            Call logEnd(1)
        End Try
    End Sub

    Public Sub InventorEvent_DeactivateDocument(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        Try
            Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            Call log(1, "InventorEvent_DeactivateDocument Parameters are ", pInput)

        Catch ex As Exception
            Call log(1, ex)
            errorhandler(ex)
        Finally
            Call logEnd(1)
        End Try
    End Sub

    Public Sub InventorEvent_NewEditObject(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        Try
            Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            Call log(1, "InventorEvent_NewEditObject Parameters are ", pInput)

        Catch ex As Exception
            Call log(1, ex)
            errorhandler(ex)
        Finally
            Call logEnd(1)
        End Try
    End Sub

    Public Sub InventorEvent_TranslateDocument(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        Try
            Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            Call log(1, "InventorEvent_TranslateDocument Parameters are ", pInput)

        Catch ex As Exception
            Call log(1, ex)
            errorhandler(ex)
        Finally
            Call logEnd(1)
        End Try
    End Sub

    Public Sub InventorEvent_ActiveProjectChange(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        Try
            Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            Call log(1, "InventorEvent_ActiveProjectChange Parameters are ", pInput)

        Catch ex As Exception
            Call log(1, ex)
            errorhandler(ex)
        Finally
            Call logEnd(1)
        End Try
    End Sub

    Public Sub InventorEvent_Ready(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)

        Try
            Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            Call log(1, "InventorEvent_Ready Parameters are ", pInput)

        Catch ex As Exception
            Call log(1, ex)
            errorhandler(ex)
        Finally
            Call logEnd(1)
        End Try
    End Sub

    Public Sub InventorEvent_InitializeDocument(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        Try
            Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            Call log(1, "InventorEvent_InitializeDocument Parameters are ", pInput)

        Catch ex As Exception
            Call log(1, ex)
            errorhandler(ex)
        Finally
            Call logEnd(1)
        End Try
    End Sub

    Public Sub InventorEvent_TerminateDocument(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        Try
            Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            Call log(1, "InventorEvent_TerminateDocument Parameters are ", pInput)

        Catch ex As Exception
            Call log(1, ex)
            errorhandler(ex)
        Finally
            Call logEnd(1)
        End Try
    End Sub

    Public Sub InventorEvent_NewView(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        Try
            Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            Call log(1, "InventorEvent_NewView Parameters are ", pInput)

        Catch ex As Exception
            Call log(1, ex)
            errorhandler(ex)
        Finally
            Call logEnd(1)
        End Try
    End Sub

    Public Sub InventorEvent_DisplayModeChange(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        Try
            Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            Call log(1, "InventorEvent_DisplayModeChange Parameters are ", pInput)

        Catch ex As Exception
            Call log(1, ex)
            errorhandler(ex)
        Finally
            Call logEnd(1)
        End Try
    End Sub

    Public Sub InventorEvent_CloseView(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        Try
            Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            Call log(1, "InventorEvent_CloseView Parameters are ", pInput)

        Catch ex As Exception
            Call log(1, ex)
            errorhandler(ex)
        Finally
            Call logEnd(1)
        End Try
    End Sub

    Public Sub InventorEvent_ActivateView(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        Try
            Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            Call log(1, "InventorEvent_ActivateView Parameters are ", pInput)

        Catch ex As Exception
            Call log(1, ex)
            errorhandler(ex)
        Finally
            Call logEnd(1)
        End Try
    End Sub

    Public Sub InventorEvent_DeactivateView(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        Try
            Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            Call log(1, "InventorEvent_DeactivateView Parameters are ", pInput)

        Catch ex As Exception
            Call log(1, ex)
            errorhandler(ex)
        Finally
            Call logEnd(1)
        End Try
    End Sub

    Public Sub InventorEvent_FileOpenDialog(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        Try
            Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            Call log(1, "InventorEvent_FileOpenDialog Parameters are ", pInput)

        Catch ex As Exception
            Call log(1, ex)
            errorhandler(ex)
        Finally
            Call logEnd(1)
        End Try
    End Sub

    Public Sub InventorEvent_FileInsertDialog(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        Try
            Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            Call log(1, "InventorEvent_FileInsertDialog Parameters are ", pInput)

        Catch ex As Exception
            Call log(1, ex)
            errorhandler(ex)
        Finally
            Call logEnd(1)
        End Try
    End Sub

    Public Sub InventorDocumentEvent_DocumentChangeSelectSet(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        Try
            Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            Call log(1, "InventorDocumentEvent_DocumentChangeSelectSet Parameters are ", pInput)

        Catch ex As Exception
            Call log(1, ex)
            errorhandler(ex)
        Finally
            Call logEnd(1)
        End Try
    End Sub

    ''' <summary>
    ''' Batch conversion driven by a vault command. Each row of the EdmCmdDataCollection table is
    ''' converted to TargetFormat. Whatever the outcome, Finally closes all documents, releases the
    ''' application and ends the first process named Inventor, so an Inventor session the user is
    ''' working in is closed too.
    ''' </summary>
    Public Sub convert(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)

        ' The current handler type is saved here and put back in Finally. Exit Sub inside the Try
        ' still runs Finally, so the forced value 1 does not carry over to later commands from any
        ' path.
        Dim oldHandler As Long = errorHandlerType
        Try
            Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            errorHandlerType = EErrorHandlerType.ENonInteractive ' forced to handle PDM errors
            ' initialize Application Object
            If Not initApplication() Then Exit Sub
            ' initialize Inventor Connector
            If Not initInventorConnector() Then Exit Sub

            Dim targetFormat As String = pInput.FieldCollection.getItemByName2("TargetFormat")
            ' An empty or absent TargetFormat converts nothing, but Finally still closes the
            ' documents and ends Inventor.
            If Not String.IsNullOrEmpty(targetFormat) Then
                ' get the command data collection from edm command
                Dim EdmCmdDataCollectionTable As CalroTec.ITable = pInput.getTable("EdmCmdDataCollection")
                ' Without the table there are no rows, so nothing is converted.
                If EdmCmdDataCollectionTable IsNot Nothing Then
                    For Each fieldCollcetion As CalroTec.IFieldCollection In EdmCmdDataCollectionTable.FieldCollectionTable
                        Dim param As CalroTec.IParameterList = New CalroTec.CParameterList
                        Dim output As CalroTec.IParameterList = New CalroTec.CParameterList
                        ' Each row's field collection becomes the whole parameter list handed to
                        ' the converter.
                        param.FieldCollection = fieldCollcetion
                        Select Case targetFormat
                            Case "PDF"
                                ' A conversion that returns False stops the loop, so rows after it
                                ' in the table are not converted. Finally still runs.
                                If Not convertPDF(param) Then Exit For
                            Case "STEP"
                                If Not convertSTEP(param) Then Exit For
                            Case Else
                                ' Only PDF and STEP are accepted. Any other value aborts the whole
                                ' batch through the Catch, with the PDMP0064 message.
                                Throw New Exception(utilities.GetMessage("PDMP0064"))
                        End Select
                    Next fieldCollcetion
                End If
            End If
        Catch ex As Exception
            errorhandler(ex)
        Finally
            ' Documents are closed first, while the connector is still set up. Only then is the
            ' application released and the process ended.
            inventorConnector.CloseAllDocuments()
            releaseApplication()
            ' Only the first process named Inventor is ended. With two Inventor processes running,
            ' the other one keeps running.
            If Process.GetProcessesByName("Inventor") IsNot Nothing AndAlso Process.GetProcessesByName("Inventor").Length > 0 Then
                log(2, "process 'Inventor' is killed")
                Process.GetProcessesByName("Inventor")(0).Kill()
            End If
            errorHandlerType = oldHandler
            logEnd(1)
        End Try
    End Sub

    Public Sub updatePropertiesCurrent(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub

        ' EdgeBar is read from the AddinContext structure inside pInput, not from the AddinContext
        ' stored by the browser pane event.
        Dim edgeBar As String = pInput.getStructure("AddinContext").FieldCollection.getItemByName2("EdgeBar")
        Dim activeDocument As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
        ' pInput itself becomes the document's parameter list, so the metadata lookup works on the
        ' caller's list rather than on a copy.
        activeDocument.ParameterList = pInput

        If Not GetMetaDataActiveDocument(activeDocument) Then
            Exit Sub
        Else
            ' The grid receives the ModelDispatch value taken from that list after the metadata
            ' was read.
            inventorConnector.GetAddInObject("XPlmInventorAddin.CXPlmAddin.1").SetDataPropertyGrid(activeDocument.ParameterList.FieldCollection.getItemByName("ModelDispatch").Value, edgeBar, activeDocument)
        End If
        Exit Sub
err:
        errorhandler()
    End Sub
    Public Sub updatePropertiesSelected(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub

        ' Here the Inventor model comes from the active document, while the metadata comes from
        ' the selection described in pInput.
        Dim activeDocument = inventorConnector.GetActiveDocument
        Dim edgeBar As String = pInput.getStructure("AddinContext").FieldCollection.getItemByName2("EdgeBar")
        Dim activeXPlmDoc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
        activeXPlmDoc.ParameterList = pInput

        If Not GetMetaDataSelectedDocument(activeXPlmDoc) Then
            Exit Sub
        Else
            inventorConnector.GetAddInObject("XPlmInventorAddin.CXPlmAddin.1").SetDataPropertyGrid(activeDocument, edgeBar, activeXPlmDoc)
        End If


        Exit Sub
err:
        errorhandler()
    End Sub

    ''' <summary>
    ''' Only the application object is set up here. The interface data is written into pOutput by
    ''' MUtilities.
    ''' </summary>
    Public Sub GetGenericPlmInterface(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub

        If Not MUtilities.getGenericPlmInterface(pInput, pOutput) Then Exit Sub

        Exit Sub
err:
        errorhandler()
    End Sub

    Public Sub refreshWorkspaceBrowser(ByRef pInput As CalroTec.IParameterList, ByRef pOutput As CalroTec.IParameterList)
        '*********************************************************************************
        ' Description:	refresh the Workspace Browser
        '
        ' Input Parameters:	none
        '
        ' Returns:	none
        '
        ' History:
        ' Date		Modification
        ' 09.07.2017	Initial version
        '
        '*********************************************************************************
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub
        ' initialize Inventor Connector
        If Not initInventorConnector() Then Exit Sub


        ' refresh Workspace Browser
        If Not MUtilities.refreshWorkspaceBrowser(AddinContext, True) Then Exit Sub

        Exit Sub
err:
        errorhandler()
    End Sub

    ''' <summary>
    ''' Server-side calls take their documents ByVal, unlike the ByRef command entry points. Only
    ''' the application object is set up, not the Inventor connector.
    ''' </summary>
    Public Sub RefGetAll(ByVal pInput As CalroTec.IXPlmDocument, ByVal pOutput As CalroTec.IXPlmDocument)
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub

        ' error handling in the server is already made internal
        Dim oldHandler As Integer = errorHandlerType
        ' Handler type 1 is used while the server call runs, as in convert. oldHandler holds the
        ' value to put back afterwards.
        errorHandlerType = EErrorHandlerType.ENonInteractive ' forced to handle PDM errors

        If Not MSave.RefGetAll(pInput, pOutput) Then
            Exit Sub
        End If
        errorHandlerType = oldHandler
        Exit Sub
err:
        errorhandler()
        errorHandlerType = oldHandler
    End Sub

    Public Sub GetConfigurations(ByVal pInput As CalroTec.IXPlmDocument, ByVal pOutput As CalroTec.IXPlmDocument)
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub

        ' error handling in the server is already made internal
        Dim oldHandler As Integer = errorHandlerType
        errorHandlerType = EErrorHandlerType.ENonInteractive ' forced to handle PDM errors

        If Not MConfiguration.GetConfigurations(pInput, pOutput) Then
            Exit Sub
        End If
        errorHandlerType = oldHandler
        Exit Sub
err:
        errorhandler()
        errorHandlerType = oldHandler
    End Sub

    Public Sub GetRefConfigInfo(ByVal pInput As CalroTec.IXPlmDocument, ByVal pOutput As CalroTec.IXPlmDocument)
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub

        ' error handling in the server is already made internal
        Dim oldHandler As Integer = errorHandlerType
        errorHandlerType = EErrorHandlerType.ENonInteractive ' forced to handle PDM errors

        If Not MSave.GetRefConfigInfo(pInput, pOutput) Then
            Exit Sub
        End If
        errorHandlerType = oldHandler
        Exit Sub
err:
        errorhandler()
        errorHandlerType = oldHandler
    End Sub
    Public Sub GetActiveConfiguration(ByVal pInput As CalroTec.IXPlmDocument, ByVal pOutput As CalroTec.IXPlmDocument)
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub

        ' error handling in the server is already made internal
        Dim oldHandler As Integer = errorHandlerType
        errorHandlerType = EErrorHandlerType.ENonInteractive ' forced to handle PDM errors

        If Not MConfiguration.GetActiveConfiguration(pInput, pOutput) Then
            Exit Sub
        End If
        errorHandlerType = oldHandler
        Exit Sub
err:
        errorhandler()
        errorHandlerType = oldHandler
    End Sub
    Public Sub AttribGet(ByVal pInput As CalroTec.IXPlmDocument, ByVal pOutput As CalroTec.IXPlmDocument)
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub

        ' error handling in the server is already made internal
        Dim oldHandler As Integer = errorHandlerType
        errorHandlerType = EErrorHandlerType.ENonInteractive ' forced to handle PDM errors

        If Not MProperties.AttribGet(pInput, pOutput) Then
            Exit Sub
        End If
        errorHandlerType = oldHandler
        Exit Sub
err:
        errorhandler()
        errorHandlerType = oldHandler
    End Sub
    Public Sub AttribSet(ByVal pInput As CalroTec.IXPlmDocument, ByVal pOutput As CalroTec.IXPlmDocument)
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub

        ' error handling in the server is already made internal
        Dim oldHandler As Integer = errorHandlerType
        errorHandlerType = EErrorHandlerType.ENonInteractive ' forced to handle PDM errors

        If Not MProperties.AttribSet(pInput, pOutput) Then
            Exit Sub
        End If
        errorHandlerType = oldHandler
        Exit Sub
err:
        errorhandler()
        errorHandlerType = oldHandler
    End Sub

    Public Sub RefSetPath(ByVal pInput As CalroTec.IXPlmDocument, ByVal pOutput As CalroTec.IXPlmDocument)
        On Error GoTo err
        ' initialize Application Object
        If Not initApplication() Then Exit Sub

        ' error handling in the server is already made internal
        Dim oldHandler As Integer = errorHandlerType
        errorHandlerType = EErrorHandlerType.ENonInteractive ' forced to handle PDM errors

        If Not MSave.RefSetPath(pInput, pOutput) Then
            Exit Sub
        End If
        errorHandlerType = oldHandler
        Exit Sub
err:
        errorhandler()
        errorHandlerType = oldHandler

    End Sub

End Class
