Imports CalroTec
Imports System.Runtime.InteropServices

''' <summary>
''' The five file-format jobs: each runs its module function and hands the module's result to
''' pOutput (the attribute document as its child, or the reference documents as its children).
''' </summary>
<ComVisible(False)>
Public Class CMainModule

    Public Function AttribGet(ByRef pInput As IXPlmDocument, ByRef pOutput As IXPlmDocument) As Boolean
        MAttributes.m_Document = Nothing
        If Not MAttributes.AttribGet(pInput) Then Return False
        pOutput.Children = New CXPlmDocumentCollection
        If MAttributes.m_Document IsNot Nothing Then pOutput.Children.Add(MAttributes.m_Document)
        Return True
    End Function

    Public Function AttribSet(ByRef pInput As IXPlmDocument, ByRef pOutput As IXPlmDocument) As Boolean
        Return MAttributes.AttribSet(pInput)
    End Function

    Public Function RefGetAll(ByRef pInput As IXPlmDocument, ByRef pOutput As IXPlmDocument) As Boolean
        If Not MSave.RefGetAll(pInput) Then Return False
        pOutput.Children = MSave.m_RootCollection
        Return True
    End Function

    Public Function RefSetPath(ByRef pInput As IXPlmDocument, ByRef pOutput As IXPlmDocument) As Boolean
        Return MSave.RefSetPath(pInput)
    End Function

    Public Function GetRefConfigInfo(ByRef pInput As IXPlmDocument, ByRef pOutput As IXPlmDocument) As Boolean
        If Not MSave.GetRefConfigInfo(pInput) Then Return False
        pOutput.Children = MSave.m_RootCollection
        Return True
    End Function

End Class
