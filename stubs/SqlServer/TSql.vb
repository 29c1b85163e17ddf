' Part of the SQL Server stand-in (SqlServer.vb): one client connection, which runs the program's
' T-SQL batches as written by translating their forms onto SQLite: IF/ELSE, BEGIN/END,
' DECLARE/SET, EXEC (...), TOP, db..table, SELECT ... INTO, identity, TRUNCATE, sysobjects,
' master..sysdatabases and BACKUP DATABASE.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>
''' Run tokenizes a batch, Parse groups the tokens into statements and blocks, and Execute runs
''' them, passing plain statements through Translate to Query, which writes results to the Tds
''' buffer. Variables live in one dictionary that each Run replaces and EXEC swaps out.
''' </summary>
Public Class Session
    Public Db As SqliteConnection
    Dim DbName As String
    Dim Vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Dim Attached As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Shared ReadOnly Starts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "DROP", "TRUNCATE", "IF", "ELSE", "BEGIN", "END",
        "DECLARE", "SET", "EXEC", "EXECUTE", "BACKUP", ";"}
    Shared ReadOnly TokenRx As New Regex("\s+|--[^\n]*|/\*.*?\*/|N?'(?:[^']|'')*'|\[[^\]]*\]|""[^""]*""|@@?\w+|[\w#$]+|<>|<=|>=|!=|\|\||.", RegexOptions.Singleline)

    Class Stmt
        Public Kind As String
        Public Toks As New List(Of String)
        Public Body As New List(Of Stmt)
    End Class

    Public Sub New(ByVal name As String)
        DbName = name
        Db = New SqliteConnection("Data Source=" & If(SqlServer.DbFile(name), ":memory:") & ";Pooling=False")
        Db.Open()
        Db.CreateFunction(Of String, Long, String)("sql_left", Function(s, n) s.Substring(0, CInt(Math.Min(Math.Max(n, 0), s.Length))))
        Db.CreateFunction(Of String, Long, String)("sql_right", Function(s, n) s.Substring(s.Length - CInt(Math.Min(Math.Max(n, 0), s.Length))))
        Db.CreateFunction(Of String, Long)("len", Function(s) s.TrimEnd(" "c).Length)
        Db.CreateFunction(Of String, String, Long)("charindex", Function(find, s) s.IndexOf(find, StringComparison.OrdinalIgnoreCase) + 1)
        Db.CreateFunction(Of String, String)("reverse", Function(s) StrReverse(s))
        Db.CreateFunction(Of String, String)("quotename", Function(s) "[" & s.Replace("]", "]]") & "]")
        Db.CreateFunction(Of String, String, String)("quotename", Function(s, q) If(q = "'", "'" & s.Replace("'", "''") & "'", "[" & s.Replace("]", "]]") & "]"))
        ' Lists only the current database's tables, all as type U, unlike SQL Server's sysobjects,
        ' which also holds views and procedures.
        Exec("CREATE TEMP VIEW sysobjects AS SELECT name COLLATE NOCASE AS name, 'U' COLLATE NOCASE AS xtype FROM main.sqlite_master WHERE type = 'table'")
    End Sub

    '运行一批 SQL；RPC（sp_executesql）时以 RETURNSTATUS 和 DONEPROC 结束
    Public Sub Run(ByVal sql As String, ByVal params As Dictionary(Of String, Object), ByVal w As Tds, ByVal inProc As Boolean)
        Vars = params
        Try
            RunBatch(sql, w, If(inProc, &HFF, &HFD))
        Catch ex As Exception
            ' Every failure, from parsing or from SQLite, gets number 50000 with SQLite's message,
            ' where SQL Server gives each error its own number.
            w.Err(50000, 16, ex.Message)
            w.Done(If(inProc, &HFE, &HFD), 2, 0)
            Return
        End Try
        If inProc Then w.B(&H79) : w.I32(0)
        w.Done(If(inProc, &HFE, &HFD), 0, 0)
    End Sub

    Sub RunBatch(ByVal sql As String, ByVal w As Tds, ByVal done As Integer)
        Dim t As New List(Of String)
        For Each m As Match In TokenRx.Matches(sql)
            Dim x As String = m.Value
            If x.Trim() = "" OrElse x.StartsWith("--") OrElse x.StartsWith("/*") Then Continue For
            t.Add(If(x.StartsWith("N'"), x.Substring(1), x))
        Next
        Dim i As Integer = 0
        Do While i < t.Count
            Execute(Parse(t, i), w, done)
        Loop
    End Sub

    Function Parse(ByVal t As List(Of String), ByRef i As Integer) As Stmt
        Dim s As New Stmt With {.Kind = t(i).ToUpper()}
        i += 1
        Select Case s.Kind
            Case "BEGIN"
                Do While Not t(i).Equals("END", StringComparison.OrdinalIgnoreCase)
                    s.Body.Add(Parse(t, i))
                Loop
                i += 1
            Case "IF"
                s.Toks = Until(t, i)
                s.Body.Add(Parse(t, i))
                If i < t.Count AndAlso t(i).Equals("ELSE", StringComparison.OrdinalIgnoreCase) Then
                    i += 1
                    s.Body.Add(Parse(t, i))
                End If
            Case ";"
            Case Else
                s.Toks.Add(t(i - 1))
                s.Toks.AddRange(Until(t, i))
        End Select
        Return s
    End Function

    '到下一个语句开头（括号外）为止的记号
    Function Until(ByVal t As List(Of String), ByRef i As Integer) As List(Of String)
        Dim r As New List(Of String)
        Dim depth As Integer = 0
        Do While i < t.Count
            If t(i) = "(" Then depth += 1
            If t(i) = ")" Then depth -= 1
            If depth = 0 AndAlso Starts.Contains(t(i)) Then Exit Do
            r.Add(t(i))
            i += 1
        Loop
        Return r
    End Function

    Sub Execute(ByVal s As Stmt, ByVal w As Tds, ByVal done As Integer)
        Select Case s.Kind
            Case "BEGIN"
                For Each c As Stmt In s.Body
                    Execute(c, w, done)
                Next
            Case "IF"
                If CLng(Scalar("CASE WHEN " & Translate(s.Toks) & " THEN 1 ELSE 0 END")) = 1 Then
                    Execute(s.Body(0), w, done)
                ElseIf s.Body.Count > 1 Then
                    Execute(s.Body(1), w, done)
                End If
            Case "DECLARE"
                For Each x As String In s.Toks
                    ' Declared types are dropped and each variable starts as null, so assigned
                    ' values are never converted to the declared type as in T-SQL.
                    If x.StartsWith("@") Then Vars(x) = DBNull.Value
                Next
            Case "SET"
                Vars(s.Toks(1)) = Scalar(Expr(s.Toks.GetRange(3, s.Toks.Count - 3)))
            Case "EXEC", "EXECUTE"
                '动态 SQL 在自己的作用域里运行
                Dim sql As String = CStr(Scalar(Expr(s.Toks.GetRange(1, s.Toks.Count - 1))))
                Dim saved As Dictionary(Of String, Object) = Vars
                Vars = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                RunBatch(sql, w, done)
                Vars = saved
            Case "BACKUP"
                Backup(s.Toks)
                w.Done(done, 1, 0)
            Case ";"
            Case Else
                Query(Translate(s.Toks), w, done)
        End Select
    End Sub

    '字符串表达式：T-SQL 的 + 连接
    Function Expr(ByVal t As List(Of String)) As String
        Return Translate(t.Select(Function(x) If(x = "+", "||", x)).ToList())
    End Function

    Function Translate(ByVal t0 As List(Of String)) As String
        Dim t As New List(Of String)(t0)
        Dim limit As String = ""
        Dim i As Integer = 0
        Do While i < t.Count
            Dim x As String = t(i).ToUpper()
            If i + 2 < t.Count AndAlso t(i + 1) = "." AndAlso t(i + 2) = "." Then
                t(i) = Schema(t(i).Trim("["c, "]"c))
                t.RemoveAt(i + 1)
            ElseIf (x = "LEFT" OrElse x = "RIGHT") AndAlso i + 1 < t.Count AndAlso t(i + 1) = "(" Then
                t(i) = "sql_" & x
            ElseIf x = "TOP" Then
                ' The LIMIT goes at the end of the whole statement, so a TOP inside a subquery
                ' limits the outer query.
                limit = " LIMIT " & t(i + 1)
                t.RemoveRange(i, 2)
                Continue Do
            ElseIf x = "IDENTITY" AndAlso t(i + 1) = "(" Then
                t(i - 1) = "INTEGER"
                ' Seed and increment are dropped, leaving a plain INTEGER column that SQLite fills
                ' only when it is an INTEGER PRIMARY KEY.
                t.RemoveRange(i, 6)
                Continue Do
            ElseIf x = "TRUNCATE" Then
                t(i) = "DELETE"
                t(i + 1) = "FROM"
            ElseIf x.StartsWith("@") AndAlso Vars.ContainsKey(x) Then
                t(i) = Vars.Keys.First(Function(k) k.Equals(x, StringComparison.OrdinalIgnoreCase))
            End If
            i += 1
        Loop
        'SELECT ... INTO 表 FROM ... -> CREATE TABLE 表 AS SELECT ... FROM ...
        Dim into As Integer = t.FindIndex(Function(x) x.Equals("INTO", StringComparison.OrdinalIgnoreCase))
        If t.Count > 0 AndAlso t(0).Equals("SELECT", StringComparison.OrdinalIgnoreCase) AndAlso into > 0 Then
            Dim from As Integer = t.FindIndex(into, Function(x) x.Equals("FROM", StringComparison.OrdinalIgnoreCase))
            Dim target As List(Of String) = t.GetRange(into + 1, from - into - 1)
            t.RemoveRange(into, from - into)
            t.InsertRange(0, New String() {"CREATE", "TABLE"}.Concat(target).Concat(New String() {"AS"}))
        End If
        Return String.Join(" ", t) & limit
    End Function

    '库名 -> SQLite 的模式名：当前库为 main，master..sysdatabases 为临时表，其余库附加进来
    Function Schema(ByVal db As String) As String
        If db.Equals("master", StringComparison.OrdinalIgnoreCase) Then
            Exec("CREATE TEMP TABLE IF NOT EXISTS sysdatabases (name COLLATE NOCASE, filename)")
            Exec("DELETE FROM temp.sysdatabases")
            For Each d As String() In SqlServer.Databases()
                Exec("INSERT INTO temp.sysdatabases VALUES (@p0, @p1)", d(0), d(1))
            Next
            Return "temp"
        End If
        If db.Equals(DbName, StringComparison.OrdinalIgnoreCase) Then Return "main"
        If Not Attached.Contains(db) Then
            Dim f As String = SqlServer.DbFile(db)
            If f Is Nothing OrElse Not File.Exists(f) Then Throw New Exception("Database '" & db & "' does not exist.")
            Exec("ATTACH DATABASE @p0 AS [" & db & "]", f)
            Attached.Add(db)
        End If
        Return "[" & db & "]"
    End Function

    Function Command(ByVal sql As String, ByVal args() As Object) As SqliteCommand
        Dim cm As New SqliteCommand(sql, Db)
        For Each kv As KeyValuePair(Of String, Object) In Vars
            If sql.Contains(kv.Key) Then cm.Parameters.AddWithValue(kv.Key, kv.Value)
        Next
        For i As Integer = 0 To args.Length - 1
            cm.Parameters.AddWithValue("@p" & i, args(i))
        Next
        Return cm
    End Function

    Sub Exec(ByVal sql As String, ByVal ParamArray args() As Object)
        Using cm As SqliteCommand = Command(sql, args)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    Function Scalar(ByVal expr As String) As Object
        Using cm As SqliteCommand = Command("SELECT " & expr, New Object() {})
            Return cm.ExecuteScalar()
        End Using
    End Function

    '一条语句：有列时整批送出结果集，没有时送出受影响的行数
    Sub Query(ByVal sql As String, ByVal w As Tds, ByVal done As Integer)
        Using cm As SqliteCommand = Command(sql, New Object() {}), rd As SqliteDataReader = cm.ExecuteReader()
            If rd.FieldCount = 0 Then
                w.Done(done, If(rd.RecordsAffected >= 0, &H11, 1), Math.Max(rd.RecordsAffected, 0))
                Return
            End If
            Dim rows As New List(Of Object())
            Dim names As New List(Of String)
            Dim types(rd.FieldCount - 1) As Char
            Do While rd.Read()
                Dim row(rd.FieldCount - 1) As Object
                rd.GetValues(row)
                rows.Add(row)
            Loop
            For c As Integer = 0 To rd.FieldCount - 1
                names.Add(rd.GetName(c))
                Dim decl As String = ""
                Try
                    decl = rd.GetDataTypeName(c).ToUpper()
                Catch ex As Exception
                End Try
                Dim values As List(Of Object) = rows.Select(Function(r) r(c)).Where(Function(v) v IsNot DBNull.Value).ToList()
                ' Types are guessed from values and declared type, so an empty or mixed column can
                ' come back as nvarchar, unlike SQL Server.
                If (decl.Contains("DATE") OrElse decl.Contains("TIME")) AndAlso values.All(Function(v) TypeOf v Is String) Then
                    types(c) = "D"c
                ElseIf values.All(Function(v) TypeOf v Is Long) AndAlso (values.Count > 0 OrElse decl.Contains("INT") OrElse decl.Contains("BIT")) Then
                    types(c) = "I"c
                ElseIf values.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) AndAlso (values.Count > 0 OrElse Regex.IsMatch(decl, "REAL|FLOA|DOUB|DEC|NUM|MONEY")) Then
                    types(c) = "F"c
                Else
                    types(c) = "N"c
                End If
            Next
            w.Result(names, types, rows)
            w.Done(done, &H11, rows.Count)
        End Using
    End Sub

    'BACKUP DATABASE 库 TO DISK = 文件 WITH INIT|NOINIT, NAME = ..., DESCRIPTION = ...
    '备份集：标记、名称、说明、库名和数据库的数据；INIT 重写文件，NOINIT 追加
    Sub Backup(ByVal t As List(Of String))
        Dim db As String = CStr(Scalar(Translate(New List(Of String) From {t(2)})))
        Dim disk As String = CStr(Scalar(Translate(New List(Of String) From {t(6)})))
        Dim opts As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim i As Integer = 8
        Do While i < t.Count
            If i + 1 < t.Count AndAlso t(i + 1) = "=" Then
                opts(t(i)) = Scalar(Translate(New List(Of String) From {t(i + 2)}))
                i += 4
            Else
                opts(t(i)) = True
                i += 2
            End If
        Loop
        Dim f As String = SqlServer.DbFile(db)
        If f Is Nothing OrElse Not File.Exists(f) Then Throw New Exception("Could not locate entry in sysdatabases for database '" & db & "'.")
        Dim tmp As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".MDF")
        Using cn As New SqliteConnection("Data Source=" & f & ";Pooling=False"), cm As New SqliteCommand("VACUUM INTO @p0", cn)
            cn.Open()
            cm.Parameters.AddWithValue("@p0", tmp)
            cm.ExecuteNonQuery()
        End Using
        Dim data() As Byte = File.ReadAllBytes(tmp)
        File.Delete(tmp)
        ' The file uses this stub's own layout around a SQLite copy, which SQL Server's RESTORE
        ' cannot read.
        Using fs As New FileStream(disk.Replace("\", "/"), If(opts.ContainsKey("INIT"), FileMode.Create, FileMode.Append)), bw As New BinaryWriter(fs)
            bw.Write("BACKUPSET")
            ' NAME and DESCRIPTION must both be given here, as a missing key throws; SQL Server
            ' makes them optional.
            bw.Write(CStr(opts("NAME")))
            bw.Write(CStr(opts("DESCRIPTION")))
            bw.Write(db)
            bw.Write(data.Length)
            bw.Write(data)
        End Using
    End Sub
End Class
