Imports CalroTec
Imports System.Runtime.InteropServices
Imports AlnoDor.MUtilities
Imports AlnoDor.MGlobal

<ComClass()> _
Public Class CAlnoDor

    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.
    Public Sub Destroy()

    End Sub

    ''' <summary>
    ''' Every instance runs initApplication. The shared Application is created only once, but
    ''' logging settings are re-read each time.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        initApplication()

    End Sub

#Region "ITestFunktion Member"

    ''' <summary>
    ''' Does nothing unless NXTraverseWithExternalReferences equals "true" in any letter case. Rows
    ''' are appended to the caller's table, and one shared handler serves all instances.
    ''' </summary>
    Public Sub GetWaveReferences(ByVal modelname As String, ByRef table As CFieldCollectionTable)

        If WaveHandler Is Nothing Then
            WaveHandler = New CNXWaveHandler
        End If

        Dim doGetExtRefs As Boolean
        If Not (Application.GetProperty("NXTraverseWithExternalReferences") Is Nothing) Then
            Select Case Application.GetProperty("NXTraverseWithExternalReferences").ToLower
                Case "true"
                    doGetExtRefs = True
            End Select
        End If

        If doGetExtRefs Then
            WaveHandler.readWaveReferences(modelname, table)
        End If

    End Sub
#End Region

End Class
