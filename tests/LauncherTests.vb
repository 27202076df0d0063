Imports CallaRel.ModChung
Imports System.Threading

' The built launcher run as a user runs it, each folder a machine; first the server folder publishes.
Public Class LauncherTests
    Implements IDisposable
    ''' <summary>
    ''' Each test instance starts its own SqlServer module under mono on a free port.
    ''' </summary>
    ReadOnly port As Integer = FreePort(), sql As Process = Process.Start("mono", Bin & "SqlServer.exe " & port), srv As String

    Sub New()
        Thread.Sleep(1000)
        ' Arguments pair a file in Bin with its name in the folder: LrMain.exe comes from v2,
        ' while lrmessages.dll and LrReport.dll are copies of v1/LrMain.exe.
        srv = ThuMuc("CallaRel.exe", "CallaRel.exe", "v2/LrMain.exe", "LrMain.exe", "v1/LrMain.exe", "lrmessages.dll", "v1/LrMain.exe", "LrReport.dll")
        GhiConnect(srv, port)
        Chay(srv, "exec mono CallaRel.exe")
    End Sub

    ''' <summary>
    ''' Stops the server process and any LrMain.exe still running.
    ''' </summary>
    Sub Dispose() Implements IDisposable.Dispose
        sql.Kill()
        Chay(Bin, "taskkill /F /IM LrMain.exe")
    End Sub

    <Fact> Sub ServerPublishesAndStartsLrMain()
        ' ZipTemp must hold exactly one folder. Each .exe and .dll in the server folder must have
        ' a .gz there that unzips to the same bytes.
        Dim zip = Directory.GetDirectories(srv & "/ZipTemp").Single
        For Each f In Directory.GetFiles(srv).Where(Function(x) x.EndsWith(".exe") OrElse x.EndsWith(".dll"))
            UnZip1File(zip & "/" & Path.GetFileName(f) & ".gz", zip & "/out")
            Assert.Equal(File.ReadAllBytes(f), File.ReadAllBytes(zip & "/out"))
        Next
        Dim row = New CallaRel.ConnectData("127.0.0.1," & port, "his", "sa", "x").LayBangDL("Select * From tbl_his_ver", "", False).Rows(0)
        Assert.Equal("VerInfor", row("mKey"))
        ' Ordinal sort puts uppercase first, so "LrReport.dll" comes before "lrmessages.dll".
        Assert.Equal({"CallaRel.exe 1.0.0.0", "LrMain.exe 2.0.0.0", "LrReport.dll 1.0.0.0", "lrmessages.dll 1.0.0.0"},
                     JsonConvert(row("mValue")).ListFile.Select(Function(f) f.Name & " " & f.Ver).OrderBy(Function(s) s, StringComparer.Ordinal))
        ' Exact equality means LrMain was started once, as version 2.
        Assert.True(SpinWait.SpinUntil(Function() File.Exists(srv & "/LrMain.log") AndAlso File.ReadAllText(srv & "/LrMain.log") = "LrMain 2.0.0.0 started" & vbLf, 10000))
    End Sub

    <Fact> Sub ClientStopsLrMainAndUpdatesIt()
        ' The client gets the v1 LrMain and a copy of CallaRel.exe named lrmessages.dll, so both
        ' differ from the server's files.
        Dim cli = ThuMuc("CallaRel.exe", "CallaRel.exe", "v1/LrMain.exe", "LrMain.exe", "CallaRel.exe", "lrmessages.dll")
        GhiConnect(cli, port)
        ' With the server's LrReport.dll.gz removed, the last assertion expects that name in the
        ' client's SRV_ERR log.
        File.Delete(Directory.GetFiles(srv, "LrReport.dll.gz", SearchOption.AllDirectories).Single)
        Dim old = Chay(cli, "exec mono LrMain.exe", False)
        Assert.True(SpinWait.SpinUntil(Function() File.Exists(cli & "/LrMain.log"), 10000))
        ' unshare -u gives the process its own host name, client, so the SqlServer module's
        ' IsMayChu returns no row for it.
        Chay(cli, "unshare -u sh -c 'hostname client && exec mono CallaRel.exe'")
        Assert.True(old.HasExited)
        Assert.True(SpinWait.SpinUntil(Function() File.ReadAllText(cli & "/LrMain.log").Contains("LrMain 2.0.0.0 started"), 10000))
        Assert.Equal(File.ReadAllBytes(srv & "/lrmessages.dll"), File.ReadAllBytes(cli & "/lrmessages.dll"))
        Assert.Contains("LrReport.dll.gz", File.ReadAllText(Directory.GetFiles(cli & "/Log", "*_SRV_ERR.txt", SearchOption.AllDirectories).Single))
    End Sub

    Shared Function ThuMuc(ParamArray files As String()) As String
        Dim d = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Path.GetRandomFileName)).FullName
        For i = 0 To files.Length - 1 Step 2
            File.Copy(Bin & files(i), Path.Combine(d, files(i + 1)))
        Next
        Return d
    End Function

    ''' <summary>
    ''' The command is wrapped in double quotes for sh -c, so it must not contain any.
    ''' MONO_IOMAP=all lets mono accept Windows-style paths, and the stubs folder goes first on
    ''' PATH.
    ''' </summary>
    Shared Function Chay(dir As String, command As String, Optional wait As Boolean = True) As Process
        Dim si As New ProcessStartInfo("sh", "-c """ & command & """") With {.WorkingDirectory = dir, .UseShellExecute = False}
        si.EnvironmentVariables("MONO_IOMAP") = "all"
        si.EnvironmentVariables("PATH") = Path.GetFullPath(Bin & "../../../../stubs") & ":" & si.EnvironmentVariables("PATH")
        Chay = Process.Start(si)
        If wait Then Assert.True(Chay.WaitForExit(60000))
    End Function
End Class
