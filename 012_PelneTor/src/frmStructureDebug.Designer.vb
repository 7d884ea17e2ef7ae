<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmStructureDebug
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmStructureDebug))
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.tvStructure = New System.Windows.Forms.TreeView()
        Me.rtbInfos = New System.Windows.Forms.RichTextBox()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.tvStructure)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.rtbInfos)
        Me.SplitContainer1.Size = New System.Drawing.Size(607, 539)
        Me.SplitContainer1.SplitterDistance = 233
        Me.SplitContainer1.SplitterWidth = 3
        Me.SplitContainer1.TabIndex = 0
        '
        'tvStructure
        '
        Me.tvStructure.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvStructure.FullRowSelect = True
        Me.tvStructure.Location = New System.Drawing.Point(0, 0)
        Me.tvStructure.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.tvStructure.Name = "tvStructure"
        Me.tvStructure.Size = New System.Drawing.Size(607, 233)
        Me.tvStructure.TabIndex = 0
        '
        'rtbInfos
        '
        Me.rtbInfos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbInfos.Location = New System.Drawing.Point(0, 0)
        Me.rtbInfos.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.rtbInfos.Name = "rtbInfos"
        Me.rtbInfos.Size = New System.Drawing.Size(607, 303)
        Me.rtbInfos.TabIndex = 0
        Me.rtbInfos.Text = ""
        '
        'frmStructureDebug
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(607, 539)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.Name = "frmStructureDebug"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmStructureDebug"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents tvStructure As TreeView
    Friend WithEvents rtbInfos As RichTextBox
End Class
