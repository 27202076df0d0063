Imports System.Data.SqlClient
Public Class clsServerFileTranfer
    ''' <summary>
    ''' Both fields must be set before GetFile; IdMay is sent as the connection's workstation ID.
    ''' </summary>
    Public ConnectString, IdMay As String
    Private Const DocFile = "Declare @sql nvarchar(max) = N'Select Substring(BulkColumn, @offset + 1, Case When @count < 0 Then DataLength(BulkColumn) Else @count End) From OpenRowset(Bulk ''' + Replace(@path, '''', '''''') + ''', Single_Blob) As f'; " &
        "Exec sp_executesql @sql, N'@offset bigint, @count bigint', @offset, @count"
    Public Function GetFile(serverPath As String, offset As Long, count As Long) As Byte()
        Try
            Using cn As New SqlConnection(New SqlConnectionStringBuilder(ConnectString) With {.WorkstationID = IdMay}.ConnectionString), cmd As New SqlCommand(DocFile, cn)
                cmd.Parameters.AddWithValue("@path", serverPath)
                cmd.Parameters.AddWithValue("@offset", offset)
                cmd.Parameters.AddWithValue("@count", count)
                cn.Open()
                Return cmd.ExecuteScalar()
            End Using
        Catch ex As Exception
            ' Any failure is logged and Nothing is returned, so callers must check for Nothing.
            SaveLog(ex.Message)
            Return Nothing
        End Try
    End Function
End Class
