Imports CallaRel.ModChung

Module StandIn
    ''' <summary>
    ''' The trailing slash lets callers append file names directly, as in Bin &amp; "SqlServer.exe".
    ''' </summary>
    Public ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory & "/"

    Function FreePort() As Integer
        ' Port 0 makes the system choose a free port, which Stop releases again for the server to
        ' bind.
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
    End Function

    ' connect.sys as frmConfigConnect saves it, naming the stand-in SQL Server at port.
    Sub GhiConnect(dir As String, port As Integer)
        Dim values = {"127.0.0.1," & port, "sa", "x", "his", ""}
        For i = 0 To 4
            IniFile.WriteString("A" & (i + 1), MaHoa(values(i)), "DB1", Path.Combine(dir, "connect.sys"))
        Next
    End Sub
End Module
