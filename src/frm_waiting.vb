<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frm_waiting
    Inherits Form

    ''' <summary>
    ''' Created only in InitializeComponent and docked to fill the fixed 260x80 dialog.
    ''' </summary>
    Friend WithEvents Label1 As Label

    Private Sub InitializeComponent()
        Me.Label1 = New Label()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Dock = DockStyle.Fill
        Me.Label1.Text = "Please wait..."
        Me.Label1.TextAlign = ContentAlignment.MiddleCenter
        '
        'frm_waiting
        '
        Me.ClientSize = New Size(260, 80)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "maxmail"
        Me.ResumeLayout(False)
    End Sub
End Class
