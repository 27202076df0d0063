' Stand-in for SQL Server: on 127.0.0.1 at the port on its command line, the part of TDS 7.4 that CallaRel's
' calls use, tables in memory; any other statement gets an error.
Imports Args = System.Collections.Generic.Dictionary(Of String, Object)
Public Module SqlServer
    Const Opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline, Coll = "0904D00034"
    ReadOnly ds As New DataSet
    ReadOnly lenh As New Dictionary(Of String, Func(Of Match, Args, BinaryWriter, Integer)) From {
        {"Object_ID\('(\w+)'\) Is Null\s+Begin\s+Create Table \w+\s*\((.*)\)\s*End", AddressOf TaoBang},
        {"FMTONLY ON;\s*Select \* From (\w+)", Function(m, p, w) GuiBang(w, Bang(m.Groups(1).Value), True)},
        {"^\s*Select\s+(Top\s+(\d+)\s+)?\*\s+From\s+(\w+)\s*$", Function(m, p, w) GuiBang(w, Bang(m.Groups(3).Value), False, If(m.Groups(2).Success, m.Groups(2).Value, Integer.MaxValue))},
        {"^\s*INSERT INTO \[(\w+)\] \((.*)\) VALUES \((.*)\)\s*$", AddressOf Them},
        {"^\s*UPDATE \[(\w+)\] SET (.*) WHERE (.*)$", AddressOf Sua},
        {"^sp_ismaychu$", AddressOf IsMayChu},
        {"OpenRowset\(Bulk", AddressOf DocFile}}

    Function TaoBang(m As Match, p As Args, w As BinaryWriter) As Integer
        If ds.Tables.Contains(m.Groups(1).Value) Then Return -1
        Dim t = ds.Tables.Add(m.Groups(1).Value)
        For Each d In m.Groups(2).Value.Split(","c)
            Dim g = Regex.Match(d, "(\w+)\s+nVarchar\((\w+)\)\s*(Not Null)?\s*(Primary Key)?", Opt).Groups
            Dim c = t.Columns.Add(g(1).Value)
            If Val(g(2).Value) > 0 Then c.MaxLength = Val(g(2).Value)
            c.AllowDBNull = Not g(3).Success
            If g(4).Success Then t.PrimaryKey = {c}
        Next
        Return -1
    End Function

    Function Them(m As Match, p As Args, w As BinaryWriter) As Integer
        Dim r = Bang(m.Groups(1).Value).NewRow, v = Regex.Matches(m.Groups(3).Value, "@\w+"), cols = Regex.Matches(m.Groups(2).Value, "\[(\w+)\]")
        For i = 0 To cols.Count - 1
            r(cols(i).Groups(1).Value) = p(v(i).Value)
        Next
        r.Table.Rows.Add(r)
        Return 1
    End Function

    ' The WHERE becomes a DataTable.Select filter, its parameters written in as literals.
    Function Sua(m As Match, p As Args, w As BinaryWriter) As Integer
        Dim loc = Regex.Replace(m.Groups(3).Value, "@\w+", Function(x) If(TypeOf p(x.Value) Is String, "'" & p(x.Value).Replace("'", "''") & "'", p(x.Value).ToString))
        Dim rows = Bang(m.Groups(1).Value).Select(loc)
        For Each r In rows
            For Each c As Match In Regex.Matches(m.Groups(2).Value, "\[(\w+)\] = (@\w+)")
                r(c.Groups(1).Value) = p(c.Groups(2).Value)
            Next
        Next
        Return rows.Length
    End Function

    ' The hospital database's procedure: one row when the client's host name is this machine's.
    Function IsMayChu(m As Match, p As Args, w As BinaryWriter) As Integer
        Dim t As New DataTable
        t.Columns.Add("HostName")
        If String.Equals(p("host"), Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then t.Rows.Add(p("host"))
        Return GuiBang(w, t)
    End Function

    Function DocFile(m As Match, p As Args, w As BinaryWriter) As Integer
        Dim f As String = p("@path").Replace("\", "/")
        ' Backslashes become slashes and the file is read from this machine, whereas SQL Server
        ' opens the path as given on its own host.
        If Not File.Exists(f) Then Throw New FileNotFoundException(String.Format("Cannot bulk load. The file ""{0}"" does not exist.", p("@path")))
        Dim b = File.ReadAllBytes(f), n = If(p("@count") < 0, b.Length, p("@count"))
        Dim t As New DataTable
        t.Columns.Add("BulkColumn", GetType(Byte()))
        t.Rows.Add(b.Skip(p("@offset")).Take(n).ToArray)
        Return GuiBang(w, t)
    End Function

    Sub Main(args As String())
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, args(0))
        l.Start()
        Do
            Dim c = l.AcceptTcpClient
            Call New Threading.Thread(Sub() Phien(c)).Start()
        Loop
    End Sub

    Sub Phien(c As Net.Sockets.TcpClient)
        Dim s = c.GetStream, r As New BinaryReader(s), host = ""
        Try
            Do
                Dim d As New MemoryStream, h As Byte()
                Do
                    h = r.ReadBytes(8)
                    Dim b = r.ReadBytes(h(2) * 256 + h(3) - 8)
                    d.Write(b, 0, b.Length)
                Loop Until (h(1) And 1) = 1
                Dim o As New MemoryStream, w As New BinaryWriter(o)
                Select Case h(0)
                    Case &H12 : w.Write(Hex("0100060001FF02"))
                    Case &H10
                        ' Any user name, password and database are accepted and the login always
                        ' succeeds; SQL Server checks them and refuses a bad login with an error.
                        host = Unicode.GetString(d.ToArray, BitConverter.ToUInt16(d.ToArray, 36), 2 * BitConverter.ToUInt16(d.ToArray, 38))
                        w.Write(Hex("AD0C00017400000401530000000000E30800070" & "5" & Coll & "00FD000000000000000000000000"))
                    Case Else : ThucHien(d.ToArray, h(0), host, w)
                End Select
                Dim a = o.ToArray
                For i = 0 To a.Length - 1 Step 4088
                    Dim n = Math.Min(4088, a.Length - i)
                    s.Write(New Byte() {4, If(i + n = a.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, 1, 0}, 0, 8)
                    s.Write(a, i, n)
                Next
            Loop
        Catch
        End Try
        c.Close()
    End Sub

    ' A SQL batch (typ 1) or an RPC: runs the statement whose pattern fits, and writes its tokens and DONE, or ERROR and DONE.
    Sub ThucHien(d As Byte(), typ As Byte, host As String, w As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(d)), p As New Args From {{"host", host}}, sql = ""
        r.ReadBytes(r.ReadInt32 - 4)
        If typ = 1 Then
            sql = Unicode.GetString(r.ReadBytes(d.Length))
        Else
            Dim k = r.ReadUInt16
            If k = &HFFFF Then r.ReadUInt16() Else sql = Unicode.GetString(r.ReadBytes(k * 2))
            r.ReadUInt16()
            While r.BaseStream.Position < d.Length
                Dim ten = Unicode.GetString(r.ReadBytes(r.ReadByte * 2))
                r.ReadByte()
                Dim v = ThamSo(r)
                If sql = "" Then sql = v Else p(ten) = v
            End While
        End If
        Try
            Dim n As Integer
            SyncLock ds
                Dim x = lenh.FirstOrDefault(Function(k) Regex.IsMatch(sql, k.Key, Opt))
                If x.Value Is Nothing Then Throw New NotSupportedException("Unsupported statement: " & sql)
                n = x.Value(Regex.Match(sql, x.Key, Opt), p, w)
            End SyncLock
            Xong(w, If(n < 0, 0, &H10), n)
        Catch ex As Exception
            w.Write(CByte(&HAA)) : w.Write(CShort(14 + 2 * ex.Message.Length))
            ' Every error but a missing file goes out as number 50000, whereas SQL Server gives
            ' each error its own number, such as 208 for an invalid object name.
            w.Write(If(TypeOf ex Is FileNotFoundException, 4860, 50000)) : w.Write(New Byte() {1, 16})
            w.Write(CShort(ex.Message.Length)) : w.Write(Unicode.GetBytes(ex.Message)) : w.Write(0S) : w.Write(1)
            Xong(w, 2, 0)
        End Try
    End Sub

    ' One RPC parameter value: INTN, or NVARCHAR short or PLP.
    Function ThamSo(r As BinaryReader) As Object
        If r.ReadByte = &H26 Then
            r.ReadByte()
            Return If(r.ReadByte = 4, r.ReadInt32, r.ReadInt64)
        End If
        Dim max = r.ReadUInt16
        r.ReadBytes(5)
        If max <> &HFFFF Then
            Dim n = r.ReadUInt16
            Return If(n = &HFFFF, DBNull.Value, Unicode.GetString(r.ReadBytes(n)))
        End If
        If r.ReadUInt64 = ULong.MaxValue Then Return DBNull.Value
        Dim m As New MemoryStream
        Do
            Dim b = r.ReadBytes(r.ReadInt32)
            If b.Length = 0 Then Return Unicode.GetString(m.ToArray)
            m.Write(b, 0, b.Length)
        Loop
    End Function

    Function Bang(name As String) As DataTable
        If Not ds.Tables.Contains(name) Then Throw New Exception("Invalid object name '" & name & "'.")
        Return ds.Tables(name)
    End Function

    ' COLMETADATA of t: nvarchar(n), nvarchar(max) or varbinary(max); then TABNAME and COLINFO (schema) or the first top rows.
    Function GuiBang(w As BinaryWriter, t As DataTable, Optional schema As Boolean = False, Optional top As Integer = Integer.MaxValue) As Integer
        w.Write(CByte(&H81)) : w.Write(CShort(t.Columns.Count))
        For Each c As DataColumn In t.Columns
            w.Write(0) : w.Write(CShort(If(c.AllowDBNull, 9, 8)))
            If c.DataType Is GetType(Byte()) Then w.Write(Hex("A5FFFF")) Else w.Write(CByte(&HE7)) : w.Write(CShort(If(c.MaxLength > 0, c.MaxLength * 2, -1))) : w.Write(Hex(Coll))
            w.Write(CByte(c.ColumnName.Length)) : w.Write(Unicode.GetBytes(c.ColumnName))
        Next
        If schema Then
            w.Write(CByte(&HA4)) : w.Write(CShort(3 + 2 * t.TableName.Length)) : w.Write(CByte(1))
            w.Write(CShort(t.TableName.Length)) : w.Write(Unicode.GetBytes(t.TableName))
            w.Write(CByte(&HA5)) : w.Write(CShort(3 * t.Columns.Count))
            For Each c As DataColumn In t.Columns
                w.Write(New Byte() {c.Ordinal + 1, 1, If(t.PrimaryKey.Contains(c), 8, 0)})
            Next
            Return -1
        End If
        For Each r In t.Rows.Cast(Of DataRow).Take(top)
            w.Write(CByte(&HD1))
            For Each c As DataColumn In t.Columns
                Dim v = r(c), b = If(IsDBNull(v), Nothing, If(TypeOf v Is Byte(), v, Unicode.GetBytes(v)))
                If c.MaxLength > 0 Then
                    w.Write(If(b Is Nothing, -1S, CShort(b.Length))) : If b IsNot Nothing Then w.Write(b)
                ElseIf b Is Nothing Then
                    w.Write(-1L)
                Else
                    w.Write(CLng(b.Length)) : If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                    w.Write(0)
                End If
            Next
        Next
        Return -1
    End Function

    Sub Xong(w As BinaryWriter, status As Integer, n As Integer)
        w.Write(CByte(&HFD)) : w.Write(CShort(status)) : w.Write(CShort(&HC5)) : w.Write(CLng(Math.Max(n, 0)))
    End Sub

    Function Hex(s As String) As Byte()
        Return Enumerable.Range(0, s.Length \ 2).Select(Function(i) System.Convert.ToByte(s.Substring(2 * i, 2), 16)).ToArray
    End Function
End Module
