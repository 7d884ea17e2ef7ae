Imports System.Reflection
Imports CalroTec
Imports XPlmInventorConnector
Imports PDMPConnector
Imports Microsoft.Win32

''' <summary>
''' These are the hooks called for vault events. Every body is empty: each returns at once and
''' leaves pOutput unchanged.
''' </summary>
Module MEvent

    ''' <summary>
    ''' This is the mainmodule for handling events 
    ''' </summary>
    Dim m_MainModule As CMainModule = New CMainModule

    ''' <summary>
    ''' This is copied from transactionFile when the module is first used. Reassigning
    ''' transactionFile later does not change this field.
    ''' </summary>
    Dim m_TransactionFile As String = transactionFile

    ''' <summary>
    ''' On Error routes any runtime error in the body to errorhandler. That is the only error path
    ''' these hooks have, and all of them follow the same pattern.
    ''' </summary>
    Public Sub OnPostAdd(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        ' Exit Sub keeps the normal path from falling through into the handler label below.
        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub


    Public Sub OnPreAdd(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnMenu(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnSerialNo(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreLock(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPostLock(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreUnlock(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPostUnlock(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub


    Public Sub OnPreUndoLock(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPostUndoLock(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler

        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreState(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreDelete(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub


    Public Sub OnPostDelete(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreRename(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPostRename(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreShare(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPostShare(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreCopy(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPostCopy(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreMove(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPostMove(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnInstallAddin(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnUninstallAddin(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreGet(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler

        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub


    Public Sub OnPostGet(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler

        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreAddFolder(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler

        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPostAddFolder(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreDeleteFolder(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub


    Public Sub OnPostDeleteFolder(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreRenameFolder(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPostRenameFolder(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreMoveFolder(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPostMoveFolder(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnPreCopyFolder(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub


    Public Sub OnPostCopyFolder(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnCardButton(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub


    Public Sub OnCardInput(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub

    Public Sub OnCardListSrc(pInput As IParameterList, pOutput As IParameterList)
        On Error GoTo ErrorHandler


        Exit Sub

ErrorHandler:
        errorhandler()
    End Sub
End Module
