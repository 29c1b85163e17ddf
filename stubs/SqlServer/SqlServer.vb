' Stand-in for the accounting suite's SQL Server. It is not a database product: it answers the
' program's own SqlClient over TDS 7.4 (no TLS) on 127.0.0.1 and runs the program's own SQL, as
' written, through TSql.vb onto SQLite files in a data folder laid out as the suite lays its files:
' <data>\UFSystem.MDF and <data>\ZT<account>\<year>\UFDATA.MDF.
' Usage: SqlServer <data folder> <sa password> [port, 1433 when left out]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Microsoft.Data.Sqlite

''' <summary>
''' Each TCP client gets its own background thread, which reassembles packets into whole messages,
''' dispatches them by packet type to the pre-login, login, batch and RPC handlers, and sends back
''' one response message built in a Tds buffer. The Session made at login owns the SQLite
''' connection, which is disposed when the client leaves.
''' </summary>
Module SqlServer
    Public DataDir As String
    Dim SaPassword As String

    Sub Main(ByVal args() As String)
        DataDir = Path.GetFullPath(args(0))
        SaPassword = args(1)
        Directory.CreateDirectory(DataDir)
        If Directory.GetFileSystemEntries(DataDir).Length = 0 Then Seed()
        ' Listens only on loopback, so unlike SQL Server it takes no remote clients.
        Dim listener As New TcpListener(IPAddress.Loopback, If(args.Length > 2, CInt(args(2)), 1433))
        listener.Start()
        Console.WriteLine("listening on " & listener.LocalEndpoint.ToString())
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Threading.Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    '空数据目录：由旁边的 SQL 文件建立 UFSystem，以及 UA_Period 中每个账套每年的数据库
    Sub Seed()
        Dim dir As String = AppContext.BaseDirectory
        Using cn As New SqliteConnection("Data Source=" & DbFile("UFSystem") & ";Pooling=False")
            cn.Open()
            Exec(cn, File.ReadAllText(Path.Combine(dir, "UFSystem.sql")))
            Dim years As New List(Of String)
            Using cm As New SqliteCommand("SELECT DISTINCT cAcc_Id, iYear FROM UA_Period WHERE bIsDelete = 0", cn), rd As SqliteDataReader = cm.ExecuteReader()
                Do While rd.Read()
                    years.Add("UFDATA_" & rd.GetString(0) & "_" & rd.GetValue(1).ToString())
                Loop
            End Using
            For Each name As String In years
                Directory.CreateDirectory(Path.GetDirectoryName(DbFile(name)))
                Using db As New SqliteConnection("Data Source=" & DbFile(name) & ";Pooling=False")
                    db.Open()
                    Exec(db, File.ReadAllText(Path.Combine(dir, "UFDATA.sql")))
                End Using
            Next
        End Using
    End Sub

    Sub Exec(ByVal cn As SqliteConnection, ByVal sql As String)
        Using cm As New SqliteCommand(sql, cn)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    '数据库名 -> 文件；不认识的名字返回 Nothing
    Public Function DbFile(ByVal name As String) As String
        If name.Equals("UFSystem", StringComparison.OrdinalIgnoreCase) Then Return Path.Combine(DataDir, "UFSystem.MDF")
        Dim m As RegularExpressions.Match = RegularExpressions.Regex.Match(name, "^UFDATA_(\w+)_(\d{4})$", RegularExpressions.RegexOptions.IgnoreCase)
        If m.Success Then Return Path.Combine(DataDir, "ZT" & m.Groups(1).Value, m.Groups(2).Value, "UFDATA.MDF")
        Return Nothing
    End Function

    '数据目录中的数据库：名称和 Windows 式的文件路径
    Public Function Databases() As List(Of String())
        Dim list As New List(Of String())
        For Each f As String In Directory.GetFiles(DataDir, "*.MDF", SearchOption.AllDirectories)
            Dim rel() As String = Path.GetRelativePath(DataDir, f).Split(Path.DirectorySeparatorChar)
            Dim name As String = If(rel.Length = 3, "UFDATA_" & rel(0).Substring(2) & "_" & rel(1), Path.GetFileNameWithoutExtension(f))
            list.Add(New String() {name, f.Replace("/", "\")})
        Next
        Return list
    End Function

    Sub Serve(ByVal client As TcpClient)
        Dim ses As Session = Nothing
        Try
            Using client
                Dim s As NetworkStream = client.GetStream()
                Do
                    Dim type As Byte
                    Dim msg() As Byte = ReadMessage(s, type)
                    If msg Is Nothing Then Exit Do
                    Dim w As New Tds
                    Select Case type
                        Case &H12
                            PreLogin(w)
                        Case &H10
                            ses = Login(msg, w)
                        Case &H1
                            Dim skip As Integer = BitConverter.ToInt32(msg, 0)
                            ses.Run(Encoding.Unicode.GetString(msg, skip, msg.Length - skip), New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), w, False)
                        Case &H3
                            Rpc(ses, msg, w)
                        Case &H6
                            w.Done(&HFD, &H20, 0)
                    End Select
                    SendMessage(s, w.ToArray())
                    If type = &H10 AndAlso ses Is Nothing Then Exit Do
                Loop
            End Using
        Catch ex As IOException
        Finally
            If ses IsNot Nothing Then ses.Db.Dispose()
        End Try
    End Sub

    Function ReadExact(ByVal s As Stream, ByVal n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Dim got As Integer = 0
        Do While got < n
            Dim r As Integer = s.Read(b, got, n - got)
            If r = 0 Then Return Nothing
            got += r
        Loop
        Return b
    End Function

    Function ReadMessage(ByVal s As Stream, ByRef type As Byte) As Byte()
        Dim ms As New MemoryStream
        Do
            Dim h() As Byte = ReadExact(s, 8)
            If h Is Nothing Then Return Nothing
            type = h(0)
            Dim body() As Byte = ReadExact(s, h(2) * 256 + h(3) - 8)
            If body Is Nothing Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) = 1 Then Return ms.ToArray()
        Loop
    End Function

    '以 4096 字节的包发送一条回应（类型 4：表格结果）
    Sub SendMessage(ByVal s As Stream, ByVal data() As Byte)
        Dim pos As Integer = 0
        Dim id As Integer = 1
        Do
            Dim n As Integer = Math.Min(4096 - 8, data.Length - pos)
            Dim last As Boolean = pos + n >= data.Length
            Dim h() As Byte = {4, If(last, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, id And 255, 0}
            s.Write(h, 0, 8)
            s.Write(data, pos, n)
            pos += n
            id += 1
            If last Then Exit Do
        Loop
    End Sub

    Sub PreLogin(ByVal w As Tds)
        'VERSION, ENCRYPTION (2 = not supported, so no TLS), INSTOPT, THREADID, MARS
        Dim opts()() As Byte = {New Byte() {11, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim offset As Integer = opts.Length * 5 + 1
        For i As Integer = 0 To opts.Length - 1
            w.B(i) : w.B(offset >> 8) : w.B(offset And 255) : w.B(0) : w.B(opts(i).Length)
            offset += opts(i).Length
        Next
        w.B(&HFF)
        For Each o As Byte() In opts
            w.Bytes(o)
        Next
    End Sub

    Function Login7Text(ByVal msg() As Byte, ByVal at As Integer) As String
        Return Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, at), BitConverter.ToUInt16(msg, at + 2) * 2)
    End Function

    Function Login(ByVal msg() As Byte, ByVal w As Tds) As Session
        Dim user As String = Login7Text(msg, 40)
        Dim pwd() As Byte = New Byte(BitConverter.ToUInt16(msg, 46) * 2 - 1) {}
        Array.Copy(msg, BitConverter.ToUInt16(msg, 44), pwd, 0, pwd.Length)
        For i As Integer = 0 To pwd.Length - 1
            Dim x As Integer = pwd(i) Xor &HA5
            pwd(i) = ((x << 4) Or (x >> 4)) And 255
        Next
        Dim db As String = Login7Text(msg, 68)
        If db = "" Then db = "master"
        ' Only the login sa with the password from the command line is accepted, while SQL Server
        ' checks its own list of logins.
        If user <> "sa" OrElse Encoding.Unicode.GetString(pwd) <> SaPassword Then
            w.Err(18456, 14, "Login failed for user '" & user & "'.")
        ElseIf Not db.Equals("master", StringComparison.OrdinalIgnoreCase) AndAlso Not File.Exists(DbFile(db) & "") Then
            w.Err(4060, 11, "Cannot open database """ & db & """ requested by the login. The login failed.")
        Else
            Dim ses As New Session(db)
            w.EnvChange(1, db)
            w.B(&HE3) : w.U16(8) : w.B(7) : w.B(5) : w.Bytes(Tds.Collation) : w.B(0)
            Dim prog() As Byte = Encoding.Unicode.GetBytes("T3 SQL stand-in")
            w.B(&HAD) : w.U16(1 + 4 + 1 + prog.Length + 4) : w.B(1) : w.Bytes(New Byte() {&H74, 0, 0, 4})
            w.B(prog.Length \ 2) : w.Bytes(prog) : w.Bytes(New Byte() {11, 0, 0, 0})
            w.EnvChange(4, "4096")
            w.Done(&HFD, 0, 0)
            Return ses
        End If
        w.Done(&HFD, 2, 0)
        Return Nothing
    End Function

    'RPC：sp_executesql（过程号 10）：语句、参数声明，再是各个参数的值
    Sub Rpc(ByVal ses As Session, ByVal msg() As Byte, ByVal w As Tds)
        Dim r As New BinaryReader(New MemoryStream(msg), Encoding.Unicode)
        r.ReadBytes(r.ReadInt32() - 4)
        Dim nameLen As Integer = r.ReadUInt16()
        ' The procedure name or number is skipped unchecked, so every RPC runs as sp_executesql,
        ' where SQL Server would call the procedure named.
        If nameLen = &HFFFF Then r.ReadUInt16() Else r.ReadBytes(nameLen * 2)
        r.ReadUInt16()
        Dim values As New List(Of Object)
        Dim vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Do While r.BaseStream.Position < msg.Length
            Dim pname As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            Dim v As Object = ReadParam(r)
            ' The declaration is never parsed, so each value keeps the type it was sent with
            ' rather than being converted to its declared type as SQL Server does.
            If values.Count < 2 Then values.Add(v) Else vars(pname) = v
        Loop
        ses.Run(CStr(values(0)), vars, w, True)
    End Sub

    Function ReadParam(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &HE7, &HA7, &HEF, &HAF
                Dim max As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                Dim enc As Encoding = If(type = &HE7 OrElse type = &HEF, Encoding.Unicode, Encoding.UTF8)
                If max = &HFFFF Then
                    If r.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
                    Dim ms As New MemoryStream
                    Do
                        Dim n As Integer = r.ReadInt32()
                        If n = 0 Then Exit Do
                        ms.Write(r.ReadBytes(n), 0, n)
                    Loop
                    Return enc.GetString(ms.ToArray())
                End If
                Dim len As Integer = r.ReadUInt16()
                If len = &HFFFF Then Return DBNull.Value
                Return enc.GetString(r.ReadBytes(len))
            Case &H6A, &H6C
                r.ReadByte() : r.ReadByte()
                Dim scale As Integer = r.ReadByte()
                Dim len As Integer = r.ReadByte()
                If len = 0 Then Return DBNull.Value
                Dim positive As Boolean = r.ReadByte() = 1
                Dim mag() As Byte = r.ReadBytes(len - 1)
                Dim d As Decimal = 0
                For i As Integer = mag.Length - 1 To 0 Step -1
                    d = d * 256 + mag(i)
                Next
                ' Unlike SQL Server, which keeps precision and scale, a fraction turns the value
                ' into a Double: 12.50 at scale 2 has magnitude 1250, giving 12.5 as Double, while
                ' 12.00 gives the Long 12.
                d = d / CDec(Math.Pow(10, scale)) * If(positive, 1, -1)
                If d = Decimal.Truncate(d) Then Return CLng(d)
                Return CDbl(d)
            Case Else
                r.ReadByte()
                Dim len As Integer = r.ReadByte()
                If len = 0 Then Return DBNull.Value
                Dim b() As Byte = r.ReadBytes(len)
                Select Case type
                    Case &H6F
                        Dim t As DateTime = New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0))
                        ' Datetime parameters reach SQLite as text in this form, not as a date
                        ' type.
                        Return t.ToString("yyyy-MM-dd HH:mm:ss.fff")
                    Case &H6D
                        Return If(len = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    Case Else
                        Dim v As Long = 0
                        For i As Integer = len - 1 To 0 Step -1
                            v = (v << 8) Or b(i)
                        Next
                        If len < 8 AndAlso (b(len - 1) And &H80) <> 0 AndAlso type <> &H68 Then v -= 1L << (8 * len)
                        Return v
                End Select
        End Select
    End Function
End Module

'TDS 回应的令牌流
Public Class Tds
    Public Shared ReadOnly Collation() As Byte = {9, 4, &HD0, 0, &H34}
    Dim ms As New MemoryStream

    Public Sub B(ByVal v As Integer)
        ms.WriteByte(CByte(v And 255))
    End Sub

    Public Sub Bytes(ByVal v() As Byte)
        ms.Write(v, 0, v.Length)
    End Sub

    Public Sub U16(ByVal v As Integer)
        Bytes(BitConverter.GetBytes(CUShort(v)))
    End Sub

    Public Sub I32(ByVal v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub BVarChar(ByVal s As String)
        B(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub EnvChange(ByVal type As Integer, ByVal value As String)
        B(&HE3) : U16(3 + value.Length * 2) : B(type) : BVarChar(value) : B(0)
    End Sub

    'DONE（FD）、DONEPROC（FE）或 DONEINPROC（FF）
    Public Sub Done(ByVal token As Integer, ByVal status As Integer, ByVal count As Long)
        B(token) : U16(status) : U16(0) : Bytes(BitConverter.GetBytes(count))
    End Sub

    Public Sub Err(ByVal number As Integer, ByVal cls As Integer, ByVal text As String)
        B(&HAA) : U16(4 + 1 + 1 + 2 + text.Length * 2 + 1 + 1 + 4)
        I32(number) : B(1) : B(cls)
        U16(text.Length) : Bytes(Encoding.Unicode.GetBytes(text))
        ' Server and procedure names go out empty and the line number is always 1, where SQL
        ' Server reports where the error arose.
        B(0) : B(0) : I32(1)
    End Sub

    '结果集：列（类型 N=nvarchar I=bigint F=float D=datetime）和整批的行
    Public Sub Result(ByVal names As List(Of String), ByVal types() As Char, ByVal rows As List(Of Object()))
        B(&H81) : U16(names.Count)
        For i As Integer = 0 To names.Count - 1
            I32(0) : U16(1)
            Select Case types(i)
                ' Each column goes out nullable, as nvarchar(4000), bigint, float or datetime
                ' only, where SQL Server sends the column's real type.
                Case "N"c : B(&HE7) : U16(8000) : Bytes(Collation)
                Case "I"c : B(&H26) : B(8)
                Case "F"c : B(&H6D) : B(8)
                Case "D"c : B(&H6F) : B(8)
            End Select
            BVarChar(names(i))
        Next
        For Each row As Object() In rows
            B(&HD1)
            For i As Integer = 0 To names.Count - 1
                Dim v As Object = row(i)
                If v Is DBNull.Value Then
                    If types(i) = "N"c Then U16(&HFFFF) Else B(0)
                    Continue For
                End If
                Select Case types(i)
                    Case "N"c
                        Dim s() As Byte = Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                        U16(s.Length) : Bytes(s)
                    Case "I"c : B(8) : Bytes(BitConverter.GetBytes(Convert.ToInt64(v)))
                    Case "F"c : B(8) : Bytes(BitConverter.GetBytes(Convert.ToDouble(v)))
                    Case "D"c
                        Dim t As DateTime = DateTime.Parse(CStr(v), Globalization.CultureInfo.InvariantCulture)
                        B(8) : I32((t.Date - New DateTime(1900, 1, 1)).Days)
                        Bytes(BitConverter.GetBytes(CUInt(Math.Round(t.TimeOfDay.TotalMilliseconds * 0.3))))
                End Select
            Next
        Next
    End Sub

    Public Function ToArray() As Byte()
        Return ms.ToArray()
    End Function
End Class
