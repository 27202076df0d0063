Imports System.IO
Public Class clsIniFile
    Public Function ReadString(key As String, defaultValue As String, section As String, fileName As String) As String
        ' File.ReadAllLines throws when the file is missing, whereas WriteString below creates the
        ' file.
        Dim lines As New List(Of String)(File.ReadAllLines(fileName))
        Dim i = TimKhoa(lines, key, section)
        ' The value is everything after the first "=", trimmed, so "A1 = x=y" gives "x=y".
        Return If(i < 0, defaultValue, lines(i).Substring(lines(i).IndexOf("="c) + 1).Trim)
    End Function
    Public Sub WriteString(key As String, value As String, section As String, fileName As String)
        Dim lines As New List(Of String)
        If File.Exists(fileName) Then lines.AddRange(File.ReadAllLines(fileName))
        Dim i = TimKhoa(lines, key, section)
        If i >= 0 Then
            lines(i) = key & "=" & value
        Else
            ' After the header is appended, i becomes -(Count + 1), so the insert index -i - 1
            ' equals Count: with 3 lines the header makes 4, and the key lands at index 4, last.
            If i = -1 Then lines.Add("[" & section & "]") : i = -lines.Count - 1
            lines.Insert(-i - 1, key & "=" & value)
        End If
        File.WriteAllLines(fileName, lines)
    End Sub
    ' The line of key; else -(the section's end + 1), or -1 without the section.
    Private Function TimKhoa(lines As List(Of String), key As String, section As String) As Integer
        Dim i = lines.FindIndex(Function(l) l.Trim.Equals("[" & section & "]", StringComparison.OrdinalIgnoreCase))
        If i < 0 Then Return -1
        For i = i + 1 To lines.Count - 1
            If lines(i).Trim.StartsWith("[") Then Exit For
            If lines(i).Split("="c)(0).Trim.Equals(key, StringComparison.OrdinalIgnoreCase) AndAlso lines(i).Contains("=") Then Return i
        Next
        ' A finished For leaves i at lines.Count, and an early Exit leaves it at the next header.
        ' With the section at 0, the next header at 3 and no key, this returns -4, so the key is
        ' inserted at 3.
        Return -i - 1
    End Function
End Class
