''' <summary>
''' Debug view of one text (a parameter list as text or XML). ShowDebugForm shows one shared
''' window, as a dialog when modal is True or no message loop runs (a start outside the CAD host),
''' else as a plain window.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class frmDebug
    Inherits System.Windows.Forms.Form

    Private Shared instance As frmDebug
    Friend WithEvents txtInfo As System.Windows.Forms.TextBox

    Public Sub New()
        txtInfo = New System.Windows.Forms.TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both,
                                                         .WordWrap = False, .Dock = DockStyle.Fill, .Name = "txtInfo"}
        Controls.Add(txtInfo)
        ClientSize = New System.Drawing.Size(607, 539)
        Name = "frmDebug"
        Text = "frmDebug"
        StartPosition = FormStartPosition.CenterParent
    End Sub

    Public Shared Sub ShowDebugForm(ByVal text As String, ByVal modal As Boolean)
        If instance Is Nothing OrElse instance.IsDisposed Then instance = New frmDebug
        instance.txtInfo.Text = If(text, "").Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
        If modal OrElse Not Application.MessageLoop Then
            instance.ShowDialog()
        Else
            instance.Show()
            instance.BringToFront()
        End If
    End Sub
End Class
