''' <summary>
''' The hooks CScriptEngine reaches by name.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class CMainModule

    Public Sub SetArasConnector(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
        MUtilities.SetArasConnector(pInput, pOutput)
    End Sub

End Class
