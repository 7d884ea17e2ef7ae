Imports System.Runtime.InteropServices
Imports CalroTec

''' <summary>
''' The macros that CScriptEngine, the event handler and the user exits call by name: one wrapper
''' per job, each taking the input and output documents and returning True on success.
''' </summary>
<ComVisible(False)>
Public Class CMainModule

    ''' <summary>
    ''' Each wrapper keeps the signature CallByName expects, and its method name is the macro name,
    ''' so renaming one changes what callers must pass.
    ''' </summary>
    Public Function connect(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        ' A False from initApplication ends the job before any work; CScriptEngine.RunMacro2 then
        ' reports it in the output field ErrorMessage.
        If Not initApplication() Then Return False
        ' With no input document or parameter list, the null-conditional chain passes Nothing as
        ' the model name.
        Return MUtilities.connect(pInput?.ParameterList?.FieldCollection.getItemByName2("ModelFullName"))
    End Function

    Public Function disconnect(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        If Not initApplication() Then Return False
        Return MUtilities.disconnect()
    End Function

    ''' <summary>Saves the selected model or work part into the vault and checks it in.</summary>
    Public Function checkin(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        ' Checkin gets no argument, so neither document is passed on to it.
        If Not initApplication() Then Return False
        Return MAccess.Checkin()
    End Function

    ''' <summary>Saves the selected model or work part with its structure into the vault (no check in).</summary>
    Public Function save(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        If Not initApplication() Then Return False
        ' The input is not read: the save starts from an empty model name and no root document.
        Dim modelFullName As String = String.Empty
        Dim root As CXPlmDocument = Nothing
        Return MSave.save(modelFullName, root)
    End Function

    Public Function checkout(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        If Not initApplication() Then Return False
        Return MAccess.Checkout()
    End Function

    Public Function undoCheckout(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        If Not initApplication() Then Return False
        Return MAccess.UndoCheckout()
    End Function

    Public Function changeState(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        If Not initApplication() Then Return False
        ' changeState, the version jobs and the property jobs likewise pass nothing from the
        ' documents to their module functions.
        Return MState.changeState()
    End Function

    Public Function getVersion(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        If Not initApplication() Then Return False
        Return MHistory.getVersion()
    End Function

    Public Function getLatestVersion(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        If Not initApplication() Then Return False
        Return MHistory.getLatestVersion()
    End Function

    Public Function showProperties(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        If Not initApplication() Then Return False
        Return MProperties.showProperties()
    End Function

    Public Function showFileProperties(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        If Not initApplication() Then Return False
        Return MProperties.showFileProperties()
    End Function

    ''' <summary>Opens the file chosen in the vault; the output gets its ModelFullName.</summary>
    Public Function openFile(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        If Not initApplication() Then Return False
        ' A missing field, parameter list or input document gives an empty name instead of
        ' Nothing.
        Dim modelFullName As String = If(pInput?.ParameterList?.FieldCollection.getItemByName2("ModelFullName"), "")
        ' The result is kept so that the output field can be written before it is returned.
        Dim result As Boolean = MLoad.OpenFile(modelFullName)
        ' The name is written back whatever OpenFile returned, and only when the output document
        ' has a parameter list.
        pOutput?.ParameterList?.FieldCollection.AddField("ModelFullName", modelFullName)
        Return result
    End Function

    Public Function openPdmpToolForSearching(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        ' Unlike the other wrappers, this one calls no initApplication first.
        Return MUtilities.openPdmpToolForSearching()
    End Function

    Public Function openPDMPVault(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        If Not initApplication() Then Return False
        Return MUtilities.openPDMPVault()
    End Function

    ''' <summary>Runs the Methods of the event named by the input field EventName.</summary>
    Public Function handleEvent(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        If Not initApplication() Then Return False
        ' Both documents are passed on to MEvent together with the event name.
        Return MEvent.HandleEvent(pInput.ParameterList.FieldCollection.getItemByName2("EventName"), pInput, pOutput)
    End Function

    ''' <summary>Runs the Methods of the user exit named by the input field UserExitName.</summary>
    Public Function handleUserExit(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        If Not initApplication() Then Return False
        Return MEvent.HandleUserExit(pInput.ParameterList.FieldCollection.getItemByName2("UserExitName"), pInput, pOutput)
    End Function

    ''' <summary>Runs the Methods of the debug function named by the input field DebugFunctionName.</summary>
    Public Function handleDebugFunction(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        If Not initApplication() Then Return False
        ' The field names EventName, UserExitName and DebugFunctionName differ per handler, so the
        ' caller must fill the one that matches the macro.
        Return MEvent.HandleDebugFunction(pInput.ParameterList.FieldCollection.getItemByName2("DebugFunctionName"), pInput, pOutput)
    End Function

    Public Function RootParameterListToString(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        If Not initApplication() Then Return False
        ' The debug dumps return True whatever the dump does, so a False result never produces the
        ' ErrorMessage field for them.
        MDebug.RootParameterListToString(pInput, pOutput)
        Return True
    End Function

    Public Function RootParameterListToXmlString(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        If Not initApplication() Then Return False
        MDebug.RootParameterListToXmlString(pInput, pOutput)
        Return True
    End Function

    ''' <summary>
    ''' The spelling Strucutre is part of the macro name that callers pass, so it must stay as it is
    ''' for CallByName to find the method.
    ''' </summary>
    Public Function RootStrucutreParameterListToString(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        If Not initApplication() Then Return False
        MDebug.RootStrucutreParameterListToString(pInput, pOutput)
        Return True
    End Function

    Public Function RootStrucutreParameterListToXMLString(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument) As Boolean
        If Not initApplication() Then Return False
        MDebug.RootStrucutreParameterListToXMLString(pInput, pOutput)
        Return True
    End Function
End Class
