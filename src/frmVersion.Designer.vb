<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmVersion
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblLastVersion = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblLastVersion
        '
        Me.lblLastVersion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblLastVersion.Name = "lblLastVersion"
        Me.lblLastVersion.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'frmVersion
        '
        Me.ClientSize = New System.Drawing.Size(300, 100)
        Me.Controls.Add(Me.lblLastVersion)
        Me.Name = "frmVersion"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Updater"
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents lblLastVersion As System.Windows.Forms.Label
End Class
