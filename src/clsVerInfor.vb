''' <summary>
''' Holds a list of FileInfor entries, each with a file's name, local path, server path and version.
''' </summary>
Public Class clsVerInfor
    Public ListFile As New List(Of FileInfor)
End Class
Public Class FileInfor
    Public Name, Path, ServerPath, Ver As String
    Sub New(name As String, path As String, serverPath As String)
        Me.Name = name : Me.Path = path : Me.ServerPath = serverPath
    End Sub
End Class
