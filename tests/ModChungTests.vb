Imports CallaRel.ModChung
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Parallel tests are turned off by the assembly attribute above because tests share connect.sys in
''' Bin and the shared duLieuLamViec_.
''' </summary>
Public Class ModChungTests
    <Fact> Sub ConnectSysWrittenByDialogIsReadBack()
        Dim f = Path.GetTempFileName
        IniFile.WriteString("A1", MaHoa("old"), "DB2", f)
        For i = 1 To 5
            IniFile.WriteString("A" & i, MaHoa("v" & i), "DB1", f)
        Next
        IniFile.WriteString("A1", MaHoa("127.0.0.1,1433"), "DB1", f)
        ' The file holds [DB2] and its A1, then [DB1] appended with A1 to A5. Rewriting A1
        ' replaces its line, so the count is 2 + 6 = 8 lines.
        Assert.Equal(8, File.ReadAllLines(f).Length)
        Assert.Equal("127.0.0.1,1433", GiaiMa(IniFile.ReadString("A1", "", "DB1", f)))
        Assert.Equal("v5", GiaiMa(IniFile.ReadString("A5", "", "DB1", f)))
        Assert.Equal("old", GiaiMa(IniFile.ReadString("A1", "", "DB2", f)))
        ' A missing key yields the default "", which GiaiMa must map back to "".
        Assert.Equal("", GiaiMa(IniFile.ReadString("A6", "", "DB1", f)))
    End Sub

    <Fact> Sub VersionListSurvivesJson()
        Dim v As New clsVerInfor
        v.ListFile.Add(New FileInfor("LrMain.exe", "C:\His", "C:\His\ZipTemp\1512261830") With {.Ver = "2.0.0.0"})
        v.ListFile.Add(New FileInfor("lrmessages.dll", "C:\His", "\\srv\his") With {.Ver = "1.2.3.4"})
        Assert.Equal({"LrMain.exe|C:\His|C:\His\ZipTemp\1512261830|2.0.0.0", "lrmessages.dll|C:\His|\\srv\his|1.2.3.4"},
                     JsonConvert(JsonCreate(v)).ListFile.Select(Function(f) String.Join("|", f.Name, f.Path, f.ServerPath, f.Ver)))
    End Sub

    <Fact> Sub GetFileWithoutServerIsLogged()
        Dim log = Path.Combine(Bin, "Log", Now.ToString("ddMMyy"), Now.ToString("HH") & "_SRV_ERR.txt")
        Dim before = If(File.Exists(log), New FileInfo(log).Length, 0)
        ' Port 1 has no listener, and Connect Timeout=2 makes the failure quick. The log under Bin
        ' at Log/ddMMyy/HH_SRV_ERR.txt must then grow.
        Dim c As New clsServerFileTranfer With {.ConnectString = "Data Source=127.0.0.1,1;User ID=sa;Password=x;Connect Timeout=2", .IdMay = "x"}
        Assert.Null(c.GetFile("/his/LrMain.exe.gz", 0, -1))
        Assert.True(New FileInfo(log).Length > before)
    End Sub
End Class
