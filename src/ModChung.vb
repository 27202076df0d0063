Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression
Module ModChung
    Public clsFileServer As New clsServerFileTranfer
    Public Build As String = ""
    ''' <summary>
    ''' Order matters: KhoiTaoDuLieu must set the connection first, because CapNhatCauTruc and
    ''' CheckBanMoi both query the database, and CheckBanMoi ends the process with End.
    ''' </summary>
    Sub Main()
        KhoiTaoDuLieu()
        CapNhatCauTruc()
        CheckBanMoi()
    End Sub
    Private Function ChuanVerSoSanh(s As String) As String
        Dim arr As String() = s.Split("."c)
        Return String.Format("{0:000000}.{1:000000}.{2:000000}.{3:000000}", CInt(arr(0)), CInt(arr(1)), CInt(arr(2)), CInt(arr(3)))

    End Function
    ''' <summary>
    ''' Accepts only a bare file name: empty names, names with invalid characters, "." and "..", and
    ''' anything that Path.GetFileName would shorten (any directory part) are rejected.
    ''' </summary>
    Private Function LaTenFileHopLe(name As String) As Boolean
        If String.IsNullOrEmpty(name) Then Return False
        If name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Return False
        If name = "." OrElse name = ".." Then Return False
        Return Path.GetFileName(name) = name
    End Function
    ''' <summary>
    ''' The existence check makes this safe to run on every start; the table holds key/value rows,
    ''' and only the "VerInfor" row is used below.
    ''' </summary>
    Sub CapNhatCauTruc()
        Dim sql = <SQL>
                If Object_ID('tbl_his_ver') Is Null
                Begin
                    Create Table tbl_his_ver
                    (
                        mKey nVarchar(250) Not Null Primary Key,
                        mValue nVarchar(Max)
                    )
                End
                              </SQL>
        duLieuLamViec_.ThucThiSQL(sql.Value, "")
    End Sub
    ''' <summary>
    ''' On the machine that IsMayChu reports as the server, this publishes the current file versions
    ''' and gzipped copies; on any other machine it downloads what differs. Both paths end by
    ''' starting the main executable and terminating this process.
    ''' </summary>
    Sub CheckBanMoi()

        Dim verServer As New clsVerInfor
        Dim folderLr = My.Application.Info.DirectoryPath
        ' The subfolder is named by time to the minute (ddMMyyHHmm), so two runs within the same
        ' minute share and overwrite one folder.
        Dim folderSave As String = String.Format(My.Application.Info.DirectoryPath & "\ZipTemp\{0:ddMMyyHHmm}", DateTime.Now)
        ' Only the first row is read; the stored version list lives in its mValue column as the
        ' text JsonCreate produces.
        Dim tb As DataTable = duLieuLamViec_.LayBangDL("Select Top 1 * From tbl_his_ver", "", False)

        If IsMayChu() Then
            ShowStatus("Kiểm tra phiên bản ...")
            If tb.Rows.Count > 0 Then
                verServer = JsonConvert(tb.Rows(0)("mValue").ToString)
            End If
            ShowStatus("Đọc thông tin ...")
            Dim verLocal As New clsVerInfor
            For Each f In Directory.GetFiles(My.Application.Info.DirectoryPath)

                Dim fi As New FileInfo(f)
                If fi.Extension = ".dll" OrElse fi.Extension = ".exe" Then
                    Try
                        Dim a As New FileInfor(fi.Name, fi.Directory.FullName, folderSave)
                        ' GetAssemblyName throws for a file that is not a managed assembly; the
                        ' empty Catch skips such files, so they never enter the version list.
                        a.Ver = System.Reflection.AssemblyName.GetAssemblyName(f).Version.ToString
                        verLocal.ListFile.Add(a)
                    Catch ex As Exception

                    End Try
                End If
            Next
            Dim isNewVer As Boolean = False
            For Each fL In verLocal.ListFile
                Dim fS = verServer.ListFile.Where(Function(p) p.Name = fL.Name).FirstOrDefault
                Dim _VerL = ChuanVerSoSanh(fL.Ver)
                Dim _VerS = If(fS Is Nothing, ChuanVerSoSanh("0.0.0.0"), ChuanVerSoSanh(fS.Ver))
                If fS Is Nothing OrElse _VerS <> _VerL Then
                    isNewVer = True : Exit For
                End If
            Next
            If isNewVer Then
                ' In a single-line If, both statements after Then run only when the table is
                ' empty, so the key is written only for a new row.
                If tb.Rows.Count = 0 Then tb.Rows.Add(tb.NewRow) : tb.Rows(0)("mKey") = "VerInfor"
                tb.Rows(0)("mValue") = JsonCreate(verLocal)
                ' The whole list is replaced on change, and every listed file is re-compressed,
                ' not only those that differ.
                duLieuLamViec_.CNDLServer(tb, "Select * From tbl_his_ver", "")

                If Not IO.Directory.Exists(folderSave) Then IO.Directory.CreateDirectory(folderSave)
                For Each fL In verLocal.ListFile
                    ShowStatus("Nén file " & fL.Name & " ...")
                    Zip1File(fL.Path & "\" & fL.Name, folderSave & "\" & fL.Name & ".gz")
                Next
            End If

        Else
            ShowStatus("Thoát phần mềm đang chạy ...")
            ' Force-kills the running main executable three times, one second apart, so its files
            ' are no longer in use when they are overwritten below.
            Shell("taskkill /F /IM LrMain.exe", AppWinStyle.Hide)
            Threading.Thread.Sleep(1000)
            Shell("taskkill /F /IM LrMain.exe", AppWinStyle.Hide)
            Threading.Thread.Sleep(1000)
            Shell("taskkill /F /IM LrMain.exe", AppWinStyle.Hide)
            Threading.Thread.Sleep(1000)

            ShowStatus("Lấy thông tin phiên bản ...")
            If tb.Rows.Count > 0 Then
                verServer = JsonConvert(tb.Rows(0)("mValue").ToString)
            End If
            ShowStatus("Đọc thông tin ...")
            Dim verLocal As New clsVerInfor
            For Each f In Directory.GetFiles(My.Application.Info.DirectoryPath)

                Dim fi As New FileInfo(f)
                If fi.Extension = ".dll" OrElse fi.Extension = ".exe" Then
                    Try
                        Dim a As New FileInfor(fi.Name, fi.Directory.FullName, folderSave)
                        a.Ver = System.Reflection.AssemblyName.GetAssemblyName(f).Version.ToString
                        verLocal.ListFile.Add(a)
                    Catch ex As Exception

                    End Try
                End If
            Next

            Dim isUpdate As Boolean = False
            ' A file is fetched when it is missing locally or its padded version string differs in
            ' either direction, so a server copy older than the local one still replaces it.
            For Each fS In verServer.ListFile
                ' Names are validated before being joined to local paths, so a stored entry cannot
                ' point outside the program folder.
                If Not LaTenFileHopLe(fS.Name) Then
                    Continue For
                End If
                ' Like with "*name*" on lower-cased text is a case-insensitive substring test;
                ' these two executables are never downloaded by either loop.
                If fS.Name.ToLower Like "*BVST6.exe*".ToLower Then
                    Continue For
                End If
                If fS.Name.ToLower Like "*Norrodor-His.exe*".ToLower Then
                    Continue For
                End If

                Dim fL = verLocal.ListFile.Where(Function(p) p.Name = fS.Name).FirstOrDefault
                Dim _VerS = ChuanVerSoSanh(fS.Ver)
                Dim _VerL = If(fL Is Nothing, ChuanVerSoSanh("0.0.0.0"), ChuanVerSoSanh(fL.Ver))
                If fL Is Nothing OrElse _VerS <> _VerL Then
                    ShowStatus("Download file " & fS.Name & " từ máy chủ ...")
                    If Not IO.Directory.Exists(folderSave) Then IO.Directory.CreateDirectory(folderSave)
                    Dim pathFL As String = folderLr & "\" & fS.Name
                    Dim pathZip As String = folderSave & "\" & fS.Name & ".gz"
                    Dim serverPath As String = fS.ServerPath & "\" & fS.Name & ".gz"


                    ' When GetFile returns Nothing the local file is left as it is, yet the entry
                    ' still counts as updated.
                    Dim fileZip As Byte() = clsFileServer.GetFile(serverPath, 0, -1)

                    If fileZip IsNot Nothing Then
                        File.WriteAllBytes(pathZip, fileZip)
                        If File.Exists(pathZip) Then
                            UnZip1File(pathZip, pathFL)
                        End If
                    End If
                    isUpdate = True
                End If
            Next
            ' Second pass with the same filters: the four DLL names in the condition below are
            ' downloaded again whatever their version, even if the first loop already fetched
            ' them.
            For Each fS In verServer.ListFile
                If Not LaTenFileHopLe(fS.Name) Then
                    Continue For
                End If
                If fS.Name.ToLower Like "*BVST6.exe*".ToLower Then
                    Continue For
                End If
                If fS.Name.ToLower Like "*Norrodor-His.exe*".ToLower Then
                    Continue For
                End If


                Dim fL = verLocal.ListFile.Where(Function(p) p.Name = fS.Name).FirstOrDefault
                ' The Not(... AndAlso ...) part is true when the name equals one of the first
                ' three DLLs; together with the OrElse, the branch runs for exactly those four
                ' names.
                If Not (fS.Name.ToLower <> "lrstructures.dll" AndAlso fS.Name.ToLower <> "lrmessages.dll" AndAlso fS.Name.ToLower <> "LrThietLap.dll".ToLower) OrElse fS.Name.ToLower = "LrBilingual.dll".ToLower Then
                    ShowStatus("Download file " & fS.Name & " từ máy chủ ...")
                    If Not IO.Directory.Exists(folderSave) Then IO.Directory.CreateDirectory(folderSave)
                    Dim pathFL As String = folderLr & "\" & fS.Name
                    Dim pathZip As String = folderSave & "\" & fS.Name & ".gz"
                    Dim serverPath As String = fS.ServerPath & "\" & fS.Name & ".gz"


                    Dim fileZip As Byte() = clsFileServer.GetFile(serverPath, 0, -1)

                    If fileZip IsNot Nothing Then
                        File.WriteAllBytes(pathZip, fileZip)
                        If File.Exists(pathZip) Then
                            UnZip1File(pathZip, pathFL)
                        End If
                    End If
                    isUpdate = True
                End If
            Next

        End If
        ShowStatus("Khởi động chương trình ...")
        Threading.Thread.Sleep(1000)
        ' Runs after either branch; End then stops this process at once, so nothing after Main
        ' runs.
        Process.Start(folderLr & "\LrMain.exe")
        End

    End Sub
    ''' <summary>
    ''' A name without any slash is taken relative to the program folder; with no destination the
    ''' output is the source path plus ".gz".
    ''' </summary>
    Sub Zip1File(_sPathFile As String, Optional _sDesFile As String = "")
        If Not (_sPathFile.Contains("\") OrElse _sPathFile.Contains("/")) Then
            _sPathFile = My.Application.Info.DirectoryPath & "\" & _sPathFile
        End If

        ' Copies through a 2048-byte buffer until Read returns 0, which marks the end of the
        ' source.
        Dim fs As FileStream = File.OpenRead(_sPathFile)
        If String.IsNullOrEmpty(_sDesFile) Then _sDesFile = _sPathFile & ".gz"
        Dim fd As FileStream = File.Create(_sDesFile)
        Dim gs As New GZipStream(fd, CompressionMode.Compress)

        Dim byt(2047) As Byte
        Try
            Dim read As Integer = fs.Read(byt, 0, byt.Length)
            While read <> 0
                gs.Write(byt, 0, read)
                read = fs.Read(byt, 0, byt.Length)
            End While
        Finally
            fs.Close()
            ' The gzip stream is closed before the file under it so its final block and footer are
            ' written first.
            gs.Close()
            fd.Close()
        End Try
    End Sub
    ''' <summary>
    ''' File.Create truncates an existing destination, so an installed file is replaced in place by
    ''' the decompressed bytes.
    ''' </summary>
    Sub UnZip1File(_sPathFile As String, _sDesFile As String)
        If Not (_sPathFile.Contains("\") OrElse _sPathFile.Contains("/")) Then
            _sPathFile = My.Application.Info.DirectoryPath & "\" & _sPathFile
        End If

        Dim fs As FileStream = File.OpenRead(_sPathFile)
        Dim fd As FileStream = File.Create(_sDesFile)
        Dim gs As New GZipStream(fs, CompressionMode.Decompress)

        Try
            ' Decompresses one byte at a time; ReadByte returns -1 at the end of the compressed
            ' data.
            Dim read As Integer = gs.ReadByte
            While read <> -1
                fd.WriteByte(CByte(read))
                read = gs.ReadByte
            End While
        Finally
            gs.Close()
            fs.Close()
            fd.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Reuses the open launcher form or creates one; the explicit Refresh calls repaint at once
    ''' because the caller keeps working on the same thread without returning to the message loop.
    ''' </summary>
    Sub ShowStatus(Content As String, Optional Title As String = "PHẦN MỀM QUẢN LÝ BỆNH VIỆN", Optional Status As String = "")

        Dim f As frmLaucher = My.Application.OpenForms("frmLaucher") : If f Is Nothing Then f = New frmLaucher
        f.lblTitle.Text = Title : f.lblStatus.Text = Content : f.lblStatus1.Text = Status
        f.lblTitle.Refresh() : f.lblStatus.Refresh() : f.lblStatus1.Refresh()
        f.Show() : f.Refresh()
    End Sub
    Sub SaveLog(Content As String)
        ' One folder per day and one file per hour; text is appended as given, with no newline
        ' added.
        Dim dirLog As String = My.Application.Info.DirectoryPath & "/Log/" & Now.ToString("ddMMyy")
        If Not IO.Directory.Exists(dirLog) Then IO.Directory.CreateDirectory(dirLog)
        IO.File.AppendAllText(dirLog & "\" & Now.ToString("HH") & "_SRV_ERR.txt", Content)
    End Sub

    ''' <summary>
    ''' Cache for IsMayChu: -1 means not yet asked, 0 means not the server, 1 means server.
    ''' </summary>
    Private _IsServer As Integer = -1
    Public Function IsMayChu() As Boolean
        ' A cached 0 converts to False and 1 to True, so the stored procedure is called at most
        ' once per run.
        If _IsServer > -1 Then Return _IsServer
        Try
            Dim tb As DataTable = duLieuLamViec_.StoredToDatatable("sp_ismaychu", "")
            ' In VB True converts to -1, so multiplying by -1 stores 1 when rows exist and 0
            ' otherwise.
            _IsServer = (tb.Rows.Count > 0) * -1
            Return tb.Rows.Count > 0
        Catch ex As Exception
            ' A failing call is cached as "not server", so this machine then takes the client
            ' path.
            _IsServer = 0
            Return False
        End Try

    End Function

    Public Function JsonCreate(o As clsVerInfor) As String
        Dim s As String = "{""ListFile"":["
        Dim tg As String = ""
        For Each a In o.ListFile
            tg += If(String.IsNullOrEmpty(tg), "", ",") & "{"
            Dim tg1 As String = ""
            For Each b In a.GetType.GetFields
                Dim _v = b.GetValue(a)
                tg1 += If(String.IsNullOrEmpty(tg1), "", ",") & """" & b.Name & """:""" & _v.ToString.Replace("\", "\\") & """"
            Next
            tg += tg1 & "}"
        Next
        s &= tg
        s &= "]}"
        Return s
    End Function
    ''' <summary>
    ''' Reverses JsonCreate only for that exact layout; each entry becomes a FileInfor whose public
    ''' fields are filled by name.
    ''' </summary>
    Public Function JsonConvert(s As String) As clsVerInfor
        Dim Re As New clsVerInfor
        ' The lazy pattern takes the first bracketed block, which is the whole list because
        ' entries contain no ']'.
        Dim sKetQua As String() = CutRegex(s, "(?<ketqua>\[.+?\])")
        For Each itemS As String In sKetQua(0).Split(New String() {"},{"}, StringSplitOptions.None)
            Dim sItem As String = itemS.Replace("[{", "").Replace("}]", "")
            Dim arrTg As String() = sItem.Split(New String() {""",""", """:"""}, StringSplitOptions.None)
            Dim item As New FileInfor("", "", "")
            Re.ListFile.Add(item)

            For Each a In item.GetType.GetFields
                Dim _v = a.Name
                Dim index As Integer = Array.IndexOf(arrTg, _v)
                ' Covers the first field of an entry, whose token still carries the leading quote.
                If index < 0 Then index = Array.IndexOf(arrTg, """" & _v)
                If index >= 0 AndAlso index < arrTg.Length - 1 Then
                    Dim tgv As String = arrTg(index + 1)
                    ' Strips the closing quote left on the last value of an entry.
                    If tgv(tgv.Length - 1) = """"c Then tgv = tgv.Substring(0, tgv.Length - 1)
                    a.SetValue(item, tgv.Replace("\\", "\"))
                End If
            Next
        Next
        Return Re
    End Function
    ''' <summary>
    ''' Returns the text of every match of the case-insensitive pattern, in order; no match gives an
    ''' empty array.
    ''' </summary>
    Private Function CutRegex(ByVal InputString As String, ByVal pattern As String) As String()
        Dim Re As New List(Of String)
        For Each m As System.Text.RegularExpressions.Match In _
                       System.Text.RegularExpressions.Regex.Matches(InputString, _
                                                                    pattern.Trim(), System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If m.Success Then Re.Add(m.Value)
        Next
        Return Re.ToArray
    End Function

    ''' <summary>
    ''' Filled from the settings file by KhoiTaoDuLieu; every SQL call in this module goes through
    ''' it.
    ''' </summary>
    Public duLieuLamViec_ As New ConnectData("", "", "", "")
    Public IniFile As New clsIniFile
#Region "Đoạn mã giải mã mã hóa"
    ''' <summary>
    ''' Overwritten by each MaHoa or GiaiMa call with the key derived there.
    ''' </summary>
    Dim key As Byte() = {}
    Private ReadOnly IV As Byte() = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
    ''' <summary>
    ''' Loops via the label until CheckConnect succeeds: the settings file is read only on the first
    ''' pass; after a failure the user either opens the connection form and the check is retried, or
    ''' the process exits.
    ''' </summary>
    Public Sub KhoiTaoDuLieu()
        Dim loiKetNoi As Boolean = False
CONNECTLAI:

        If IniFile Is Nothing Then IniFile = New clsIniFile
        Dim _ks As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "connect.sys")
        If IO.File.Exists(_ks) AndAlso Not loiKetNoi Then
            Dim chuoiConnect As String = ""

            ' Each of the five entries is decrypted and applied only when the result is non-empty,
            ' so a missing entry keeps the current value.
            chuoiConnect = GiaiMa(IniFile.ReadString("A1", "", "DB1", _ks))
            If Not String.IsNullOrEmpty(chuoiConnect) Then duLieuLamViec_.Server = chuoiConnect
            chuoiConnect = GiaiMa(IniFile.ReadString("A4", "", "DB1", _ks))
            If Not String.IsNullOrEmpty(chuoiConnect) Then duLieuLamViec_.DataSource = chuoiConnect
            chuoiConnect = GiaiMa(IniFile.ReadString("A2", "", "DB1", _ks))
            If Not String.IsNullOrEmpty(chuoiConnect) Then duLieuLamViec_.UserID = chuoiConnect
            chuoiConnect = GiaiMa(IniFile.ReadString("A3", "", "DB1", _ks))
            If Not String.IsNullOrEmpty(chuoiConnect) Then duLieuLamViec_.Password = chuoiConnect
            chuoiConnect = GiaiMa(IniFile.ReadString("A5", "", "DB1", _ks))
            If Not String.IsNullOrEmpty(chuoiConnect) Then duLieuLamViec_.Server2 = chuoiConnect
        Else
            If MsgBox("Có lỗi khi kết nối dữ liệu. Bạn có muốn xem lại cấu hình kết nối không ?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                Dim Frm As New frmConfigConnect
                Frm.ShowDialog()
            Else
                Environment.Exit(0)
            End If
        End If
        If Not duLieuLamViec_.CheckConnect Then loiKetNoi = True : GoTo CONNECTLAI
        ' The file transfer object gets the verified connection and this machine's name, which
        ' CheckBanMoi relies on for GetFile.
        clsFileServer.ConnectString = duLieuLamViec_.GetSqlConn
        clsFileServer.IdMay = My.Computer.Name
    End Sub
    ''' <summary>
    ''' Decrypts Base64 DES text using the fixed IV; any failure returns the exception message
    ''' instead of throwing.
    ''' </summary>
    Public Function GiaiMa(mStr As String, mKey As String) As String
        Dim Str_ As String
        Try
            ' An empty input is swapped for the encryption of an empty string, so it decrypts to
            ' an empty string instead of failing.
            If mStr.Length = 0 Then mStr = MaHoa("", mKey)
            Dim inputInBytes As Byte()
            ' The key is padded with "PADDING" and cut to 8 characters, the DES key length, e.g.
            ' "AB" becomes "ABPADDIN"; a key with non-ASCII characters can give a different byte
            ' count.
            key = System.Text.Encoding.UTF8.GetBytes(String.Format("{0}PADDING", mKey).Substring(0, 8))
            Dim dsc As New System.Security.Cryptography.DESCryptoServiceProvider
            inputInBytes = Convert.FromBase64String(mStr)
            Dim ms As New IO.MemoryStream
            Dim cs As New System.Security.Cryptography.CryptoStream(ms, dsc.CreateDecryptor(key, IV), System.Security.Cryptography.CryptoStreamMode.Write)
            cs.Write(inputInBytes, 0, inputInBytes.Length)
            cs.FlushFinalBlock()
            Str_ = System.Text.Encoding.UTF8.GetString(ms.ToArray)
        Catch ex As Exception
            Str_ = ex.Message
        End Try
        Return Str_
    End Function
    ''' <summary>
    ''' Encrypts the UTF-8 text with DES and returns Base64; like GiaiMa, errors come back as the
    ''' exception message.
    ''' </summary>
    Public Function MaHoa(mStr As String, mKey As String) As String
        Dim Str_ As String
        Try
            key = System.Text.Encoding.UTF8.GetBytes(String.Format("{0}PADDING", mKey).Substring(0, 8))

            Dim dsc As New System.Security.Cryptography.DESCryptoServiceProvider
            Dim inputInBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(mStr)
            Dim ms As New IO.MemoryStream
            Dim cs As New System.Security.Cryptography.CryptoStream(ms, dsc.CreateEncryptor(key, IV), System.Security.Cryptography.CryptoStreamMode.Write)
            cs.Write(inputInBytes, 0, inputInBytes.Length)
            cs.FlushFinalBlock()
            Str_ = Convert.ToBase64String(ms.ToArray)
        Catch ex As Exception
            Str_ = ex.Message
        End Try
        Return Str_
    End Function
    Public Function MaHoa(_s As String) As String
        Return MaHoa(_s, "YOUR_KEY")
    End Function
    Public Function GiaiMa(_s As String) As String
        Return GiaiMa(_s, "YOUR_KEY")
    End Function
#End Region
End Module
''' <summary>
''' Values start at 1, so the default value 0 of this type matches no named member.
''' </summary>
Public Enum DuLieu
    <Description("Làm việc")> LamViec = 1

    <Description("Báo cáo")> BaoCao = 2
    <Description("Hình ảnh")> HinhAnh = 3
    <Description("Lab Com")> LabCom = 4

End Enum
