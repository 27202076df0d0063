Imports System.Data.SqlClient
''' <summary>
''' Holds a server's address and credentials. Each data method below builds its connection string
''' through GetSqlConn and opens its own connection for that one call, so no connection is held
''' between calls.
''' </summary>
Public Class ConnectData
    Public Property Server As String
    Public Property DataSource As String
    Public Property UserID As String
    Public Property Password As String
    Public Property Server2 As String
    Sub New(server As String, dataSource As String, userID As String, password As String)
        Me.Server = server : Me.DataSource = dataSource : Me.UserID = userID : Me.Password = password
    End Sub
    Public Function GetSqlConn(Optional database As String = "") As String
        Return New SqlConnectionStringBuilder With {.DataSource = Server, .InitialCatalog = If(database = "", DataSource, database), .UserID = UserID, .Password = Password}.ConnectionString
    End Function
    ''' <summary>
    ''' Tries one open against the default database; any exception, such as a refused login or an
    ''' unreachable server, becomes False.
    ''' </summary>
    Public Function CheckConnect() As Boolean
        Try
            Using cn As New SqlConnection(GetSqlConn)
                cn.Open()
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Sub ThucThiSQL(sql As String, database As String)
        Using cn As New SqlConnection(GetSqlConn(database)), cmd As New SqlCommand(sql, cn)
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub
    Public Function LayBangDL(sql As String, database As String, withKey As Boolean) As DataTable
        Using da As New SqlDataAdapter(sql, GetSqlConn(database))
            If withKey Then da.MissingSchemaAction = MissingSchemaAction.AddWithKey
            Return Fill(da)
        End Using
    End Function
    Public Sub CNDLServer(table As DataTable, selectSql As String, database As String)
        ' SqlCommandBuilder derives INSERT, UPDATE and DELETE commands from selectSql, so that
        ' query must name one table and return its key columns for updates and deletes; Update
        ' sends only rows whose RowState shows a change.
        Using da As New SqlDataAdapter(selectSql, GetSqlConn(database)), cb As New SqlCommandBuilder(da)
            da.Update(table)
        End Using
    End Sub
    Public Function StoredToDatatable(procName As String, database As String) As DataTable
        Using da As New SqlDataAdapter(procName, GetSqlConn(database))
            da.SelectCommand.CommandType = CommandType.StoredProcedure
            Return Fill(da)
        End Using
    End Function
    Private Function Fill(da As SqlDataAdapter) As DataTable
        Dim tb As New DataTable
        da.Fill(tb)
        Return tb
    End Function
End Class
