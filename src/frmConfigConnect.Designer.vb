<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmConfigConnect
    Inherits Form

    Private Sub InitializeComponent()
        Me.lblA1 = New Label()
        Me.txtA1 = New TextBox()
        Me.lblA2 = New Label()
        Me.txtA2 = New TextBox()
        Me.lblA3 = New Label()
        Me.txtA3 = New TextBox()
        Me.lblA4 = New Label()
        Me.txtA4 = New TextBox()
        Me.lblA5 = New Label()
        Me.txtA5 = New TextBox()
        Me.btnLuu = New Button()
        Me.SuspendLayout()
        Me.lblA1.Location = New Point(12, 15)
        Me.lblA1.AutoSize = True
        Me.lblA1.Text = "Server"
        Me.txtA1.Location = New Point(100, 12)
        Me.txtA1.Name = "txtA1"
        Me.txtA1.Size = New Size(220, 20)
        Me.lblA2.Location = New Point(12, 45)
        Me.lblA2.AutoSize = True
        Me.lblA2.Text = "User"
        Me.txtA2.Location = New Point(100, 42)
        Me.txtA2.Name = "txtA2"
        Me.txtA2.Size = New Size(220, 20)
        Me.lblA3.Location = New Point(12, 75)
        Me.lblA3.AutoSize = True
        Me.lblA3.Text = "Password"
        Me.txtA3.Location = New Point(100, 72)
        Me.txtA3.Name = "txtA3"
        Me.txtA3.Size = New Size(220, 20)
        Me.txtA3.UseSystemPasswordChar = True
        Me.lblA4.Location = New Point(12, 105)
        Me.lblA4.AutoSize = True
        Me.lblA4.Text = "Database"
        Me.txtA4.Location = New Point(100, 102)
        Me.txtA4.Name = "txtA4"
        Me.txtA4.Size = New Size(220, 20)
        Me.lblA5.Location = New Point(12, 135)
        Me.lblA5.AutoSize = True
        Me.lblA5.Text = "Server 2"
        Me.txtA5.Location = New Point(100, 132)
        Me.txtA5.Name = "txtA5"
        Me.txtA5.Size = New Size(220, 20)
        Me.btnLuu.Location = New Point(220, 162)
        Me.btnLuu.Name = "btnLuu"
        Me.btnLuu.Size = New Size(100, 25)
        Me.btnLuu.Text = "Lưu"
        Me.AcceptButton = Me.btnLuu
        Me.ClientSize = New Size(334, 199)
        Me.Controls.Add(Me.lblA1)
        Me.Controls.Add(Me.txtA1)
        Me.Controls.Add(Me.lblA2)
        Me.Controls.Add(Me.txtA2)
        Me.Controls.Add(Me.lblA3)
        Me.Controls.Add(Me.txtA3)
        Me.Controls.Add(Me.lblA4)
        Me.Controls.Add(Me.txtA4)
        Me.Controls.Add(Me.lblA5)
        Me.Controls.Add(Me.txtA5)
        Me.Controls.Add(Me.btnLuu)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.Name = "frmConfigConnect"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "Cấu hình kết nối"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents lblA1 As Label
    Friend WithEvents txtA1 As TextBox
    Friend WithEvents lblA2 As Label
    Friend WithEvents txtA2 As TextBox
    Friend WithEvents lblA3 As Label
    Friend WithEvents txtA3 As TextBox
    Friend WithEvents lblA4 As Label
    Friend WithEvents txtA4 As TextBox
    Friend WithEvents lblA5 As Label
    Friend WithEvents txtA5 As TextBox
    Friend WithEvents btnLuu As Button
End Class
