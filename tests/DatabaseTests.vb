Imports CallaRel.ModChung

Public Class DatabaseTests
    Shared ReadOnly Port As Integer = FreePort()

    ''' <summary>
    ''' Runs once per class. The SqlServer module listens on Port on a background thread for the
    ''' rest of the run, and the 500 ms sleep gives it time to start listening.
    ''' </summary>
    Shared Sub New()
        Call New Threading.Thread(Sub() SqlServer.SqlServer.Main({Port})) With {.IsBackground = True}.Start()
        Threading.Thread.Sleep(500)
    End Sub

    ''' <summary>
    ''' xUnit builds a new instance per test, so each test rewrites connect.sys in Bin and reruns
    ''' both setup steps against tables the server keeps in memory.
    ''' </summary>
    Sub New()
        GhiConnect(Bin, Port)
        KhoiTaoDuLieu()
        CapNhatCauTruc()
    End Sub

    <Fact> Sub KhoiTaoDuLieuConnectsWithConnectSys()
        Assert.Equal("127.0.0.1," & Port, duLieuLamViec_.Server)
        Assert.Equal("his", duLieuLamViec_.DataSource)
        Assert.Equal(duLieuLamViec_.GetSqlConn, clsFileServer.ConnectString)
        Assert.Equal(Environment.MachineName, clsFileServer.IdMay)
    End Sub

    ''' <summary>
    ''' Port 1 has no listener, so KhoiTaoDuLieu is expected to show a form within 30 s; it runs on
    ''' another thread because the form blocks.
    ''' </summary>
    <Fact> Sub WrongConnectSysAsksAgain()
        GhiConnect(Bin, 1)
        Call New Threading.Thread(AddressOf KhoiTaoDuLieu) With {.IsBackground = True}.Start()
        Assert.True(Threading.SpinWait.SpinUntil(Function() Windows.Forms.Application.OpenForms.Count > 0, 30000))
    End Sub

    <Fact> Sub CapNhatCauTrucAgainKeepsTable()
        CapNhatCauTruc()
        Dim tb = duLieuLamViec_.LayBangDL("Select * From tbl_his_ver", "", False)
        Assert.Equal({"mKey", "mValue"}, tb.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
    End Sub

    <Fact> Sub ThisMachineIsTheServer()
        Assert.True(IsMayChu())
    End Sub

    ''' <summary>
    ''' Whichever pass finds no row inserts it, and the next pass updates it. The 60 entries make
    ''' the stored JSON long, and entry 59 is the last.
    ''' </summary>
    <Fact> Sub VerInforRowIsInsertedThenUpdated()
        For Each ver In {"1.0.0.0", "2.0.0.0"}
            Dim tb = duLieuLamViec_.LayBangDL("Select Top 1 * From tbl_his_ver", "", False), v As New clsVerInfor
            For i = 1 To 60
                v.ListFile.Add(New FileInfor("Lr" & i & ".dll", "C:\His", "C:\His\ZipTemp\1512261830") With {.Ver = ver})
            Next
            If tb.Rows.Count = 0 Then tb.Rows.Add(tb.NewRow) : tb.Rows(0)("mKey") = "VerInfor"
            tb.Rows(0)("mValue") = JsonCreate(v)
            duLieuLamViec_.CNDLServer(tb, "Select * From tbl_his_ver", "")
            tb = duLieuLamViec_.LayBangDL("Select * From tbl_his_ver", "", False)
            Assert.Equal(1, tb.Rows.Count)
            Assert.Equal(ver, JsonConvert(tb.Rows(0)("mValue")).ListFile(59).Ver)
        Next
    End Sub

    <Fact> Sub GetFileReadsTheServersFile()
        ' Bytes run i Mod 251, so offset 5000 with count 3 must give 231, 232 and 233 (5000 - 19 *
        ' 251 = 231).
        Dim f = Path.GetTempFileName, b = Enumerable.Range(0, 10000).Select(Function(i) CByte(i Mod 251)).ToArray
        File.WriteAllBytes(f, b)
        Assert.Equal(b, clsFileServer.GetFile(f, 0, -1))
        Assert.Equal(b.Skip(5000).Take(3), clsFileServer.GetFile(f, 5000, 3))
    End Sub

    <Fact> Sub UnknownStatementFails()
        ' Drop Table fits none of the SqlServer module's patterns, so its error reaches SqlClient
        ' as a SqlException.
        Assert.Throws(Of SqlClient.SqlException)(Sub() duLieuLamViec_.ThucThiSQL("Drop Table tbl_his_ver", ""))
    End Sub
End Class
