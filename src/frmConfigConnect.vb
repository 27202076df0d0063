''' <summary>
''' Applies the five text boxes to the shared duLieuLamViec_ and tests the connection. Only if it
''' opens are the values saved through MaHoa as A1 to A5 in section DB1 of connect.sys beside the
''' program, and then the form closes.
''' </summary>
Public Class frmConfigConnect
    Private Sub btnLuu_Click(sender As Object, e As EventArgs) Handles btnLuu.Click
        With duLieuLamViec_
            .Server = txtA1.Text : .UserID = txtA2.Text : .Password = txtA3.Text : .DataSource = txtA4.Text : .Server2 = txtA5.Text
            If Not .CheckConnect Then MsgBox("Không kết nối được máy chủ " & .Server, MsgBoxStyle.Exclamation) : Return
        End With
        Dim fields = {txtA1, txtA2, txtA3, txtA4, txtA5}
        For i = 0 To 4
            IniFile.WriteString("A" & (i + 1), MaHoa(fields(i).Text), "DB1", IO.Path.Combine(My.Application.Info.DirectoryPath, "connect.sys"))
        Next
        Close()
    End Sub
End Class
