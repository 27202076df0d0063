<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmLaucher
    Inherits Form

    Private Sub InitializeComponent()
        Me.lblTitle = New Label()
        Me.lblStatus = New Label()
        Me.lblStatus1 = New Label()
        Me.SuspendLayout()
        Me.lblTitle.Font = New Font("Microsoft Sans Serif", 12.0!, FontStyle.Bold)
        Me.lblTitle.Location = New Point(12, 12)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New Size(460, 30)
        Me.lblTitle.TextAlign = ContentAlignment.MiddleCenter
        Me.lblStatus.Location = New Point(12, 50)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New Size(460, 23)
        Me.lblStatus1.Location = New Point(12, 76)
        Me.lblStatus1.Name = "lblStatus1"
        Me.lblStatus1.Size = New Size(460, 23)
        Me.ClientSize = New Size(484, 111)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.lblStatus1)
        Me.FormBorderStyle = FormBorderStyle.None
        Me.Name = "frmLaucher"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents lblTitle As Label
    Friend WithEvents lblStatus As Label
    Friend WithEvents lblStatus1 As Label
End Class
