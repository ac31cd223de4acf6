' The SQL side of the stand-in: splits T-SQL batches into statements, rewrites the T-SQL that
' CalbeNor sends into SQLite SQL, runs it, and describes result columns in SQL Server terms.
Option Strict Off
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>An error reported to the client as a SQL Server ERROR token.</summary>
Public Class SqlFail
    Inherits Exception
    Public Number As Integer
    Public Severity As Integer
    Public Sub New(number As Integer, message As String, Optional severity As Integer = 16)
        MyBase.New(message)
        Me.Number = number
        Me.Severity = severity
    End Sub
End Class

Public Enum ColKind
    Unknown
    Bit
    Int
    Float
    Numeric
    DateTime
    Text
    Binary
End Enum

Public Class ColInfo
    Public Name As String
    Public Kind As ColKind
    Public Size As Integer = 4        ' bytes for Int and Float
    Public Prec As Integer = 18
    Public Scale As Integer = 0
    Public IsMax As Boolean
    Public Identity As Boolean
    Public IsKey As Boolean
    Public BaseTable As String
    Public BaseColumn As String
End Class

''' <summary>What one statement produced: a result set, a row count, or nothing.</summary>
Public Class StmtResult
    Public Cols As List(Of ColInfo)
    Public Rows As New List(Of Object())
    Public Count As Long = -1
    Public CurCmd As Integer
    Public FmtOnly As Boolean      ' SET FMTONLY ON: metadata only
    Public KeyInfo As Boolean      ' SET NO_BROWSETABLE ON: send base table/column info
End Class

Public Enum TK
    Word
    Ident      ' [bracketed] or "quoted" identifier
    Str
    Num
    Var
    Sym
End Enum

Public Class Tok
    Public Kind As TK
    Public Text As String
    Public Sub New(kind As TK, text As String)
        Me.Kind = kind
        Me.Text = text
    End Sub
    Public ReadOnly Property U As String
        Get
            Return If(Kind = TK.Word, Text.ToUpperInvariant(), "")
        End Get
    End Property
    Public Function IsSym(s As String) As Boolean
        Return Kind = TK.Sym AndAlso Text = s
    End Function
    Public ReadOnly Property IsName As Boolean
        Get
            Return Kind = TK.Word OrElse Kind = TK.Ident
        End Get
    End Property
End Class

Public Class Session
    Public DbName As String
    Public DataDir As String
    Public Conn As SqliteConnection
    Public FmtOnly As Boolean
    Public NoBrowseTable As Boolean
    Public NoCount As Boolean
    Private params As Dictionary(Of String, Object)
    Private results As List(Of StmtResult)
    Private textCols As Dictionary(Of String, Boolean)
    Private identCols As HashSet(Of String)
    Private schemaVersion As Long = -1
    Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Shared ReadOnly DateLit As New Regex("^\d{4}-\d{1,2}-\d{1,2}([ T]\d{1,2}:\d{1,2}(:\d{1,2}(\.\d{1,7})?)?)?$")
    Shared ReadOnly StoredDate As New Regex("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d(\.\d{3})?$")
    Const NowExpr As String = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"

    Public Shared Function DbFile(dataDir As String, name As String) As String
        Return Path.Combine(dataDir, name & ".db")
    End Function

    Public Sub Open(dataDir As String, name As String, create As Boolean)
        If name.IndexOfAny("/\:*?""<>|".ToCharArray()) >= 0 OrElse name.StartsWith(".") OrElse
           (name <> "" AndAlso Not create AndAlso Not File.Exists(DbFile(dataDir, name))) Then
            Throw New SqlFail(4060, "Cannot open database """ & name & """ requested by the login. The login failed.", 11)
        End If
        Me.DataDir = dataDir
        DbName = name
        Directory.CreateDirectory(dataDir)
        ' A login without a database gets an empty in-memory "master".
        If name = "" Then DbName = "master"
        ' Each connection to master opens its own private in-memory SQLite database. Objects
        ' created there are not seen by other connections and vanish when the session closes, and
        ' none of SQL Server's system views exist in it.
        Dim csb As New SqliteConnectionStringBuilder With {.DataSource = If(name = "", ":memory:", DbFile(dataDir, name)), .Pooling = False, .DefaultTimeout = 30}
        Conn = New SqliteConnection(csb.ToString())
        Conn.Open()
        RegisterFunctions()
    End Sub

    Public Sub Close()
        If Conn IsNot Nothing Then Conn.Dispose() : Conn = Nothing
    End Sub

    ' ---------------------------------------------------------------- functions T-SQL has and SQLite lacks
    Private Sub RegisterFunctions()
        Conn.CreateFunction(Of Object, Object)("len", Function(s) If(IsNull(s), Nothing, CObj(CStr(s).TrimEnd(" "c).Length)), True)
        Conn.CreateFunction(Of Object, Object, Object)("charindex", Function(a, b) CharIndex(a, b, 1), True)
        Conn.CreateFunction(Of Object, Object, Object, Object)("charindex", Function(a, b, st) CharIndex(a, b, st), True)
        Conn.CreateFunction(Of Object, Object, Object, Object)("tsql_substring", AddressOf SubString3, True)
        Conn.CreateFunction(Of Object, Object, Object, Object)("dateadd", AddressOf DateAdd3, True)
        Conn.CreateFunction(Of Object, Object, Object, Object)("datediff", AddressOf DateDiff3, True)
        Conn.CreateFunction(Of Object, Object)("year", Function(d) DatePart(d, "y"), True)
        Conn.CreateFunction(Of Object, Object)("month", Function(d) DatePart(d, "m"), True)
        Conn.CreateFunction(Of Object, Object)("day", Function(d) DatePart(d, "d"), True)
    End Sub

    Private Shared Function IsNull(v As Object) As Boolean
        Return v Is Nothing OrElse TypeOf v Is DBNull
    End Function

    Private Shared Function CharIndex(a As Object, b As Object, st As Object) As Object
        If IsNull(a) OrElse IsNull(b) Then Return Nothing
        Dim start = Math.Max(1, CInt(Val(st)))
        Dim s = CStr(b)
        If start > s.Length + 1 Then Return 0L
        ' The search here always ignores case, while SQL Server follows the collation of its
        ' arguments.
        Return CLng(s.IndexOf(CStr(a), start - 1, StringComparison.OrdinalIgnoreCase) + 1)
    End Function

    Private Shared Function SubString3(s As Object, st As Object, ln As Object) As Object
        If IsNull(s) OrElse IsNull(st) OrElse IsNull(ln) Then Return Nothing
        Dim str = CStr(s), a = CLng(Val(st)), b = a + CLng(Val(ln))   ' characters a .. b-1 (1-based)
        a = Math.Max(a, 1) : b = Math.Min(b, str.Length + 1)
        ' A negative length yields an empty string here, while SQL Server's SUBSTRING raises an
        ' invalid length error.
        If b <= a Then Return ""
        Return str.Substring(CInt(a - 1), CInt(b - a))
    End Function

    Public Shared Function ParseDate(v As Object, ByRef d As DateTime) As Boolean
        If IsNull(v) Then Return False
        If TypeOf v Is DateTime Then d = v : Return True
        Dim s = CStr(v).Trim()
        Dim fmts = {"yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd",
                    "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss", "yyyy-M-d H:m:s.FFFFFFF", "yyyy-M-d H:m:s", "yyyy-M-d H:m", "yyyy-M-d", "yyyyMMdd"}
        If DateTime.TryParseExact(s, fmts, Inv, DateTimeStyles.None, d) Then Return True
        Return DateTime.TryParse(s, Inv, DateTimeStyles.None, d)
    End Function

    ''' <summary>Datetimes are stored as text 'yyyy-MM-dd HH:mm:ss[.fff]' (milliseconds only when not
    ''' zero, so the code's 'yyyy-MM-dd HH:mm:ss' literals compare equal and sort right).</summary>
    Public Shared Function FormatDate(d As DateTime) As String
        Return d.ToString(If(d.Millisecond = 0, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff"), Inv)
    End Function

    Private Shared Function DateAdd3(unit As Object, n As Object, d As Object) As Object
        Dim dt As DateTime
        If IsNull(n) OrElse Not ParseDate(d, dt) Then Return Nothing
        Dim k = CInt(Val(n))
        Select Case CStr(unit).ToLowerInvariant()
            Case "year", "yy", "yyyy" : dt = dt.AddYears(k)
            Case "month", "mm", "m" : dt = dt.AddMonths(k)
            Case "day", "dd", "d", "dayofyear", "dy", "y", "weekday", "dw" : dt = dt.AddDays(k)
            Case "week", "wk", "ww" : dt = dt.AddDays(7 * k)
            Case "hour", "hh" : dt = dt.AddHours(k)
            Case "minute", "mi", "n" : dt = dt.AddMinutes(k)
            Case "second", "ss", "s" : dt = dt.AddSeconds(k)
            Case "millisecond", "ms" : dt = dt.AddMilliseconds(k)
            ' Units that SQL Server also accepts, such as quarter, microsecond and nanosecond,
            ' reach this branch and fail.
            Case Else : Throw New SqlFail(155, "'" & CStr(unit) & "' is not a recognized dateadd option.")
        End Select
        Return FormatDate(dt)
    End Function

    Private Shared Function DateDiff3(unit As Object, a As Object, b As Object) As Object
        Dim x, y As DateTime
        If Not ParseDate(a, x) OrElse Not ParseDate(b, y) Then Return Nothing
        Select Case CStr(unit).ToLowerInvariant()
            Case "year", "yy", "yyyy" : Return CLng(y.Year - x.Year)
            Case "month", "mm", "m" : Return CLng((y.Year - x.Year) * 12 + y.Month - x.Month)
            Case "day", "dd", "d" : Return CLng((y.Date - x.Date).TotalDays)
            ' Hours and minutes are counted as whole elapsed spans, not as boundaries crossed as
            ' in SQL Server: from 10:59 to 11:00 the hour difference is 0 here and 1 there.
            Case "hour", "hh" : Return CLng(Math.Floor((y - x).TotalHours))
            Case "minute", "mi", "n" : Return CLng(Math.Floor((y - x).TotalMinutes))
            ' Any other unit, including week and quarter, returns elapsed seconds instead of that
            ' unit. Seconds are also floored spans, so 00:00:00.900 to 00:00:01.100 gives 0 here
            ' where SQL Server gives 1.
            Case Else : Return CLng(Math.Floor((y - x).TotalSeconds))
        End Select
    End Function

    Private Shared Function DatePart(v As Object, part As String) As Object
        Dim d As DateTime
        If Not ParseDate(v, d) Then Return Nothing
        Return CLng(If(part = "y", d.Year, If(part = "m", d.Month, d.Day)))
    End Function

    ' ---------------------------------------------------------------- tokenizer and statement splitter
    Public Shared Function Tokenize(sql As String) As List(Of Tok)
        Dim toks As New List(Of Tok)
        Dim i = 0, n = sql.Length
        While i < n
            Dim c = sql(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> vbLf : i += 1 : End While
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2)
                i = If(e < 0, n, e + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1
                toks.Add(New Tok(TK.Str, ReadQuoted(sql, i, "'"c, "'"c)))
            ElseIf c = "["c Then
                toks.Add(New Tok(TK.Ident, ReadQuoted(sql, i, "["c, "]"c)))
            ElseIf c = """"c Then
                toks.Add(New Tok(TK.Ident, ReadQuoted(sql, i, """"c, """"c)))
            ElseIf c = "0"c AndAlso i + 1 < n AndAlso (sql(i + 1) = "x"c OrElse sql(i + 1) = "X"c) Then
                Dim st = i + 2
                i = st
                While i < n AndAlso Uri.IsHexDigit(sql(i)) : i += 1 : End While
                toks.Add(New Tok(TK.Num, "X'" & sql.Substring(st, i - st) & "'"))   ' binary literal 0x0102
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                Dim st = i
                While i < n AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                If i < n AndAlso (sql(i) = "e"c OrElse sql(i) = "E"c) AndAlso i + 1 < n AndAlso (Char.IsDigit(sql(i + 1)) OrElse sql(i + 1) = "-"c OrElse sql(i + 1) = "+"c) Then
                    i += 2
                    While i < n AndAlso Char.IsDigit(sql(i)) : i += 1 : End While
                End If
                toks.Add(New Tok(TK.Num, sql.Substring(st, i - st)))
            ElseIf c = "@"c OrElse Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                Dim st = i
                i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse "_@#$".IndexOf(sql(i)) >= 0) : i += 1 : End While
                toks.Add(New Tok(If(c = "@"c, TK.Var, TK.Word), sql.Substring(st, i - st)))
            Else
                Dim two = If(i + 1 < n, sql.Substring(i, 2), "")
                If two = "<>" OrElse two = "<=" OrElse two = ">=" OrElse two = "!=" OrElse two = "||" Then
                    toks.Add(New Tok(TK.Sym, two)) : i += 2
                Else
                    toks.Add(New Tok(TK.Sym, c.ToString())) : i += 1
                End If
            End If
        End While
        Return toks
    End Function

    Private Shared Function ReadQuoted(sql As String, ByRef i As Integer, open As Char, close As Char) As String
        Dim sb As New StringBuilder
        i += 1
        While i < sql.Length
            If sql(i) = close Then
                If i + 1 < sql.Length AndAlso sql(i + 1) = close Then
                    sb.Append(close) : i += 2 : Continue While
                End If
                i += 1
                Return sb.ToString()
            End If
            sb.Append(sql(i)) : i += 1
        End While
        Throw New SqlFail(105, "Unclosed quotation mark after the character string '" & sb.ToString() & "'.")
    End Function

    Shared ReadOnly Starters As New HashSet(Of String)({"INSERT", "DELETE", "CREATE", "ALTER", "DROP", "IF", "ELSE", "BACKUP",
        "DECLARE", "PRINT", "EXEC", "EXECUTE", "TRUNCATE", "USE", "COMMIT", "ROLLBACK", "BEGIN", "END", "UPDATE", "SET", "SELECT"})

    ''' <summary>Splits a batch into statements: T-SQL needs no semicolons between them.</summary>
    Public Shared Function SplitStatements(toks As List(Of Tok)) As List(Of List(Of Tok))
        Dim res As New List(Of List(Of Tok))
        Dim cur As New List(Of Tok)
        Dim depth = 0, caseDepth = 0
        For Each t In toks
            If t.IsSym(";") AndAlso depth = 0 Then
                If cur.Count > 0 Then res.Add(cur) : cur = New List(Of Tok)
                Continue For
            End If
            If depth = 0 AndAlso cur.Count > 0 AndAlso t.Kind = TK.Word AndAlso StartsStatement(t.U, cur, caseDepth) Then
                res.Add(cur) : cur = New List(Of Tok)
            End If
            cur.Add(t)
            If t.IsSym("(") Then depth += 1
            If t.IsSym(")") Then depth -= 1
            If t.U = "CASE" Then caseDepth += 1
            If t.U = "END" AndAlso caseDepth > 0 Then caseDepth -= 1
        Next
        If cur.Count > 0 Then res.Add(cur)
        Return res
    End Function

    Private Shared Function StartsStatement(u As String, cur As List(Of Tok), caseDepth As Integer) As Boolean
        Dim first = cur(0).U, prev = cur(cur.Count - 1)
        If first = "ELSE" OrElse first = "END" Then Return True
        If first = "BEGIN" AndAlso cur.Count = 1 Then Return u <> "TRAN" AndAlso u <> "TRANSACTION"
        If Not Starters.Contains(u) Then Return False
        Select Case u
            Case "END" : Return caseDepth = 0
            Case "ELSE" : Return caseDepth = 0
            Case "DELETE", "UPDATE", "INSERT" : Return prev.U <> "ON" AndAlso prev.U <> "FOR" AndAlso prev.U <> "OF"
            Case "SET"
                If first = "UPDATE" Then Return cur.Exists(Function(x) x.U = "SET")
                Return True
            Case "SELECT"
                If prev.U = "UNION" OrElse prev.U = "ALL" OrElse prev.U = "EXCEPT" OrElse prev.U = "INTERSECT" Then Return False
                If first = "INSERT" Then Return cur.Exists(Function(x) x.U = "SELECT" OrElse x.U = "VALUES")
                Return True
        End Select
        Return True
    End Function

    ' ---------------------------------------------------------------- running a batch
    ''' <summary>Runs one batch. Results are appended as statements finish; a failing statement
    ''' throws SqlFail and the rest of the batch is not run.</summary>
    Public Sub ExecuteBatch(sql As String, prms As Dictionary(Of String, Object), res As List(Of StmtResult))
        params = If(prms, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase))
        results = res
        ' schema caches are dropped when any connection changed the schema
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = "PRAGMA schema_version"
            Dim v = CLng(cmd.ExecuteScalar())
            If v <> schemaVersion Then textCols = Nothing : identCols = Nothing : declTypes = Nothing : schemaVersion = v
        End Using
        Dim stmts = SplitStatements(Tokenize(sql))
        Dim i = 0
        While i < stmts.Count
            i = ExecUnit(stmts, i, True)
        End While
    End Sub

    ''' <summary>Runs (or, with run False, only skips) one statement, IF or BEGIN...END block;
    ''' returns the index after it.</summary>
    Private Function ExecUnit(stmts As List(Of List(Of Tok)), i As Integer, run As Boolean) As Integer
        If i >= stmts.Count Then Throw New SqlFail(102, "Incorrect syntax near the end of the batch.")
        Dim s = stmts(i), kw = s(0).U
        If kw = "IF" Then
            Dim cond = run AndAlso EvalCondition(s.GetRange(1, s.Count - 1))
            Dim nxt = ExecUnit(stmts, i + 1, run AndAlso cond)
            If nxt < stmts.Count AndAlso stmts(nxt)(0).U = "ELSE" AndAlso stmts(nxt).Count = 1 Then
                nxt = ExecUnit(stmts, nxt + 1, run AndAlso Not cond)
            End If
            Return nxt
        ElseIf kw = "BEGIN" AndAlso s.Count = 1 Then
            Dim j = i + 1
            While j < stmts.Count AndAlso Not (stmts(j)(0).U = "END" AndAlso stmts(j).Count = 1)
                j = ExecUnit(stmts, j, run)
            End While
            If j >= stmts.Count Then Throw New SqlFail(102, "Incorrect syntax near 'BEGIN'.")
            Return j + 1
        ElseIf kw = "ELSE" OrElse kw = "END" Then
            Throw New SqlFail(156, "Incorrect syntax near the keyword '" & s(0).Text & "'.")
        End If
        If run Then ExecStatement(s)
        Return i + 1
    End Function

    Private Function EvalCondition(cond As List(Of Tok)) As Boolean
        Using cmd = NewCommand("SELECT CASE WHEN " & Translate(cond) & " THEN 1 ELSE 0 END")
            Return CLng(cmd.ExecuteScalar()) = 1
        End Using
    End Function

    Private Sub ExecStatement(s As List(Of Tok))
        Dim kw = s(0).U
        Dim second = If(s.Count > 1, s(1).U, "")
        Select Case kw
            Case "SET"
                ' Every SET succeeds, but only FMTONLY, NO_BROWSETABLE and NOCOUNT are read.
                ' Variable assignments and other options such as DATEFORMAT change nothing here,
                ' unlike in SQL Server.
                DoSet(s) : results.Add(New StmtResult)
            Case "USE", "PRINT", "CHECKPOINT"
                ' USE does not switch to another database file here, and PRINT sends no message,
                ' though SQL Server does both.
                results.Add(New StmtResult)
            Case "BEGIN", "COMMIT", "ROLLBACK"   ' BEGIN TRAN[SACTION], COMMIT [TRAN], ROLLBACK [TRAN]
                Try
                    Exec(If(kw = "BEGIN", "BEGIN", kw))
                Catch ex As SqlFail
                    ' SQLite cannot nest transactions, so a second BEGIN TRAN while one is open
                    ' also lands here as error 3902, whereas SQL Server accepts it and raises
                    ' @@TRANCOUNT.
                    Throw New SqlFail(3902, "The " & kw & " TRANSACTION request has no corresponding BEGIN TRANSACTION.")
                End Try
                results.Add(New StmtResult)
            Case "CREATE"
                If FmtOnly Then results.Add(New StmtResult) : Return
                If second = "TABLE" Then CreateTable(s) Else RunSql(Translate(StripStorage(s)), kw)
                textCols = Nothing : identCols = Nothing : declTypes = Nothing
            Case "ALTER"
                If FmtOnly Then results.Add(New StmtResult) : Return
                AlterTable(s)
                textCols = Nothing : identCols = Nothing : declTypes = Nothing
            Case "DROP"
                If FmtOnly Then results.Add(New StmtResult) : Return
                RunSql(Translate(s), kw)
                textCols = Nothing : identCols = Nothing : declTypes = Nothing
            Case "BACKUP"
                If Not FmtOnly Then Backup(s)
                results.Add(New StmtResult)
            Case "TRUNCATE"
                ' Rows are removed with a plain DELETE, so IDENTITY numbering carries on from the
                ' value kept in identity$, while SQL Server's TRUNCATE TABLE restarts it at the
                ' seed.
                RunSql("DELETE FROM " & Emit(s.GetRange(2, s.Count - 2)), "DELETE")
            Case "SELECT", "INSERT", "UPDATE", "DELETE", "WITH"
                RunSql(Translate(s), kw)
            Case Else
                ' DECLARE, EXEC and every other statement not listed above fail with error 2812,
                ' the number SQL Server uses for a missing stored procedure.
                Throw New SqlFail(2812, "Statement '" & s(0).Text & "' is not supported by the stand-in.")
        End Select
    End Sub

    Private Sub DoSet(s As List(Of Tok))
        If s.Count < 3 OrElse s(1).Kind <> TK.Word Then Return
        Dim onOff = s(s.Count - 1).U = "ON"
        For k = 1 To s.Count - 2
            Select Case s(k).U
                Case "FMTONLY" : FmtOnly = onOff
                Case "NO_BROWSETABLE" : NoBrowseTable = onOff
                Case "NOCOUNT" : NoCount = onOff
            End Select
        Next
    End Sub

    Private Function NewCommand(sql As String) As SqliteCommand
        Dim cmd = Conn.CreateCommand()
        cmd.CommandText = sql
        For Each kv In params
            If sql.IndexOf(kv.Key, StringComparison.OrdinalIgnoreCase) >= 0 Then
                cmd.Parameters.AddWithValue(kv.Key.ToLowerInvariant(), SqliteValue(kv.Value))
            End If
        Next
        Return cmd
    End Function

    Private Shared Function SqliteValue(v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
        If TypeOf v Is DateTime Then Return FormatDate(v)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is Decimal Then
            Dim m = CDec(v)
            ' Decimals become 64-bit integers when whole and doubles otherwise, so a value like
            ' 0.1 loses the exact decimal arithmetic that SQL Server keeps.
            If m = Decimal.Truncate(m) AndAlso Math.Abs(m) < 9.2E+18D Then Return CLng(m)
            Return CDbl(m)
        End If
        ' A string parameter shaped like a date is rewritten to the stored yyyy-MM-dd HH:mm:ss
        ' form even when it goes into a text column, where SQL Server would keep the characters as
        ' sent.
        If TypeOf v Is String AndAlso DateLit.IsMatch(CStr(v)) Then
            Dim d As DateTime
            If ParseDate(v, d) Then Return FormatDate(d)
        End If
        Return v
    End Function

    Private Shared Function CurCmdFor(kw As String) As Integer
        Select Case kw
            Case "SELECT", "WITH" : Return &HC1
            Case "INSERT" : Return &HC3
            Case "DELETE" : Return &HC4
            Case "UPDATE" : Return &HC5
            Case Else : Return 0
        End Select
    End Function

    Private Sub RunSql(sql As String, kw As String)
        Dim res As New StmtResult With {.CurCmd = CurCmdFor(kw), .FmtOnly = FmtOnly, .KeyInfo = NoBrowseTable}
        If FmtOnly AndAlso kw <> "SELECT" AndAlso kw <> "WITH" Then results.Add(res) : Return
        Try
            Using cmd = NewCommand(sql)
                If kw = "SELECT" OrElse kw = "WITH" Then
                    Using r = cmd.ExecuteReader()
                        If r.FieldCount > 0 Then
                            res.Cols = Describe(r)
                            If Not FmtOnly Then
                                While r.Read()
                                    Dim row(r.FieldCount - 1) As Object
                                    r.GetValues(row)
                                    res.Rows.Add(row)
                                End While
                            End If
                            Infer(res)
                            res.Count = res.Rows.Count
                        End If
                    End Using
                Else
                    res.Count = cmd.ExecuteNonQuery()
                End If
            End Using
        Catch ex As SqliteException
            Throw MapError(ex, sql)
        End Try
        results.Add(res)
    End Sub

    Private Shared Function MapError(ex As SqliteException, sql As String) As SqlFail
        Dim m = ex.Message, x As Match
        x = Regex.Match(m, "no such table: (?:\w+\.)?([\w$#]+)")
        If x.Success Then Return New SqlFail(208, "Invalid object name '" & x.Groups(1).Value & "'.")
        x = Regex.Match(m, "no such column: ([\w$#.]+)")
        If x.Success Then Return New SqlFail(207, "Invalid column name '" & x.Groups(1).Value & "'.")
        x = Regex.Match(m, "table ""?(\w+)""? already exists")
        If x.Success Then Return New SqlFail(2714, "There is already an object named '" & x.Groups(1).Value & "' in the database.")
        x = Regex.Match(m, "duplicate column name: ([\w$#]+)")
        If x.Success Then Return New SqlFail(2705, "Column names in each table must be unique. Column name '" & x.Groups(1).Value & "' is specified more than once.")
        x = Regex.Match(m, "UNIQUE constraint failed: (\w+)\.")
        ' Every UNIQUE failure is reported as PRIMARY KEY violation 2627, whether it comes from a
        ' UNIQUE constraint, a unique index or a primary key. SQL Server instead names a UNIQUE
        ' KEY constraint or uses 2601 for a unique index.
        If x.Success Then Return New SqlFail(2627, "Violation of PRIMARY KEY constraint. Cannot insert duplicate key in object 'dbo." & x.Groups(1).Value & "'. The statement has been terminated.", 14)
        x = Regex.Match(m, "NOT NULL constraint failed: (\w+)\.(\w+)")
        ' The message says INSERT fails even when an UPDATE set the NULL, while SQL Server names
        ' the statement that failed.
        If x.Success Then Return New SqlFail(515, "Cannot insert the value NULL into column '" & x.Groups(2).Value & "', table '" & x.Groups(1).Value & "'; column does not allow nulls. INSERT fails.")
        x = Regex.Match(m, "near ""([^""]*)"": syntax error")
        If x.Success Then Return New SqlFail(102, "Incorrect syntax near '" & x.Groups(1).Value & "'.", 15)
        Return New SqlFail(50000, m.Replace("SQLite Error ", "").Trim())
    End Function

    ' ---------------------------------------------------------------- result column types
    Private Function Describe(r As SqliteDataReader) As List(Of ColInfo)
        Dim cols As New List(Of ColInfo)
        Dim st As DataTable = Nothing
        Try
            st = r.GetSchemaTable()
        Catch
        End Try
        For i = 0 To r.FieldCount - 1
            Dim c As New ColInfo With {.Name = r.GetName(i)}
            If st IsNot Nothing AndAlso i < st.Rows.Count Then
                Dim row = st.Rows(i)
                Dim baseCol = TryCast(GetCell(row, "BaseColumnName"), String)
                Dim baseTab = TryCast(GetCell(row, "BaseTableName"), String)
                If Not String.IsNullOrEmpty(baseCol) AndAlso Not String.IsNullOrEmpty(baseTab) Then
                    c.BaseColumn = baseCol : c.BaseTable = baseTab
                    MapDecl(DeclType(baseTab, baseCol), c)
                    c.IsKey = GetCell(row, "IsKey") IsNot Nothing AndAlso CBool(GetCell(row, "IsKey"))
                    c.Identity = IdentityColumns().Contains((baseTab & "." & baseCol).ToLowerInvariant())
                End If
            End If
            cols.Add(c)
        Next
        Return cols
    End Function

    Private declTypes As Dictionary(Of String, String)

    ''' <summary>Declared (T-SQL) type of table.column, as written in CREATE TABLE.</summary>
    Private Function DeclType(table As String, col As String) As String
        If declTypes Is Nothing Then
            declTypes = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Using cmd = Conn.CreateCommand()
                cmd.CommandText = "SELECT m.name, p.name, p.type FROM sqlite_master m, pragma_table_info(m.name) p WHERE m.type='table'"
                Using r = cmd.ExecuteReader()
                    While r.Read() : declTypes(r.GetString(0) & "." & r.GetString(1)) = r.GetString(2) : End While
                End Using
            End Using
        End If
        Dim t As String = Nothing
        declTypes.TryGetValue(table & "." & col, t)
        Return t
    End Function

    Private Shared Function GetCell(row As DataRow, name As String) As Object
        If Not row.Table.Columns.Contains(name) OrElse TypeOf row(name) Is DBNull Then Return Nothing
        Return row(name)
    End Function

    Public Shared Sub MapDecl(decl As String, c As ColInfo)
        If String.IsNullOrEmpty(decl) Then Return
        Dim d = decl.ToLowerInvariant().Trim()
        Dim args = ""
        Dim p = d.IndexOf("(")
        If p >= 0 Then args = d.Substring(p + 1).TrimEnd(")"c, " "c) : d = d.Substring(0, p).Trim()
        d = d.Trim(""""c, "["c, "]"c)
        Dim a = args.Split(","c)
        Select Case d
            Case "bit" : c.Kind = ColKind.Bit
            Case "tinyint" : c.Kind = ColKind.Int : c.Size = 1
            Case "smallint" : c.Kind = ColKind.Int : c.Size = 2
            Case "int" : c.Kind = ColKind.Int : c.Size = 4
            Case "integer", "bigint" : c.Kind = ColKind.Int : c.Size = 8
            Case "numeric", "decimal"
                c.Kind = ColKind.Numeric
                c.Prec = If(Val(a(0)) > 0, CInt(Val(a(0))), 18)
                c.Scale = If(a.Length > 1, CInt(Val(a(1))), 0)
            Case "money" : c.Kind = ColKind.Numeric : c.Prec = 19 : c.Scale = 4
            Case "smallmoney" : c.Kind = ColKind.Numeric : c.Prec = 10 : c.Scale = 4
            Case "float", "double" : c.Kind = ColKind.Float : c.Size = 8
            Case "real" : c.Kind = ColKind.Float : c.Size = 4
            Case "datetime", "smalldatetime", "date", "datetime2", "datetimeoffset" : c.Kind = ColKind.DateTime
            Case "image", "blob" : c.Kind = ColKind.Binary : c.IsMax = True
            Case "varbinary", "binary", "timestamp", "rowversion" : c.Kind = ColKind.Binary : c.IsMax = (args = "max" OrElse Val(args) > 8000)
            Case "text", "ntext", "xml" : c.Kind = ColKind.Text : c.IsMax = True
            ' uniqueidentifier and time come out as text columns rather than as SQL Server's own
            ' guid and time types.
            Case "nvarchar", "varchar", "nchar", "char", "uniqueidentifier", "sysname", "time"
                c.Kind = ColKind.Text : c.IsMax = (args = "max" OrElse Val(args) > 4000)   ' (max) is stored as (2147483647)
        End Select
    End Sub

    ''' <summary>Columns without a declared type (expressions) get a type from their values.</summary>
    Private Shared Sub Infer(res As StmtResult)
        For i = 0 To res.Cols.Count - 1
            Dim c = res.Cols(i), col = i
            Dim known = c.Kind <> ColKind.Unknown
            Dim hasText = False, hasBlob = False, hasReal = False, hasInt = False, big = False, longText = False
            For Each row In res.Rows
                Dim v = row(i)
                If TypeOf v Is String Then
                    hasText = True : If CStr(v).Length > 4000 Then longText = True
                ElseIf TypeOf v Is Byte() Then
                    hasBlob = True : If CType(v, Byte()).Length > 8000 Then longText = True
                ElseIf TypeOf v Is Double Then
                    hasReal = True
                ElseIf TypeOf v Is Long Then
                    hasInt = True : If CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue Then big = True
                End If
            Next
            If known Then
                If (c.Kind = ColKind.Text OrElse c.Kind = ColKind.Binary) AndAlso longText Then c.IsMax = True
                Continue For
            End If
            If hasText AndAlso Not hasBlob AndAlso Not hasReal AndAlso Not hasInt AndAlso
               res.Rows.All(Function(r) Not TypeOf r(col) Is String OrElse StoredDate.IsMatch(CStr(r(col)))) Then
                ' An expression whose text values all have the stored date shape is reported as
                ' datetime, so even a plain string literal of that shape is described as a
                ' datetime column.
                c.Kind = ColKind.DateTime   ' getdate(), dateadd(), max(datetime column) ...
            ElseIf hasText Then
                c.Kind = ColKind.Text : c.IsMax = longText
            ElseIf hasBlob Then
                c.Kind = ColKind.Binary : c.IsMax = longText
            ElseIf hasReal Then
                c.Kind = ColKind.Float : c.Size = 8
            ElseIf hasInt Then
                c.Kind = ColKind.Int : c.Size = If(big, 8, 4)
            Else
                ' A column with no typed value, such as an all-NULL expression, is described as
                ' text here, where SQL Server types a bare NULL as int.
                c.Kind = ColKind.Text
            End If
        Next
    End Sub

    ' ---------------------------------------------------------------- schema helpers
    Private Function TableColumns(table As String) As List(Of String)
        Dim cols As New List(Of String)
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = "SELECT name FROM pragma_table_info($t)"
            cmd.Parameters.AddWithValue("$t", table)
            Using r = cmd.ExecuteReader()
                While r.Read() : cols.Add(r.GetString(0)) : End While
            End Using
        End Using
        Return cols
    End Function

    Private Function TextColumns() As Dictionary(Of String, Boolean)
        If textCols IsNot Nothing Then Return textCols
        textCols = New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = "SELECT p.name, p.type FROM sqlite_master m, pragma_table_info(m.name) p WHERE m.type='table'"
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim c As New ColInfo
                    MapDecl(r.GetString(1), c)
                    Dim isText = (c.Kind = ColKind.Text)
                    Dim name = r.GetString(0)
                    textCols(name) = If(textCols.ContainsKey(name), textCols(name) AndAlso isText, isText)
                End While
            End Using
        End Using
        Return textCols
    End Function

    ''' <summary>IDENTITY columns are kept by triggers named ident$table$column.</summary>
    Private Function IdentityColumns() As HashSet(Of String)
        If identCols IsNot Nothing Then Return identCols
        identCols = New HashSet(Of String)
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = "SELECT name FROM sqlite_master WHERE type='trigger' AND name LIKE 'ident$%'"
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim p = r.GetString(0).Split("$"c)
                    identCols.Add((p(1) & "." & p(2)).ToLowerInvariant())
                End While
            End Using
        End Using
        Return identCols
    End Function

    Private Function TableExists(name As String) As Boolean
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = "SELECT count(*) FROM sqlite_master WHERE type IN ('table','view') AND name=$n COLLATE NOCASE"
            cmd.Parameters.AddWithValue("$n", name)
            Return CLng(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    Private Sub Exec(sql As String)
        Try
            Using cmd = Conn.CreateCommand()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As SqliteException
            Throw MapError(ex, sql)
        End Try
    End Sub

    Private Shared Function Q(name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function

    ''' <summary>Last part of a possibly qualified name (dbo.T, [db].[dbo].[T]) starting at i.</summary>
    Private Shared Function ReadName(s As List(Of Tok), ByRef i As Integer) As String
        Dim name = s(i).Text
        i += 1
        While i + 1 < s.Count AndAlso s(i).IsSym(".") AndAlso s(i + 1).IsName
            name = s(i + 1).Text : i += 2
        End While
        Return name
    End Function

    Private Shared Function MatchParen(s As List(Of Tok), open As Integer) As Integer
        Dim depth = 0
        For k = open To s.Count - 1
            If s(k).IsSym("(") Then depth += 1
            If s(k).IsSym(")") Then
                depth -= 1
                If depth = 0 Then Return k
            End If
        Next
        Throw New SqlFail(102, "Incorrect syntax: missing ')'.")
    End Function

    ''' <summary>Splits tokens from..to (exclusive) on commas outside parentheses.</summary>
    Private Shared Function SplitCommas(s As List(Of Tok), from As Integer, upto As Integer) As List(Of List(Of Tok))
        Dim parts As New List(Of List(Of Tok)) From {New List(Of Tok)}
        Dim depth = 0
        For k = from To upto - 1
            If s(k).IsSym("(") Then depth += 1
            If s(k).IsSym(")") Then depth -= 1
            If depth = 0 AndAlso s(k).IsSym(",") Then parts.Add(New List(Of Tok)) : Continue For
            parts(parts.Count - 1).Add(s(k))
        Next
        parts.RemoveAll(Function(p) p.Count = 0)
        Return parts
    End Function

    ''' <summary>Drops CLUSTERED/NONCLUSTERED, ON [PRIMARY], WITH (...) storage options.</summary>
    Private Shared Function StripStorage(s As List(Of Tok)) As List(Of Tok)
        Dim o As New List(Of Tok)
        Dim k = 0
        While k < s.Count
            Dim t = s(k)
            If t.U = "CLUSTERED" OrElse t.U = "NONCLUSTERED" Then k += 1 : Continue While
            If (t.U = "ON" OrElse t.U = "TEXTIMAGE_ON") AndAlso k + 1 < s.Count AndAlso s(k + 1).IsName AndAlso
               (s(k + 1).Text.ToUpperInvariant() = "PRIMARY" OrElse s(k + 1).Kind = TK.Ident) AndAlso (k + 2 >= s.Count OrElse Not s(k + 2).IsSym("(")) AndAlso
               (k + 2 >= s.Count OrElse Not s(k + 2).IsSym(".")) Then
                k += 2 : Continue While
            End If
            If t.U = "WITH" AndAlso k + 1 < s.Count AndAlso s(k + 1).IsSym("(") Then k = MatchParen(s, k + 1) + 1 : Continue While
            o.Add(t) : k += 1
        End While
        Return o
    End Function

    ' ---------------------------------------------------------------- DDL
    Private Class ColDef
        Public Name As String
        Public Sql As String
        Public Identity As Boolean
        Public PrimaryKey As Boolean
    End Class

    Private Function BuildColumn(p As List(Of Tok)) As ColDef
        Dim cd As New ColDef With {.Name = p(0).Text}
        Dim k = 1
        Dim typ = ""
        If k < p.Count AndAlso p(k).IsName AndAlso Not p(k).U.Equals("IDENTITY") Then
            typ = p(k).Text : k += 1
            If k < p.Count AndAlso p(k).IsSym("(") Then
                Dim e = MatchParen(p, k)
                typ &= "(" & String.Join(",", p.GetRange(k + 1, e - k - 1).Where(Function(x) Not x.IsSym(",")).Select(Function(x) If(x.U = "MAX", "2147483647", x.Text))) & ")"
                k = e + 1
            End If
        End If
        Dim ci As New ColInfo
        MapDecl(typ, ci)
        Dim sb As New StringBuilder(Q(cd.Name) & " " & typ)
        ' NOCASE folds only ASCII letters and compares trailing spaces, so 'é' and 'É' differ
        ' here, as do 'a' and 'a '. SQL Server's usual case-insensitive collations treat both
        ' pairs as equal.
        If ci.Kind = ColKind.Text Then sb.Append(" COLLATE NOCASE")
        Dim notNull = False
        While k < p.Count
            Dim u = p(k).U
            If u = "IDENTITY" Then
                cd.Identity = True : k += 1
                ' The seed and increment in IDENTITY(seed, increment) are skipped, so numbering
                ' starts at 1 and steps by 1 whatever they say.
                If k < p.Count AndAlso p(k).IsSym("(") Then k = MatchParen(p, k) + 1
            ElseIf u = "NOT" AndAlso k + 1 < p.Count AndAlso p(k + 1).U = "NULL" Then
                notNull = True : k += 2
            ElseIf u = "NULL" Then
                k += 1
            ElseIf u = "CONSTRAINT" Then
                k += 2
            ElseIf u = "PRIMARY" Then
                cd.PrimaryKey = True : k += 2
            ElseIf u = "UNIQUE" Then
                sb.Append(" UNIQUE") : k += 1
            ElseIf u = "DEFAULT" Then
                Dim st = k + 1, e = st
                If e < p.Count AndAlso p(e).IsSym("(") Then
                    e = MatchParen(p, e) + 1
                Else
                    e += 1
                    If e < p.Count AndAlso p(e).IsSym("(") Then e = MatchParen(p, e) + 1
                End If
                Dim expr = Translate(p.GetRange(st, e - st))
                sb.Append(" DEFAULT (" & expr & ")")
                k = e
            ElseIf u = "COLLATE" Then
                k += 2
            ElseIf u = "CLUSTERED" OrElse u = "NONCLUSTERED" OrElse u = "ROWGUIDCOL" OrElse u = "SPARSE" OrElse u = "ASC" OrElse u = "DESC" Then
                k += 1
            Else
                k += 1   ' anything else (CHECK, REFERENCES details) is accepted and ignored
                If k < p.Count AndAlso p(k).IsSym("(") Then k = MatchParen(p, k) + 1
            End If
        End While
        If notNull AndAlso Not cd.Identity Then sb.Append(" NOT NULL")
        cd.Sql = sb.ToString()
        Return cd
    End Function

    ''' <summary>IDENTITY: a trigger numbers rows inserted without a value; the last number given
    ''' per table is kept in "identity$" so numbers are not reused after deletes.</summary>
    Private Sub IdentityTrigger(table As String, col As String)
        Exec("CREATE TABLE IF NOT EXISTS ""identity$"" (tbl TEXT PRIMARY KEY, last INTEGER)")
        Dim t = "'" & table.Replace("'", "''") & "'"
        ' The trigger only fills NULLs, so an explicit value in an IDENTITY column is stored as
        ' given, which SQL Server refuses unless IDENTITY_INSERT is ON.
        Exec("CREATE TRIGGER " & Q("ident$" & table & "$" & col) & " AFTER INSERT ON " & Q(table) &
             " FOR EACH ROW WHEN NEW." & Q(col) & " IS NULL BEGIN" &
             " INSERT OR IGNORE INTO ""identity$"" VALUES (" & t & ", 0);" &
             " UPDATE ""identity$"" SET last = max(last, (SELECT IFNULL(MAX(" & Q(col) & "),0) FROM " & Q(table) & ")) + 1 WHERE tbl = " & t & ";" &
             " UPDATE " & Q(table) & " SET " & Q(col) & " = (SELECT last FROM ""identity$"" WHERE tbl = " & t & ") WHERE rowid = NEW.rowid; END")
    End Sub

    Private Sub CreateTable(s As List(Of Tok))
        Dim i = 2
        Dim table = ReadName(s, i)
        If i >= s.Count OrElse Not s(i).IsSym("(") Then Throw New SqlFail(102, "Incorrect syntax near '" & table & "'.")
        If TableExists(table) Then Throw New SqlFail(2714, "There is already an object named '" & table & "' in the database.")
        Dim e = MatchParen(s, i)
        Dim defs As New List(Of String), pk As New List(Of String), idents As New List(Of String)
        For Each part In SplitCommas(s, i + 1, e)
            Dim k = 0
            If part(0).U = "CONSTRAINT" Then k = 2
            Dim u = If(k < part.Count, part(k).U, "")
            If u = "PRIMARY" OrElse u = "UNIQUE" Then
                Dim op = part.FindIndex(k, Function(x) x.IsSym("("))
                Dim cp = MatchParen(part, op)
                Dim names = SplitCommas(part, op + 1, cp).Select(Function(c) Q(c(0).Text))
                If u = "PRIMARY" Then pk.AddRange(names) Else defs.Add("UNIQUE (" & String.Join(",", names) & ")")
            ElseIf u = "FOREIGN" OrElse u = "CHECK" Then
                ' accepted, not enforced
            Else
                Dim cd = BuildColumn(part)
                defs.Add(cd.Sql)
                If cd.PrimaryKey Then pk.Add(Q(cd.Name))
                If cd.Identity Then idents.Add(cd.Name)
            End If
        Next
        If pk.Count > 0 Then defs.Add("PRIMARY KEY (" & String.Join(",", pk) & ")")
        Exec("CREATE TABLE " & Q(table) & " (" & String.Join(", ", defs) & ")")
        For Each c In idents : IdentityTrigger(table, c) : Next
        results.Add(New StmtResult)
    End Sub

    Private Sub AlterTable(s As List(Of Tok))
        Dim i = 2
        Dim table = ReadName(s, i)
        If Not TableExists(table) Then Throw New SqlFail(4902, "Cannot find the object """ & table & """ because it does not exist or you do not have permissions.")
        If i < s.Count AndAlso s(i).U = "WITH" Then i += 2            ' WITH CHECK / NOCHECK
        Dim verb = If(i < s.Count, s(i).U, "")
        If verb = "ADD" Then
            Dim parts = SplitCommas(s, i + 1, s.Count)
            If parts.Count > 0 AndAlso parts(0)(0).U = "CONSTRAINT" Then
                For Each p In parts : AddConstraint(table, p) : Next
            Else
                Dim existing = TableColumns(table)
                Dim defs As New List(Of ColDef)
                For Each p In parts
                    If p(0).U = "CONSTRAINT" OrElse p(0).U = "PRIMARY" OrElse p(0).U = "FOREIGN" OrElse p(0).U = "UNIQUE" OrElse p(0).U = "CHECK" Then
                        AddConstraint(table, p) : Continue For
                    End If
                    Dim name = p(0).Text
                    If existing.Exists(Function(x) String.Equals(x, name, StringComparison.OrdinalIgnoreCase)) OrElse
                       defs.Exists(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase)) Then
                        Throw New SqlFail(2705, "Column names in each table must be unique. Column name '" & name & "' in table '" & table & "' is specified more than once.")
                    End If
                    defs.Add(BuildColumn(p))
                Next
                For Each cd In defs
                    Exec("ALTER TABLE " & Q(table) & " ADD COLUMN " & cd.Sql)
                    If cd.Identity Then IdentityTrigger(table, cd.Name)
                Next
            End If
        ElseIf verb = "DROP" AndAlso i + 1 < s.Count AndAlso s(i + 1).U = "COLUMN" Then
            Exec("ALTER TABLE " & Q(table) & " DROP COLUMN " & Q(s(i + 2).Text))
        End If
        ' ALTER COLUMN, DROP CONSTRAINT, CHECK CONSTRAINT ... are accepted and ignored.
        results.Add(New StmtResult)
    End Sub

    Private Sub AddConstraint(table As String, p As List(Of Tok))
        Dim k = If(p(0).U = "CONSTRAINT", 2, 0)
        If k >= p.Count Then Return
        Select Case p(k).U
            Case "DEFAULT"
                Dim forAt = p.FindLastIndex(Function(x) x.U = "FOR")
                If forAt < 0 Then Throw New SqlFail(102, "Incorrect syntax near 'DEFAULT'.")
                Dim col = p(forAt + 1).Text
                If Not TableColumns(table).Exists(Function(x) String.Equals(x, col, StringComparison.OrdinalIgnoreCase)) Then
                    Throw New SqlFail(1752, "Column '" & col & "' in table '" & table & "' is invalid for creating a default constraint.")
                End If
                Dim trig = "default$" & table & "$" & col
                Using cmd = Conn.CreateCommand()
                    cmd.CommandText = "SELECT count(*) FROM sqlite_master WHERE type='trigger' AND name=$n COLLATE NOCASE"
                    cmd.Parameters.AddWithValue("$n", trig)
                    If CLng(cmd.ExecuteScalar()) > 0 Then Throw New SqlFail(1781, "Column already has a DEFAULT bound to it.")
                End Using
                Dim expr = Translate(p.GetRange(k + 1, forAt - k - 1))
                ' The default is applied after the insert to any NULL, so an explicit NULL is also
                ' replaced. A NOT NULL column that relies on this default still rejects inserts
                ' that omit it, because SQLite checks NOT NULL first. SQL Server applies a default
                ' only to omitted columns.
                Exec("CREATE TRIGGER " & Q(trig) & " AFTER INSERT ON " & Q(table) & " FOR EACH ROW WHEN NEW." & Q(col) &
                     " IS NULL BEGIN UPDATE " & Q(table) & " SET " & Q(col) & " = (" & expr & ") WHERE rowid = NEW.rowid; END")
            Case "UNIQUE"
                Dim op = p.FindIndex(k, Function(x) x.IsSym("("))
                Dim names = SplitCommas(p, op + 1, MatchParen(p, op)).Select(Function(c) Q(c(0).Text))
                Dim idx = If(k = 2, p(1).Text, "uq_" & table & "_" & Guid.NewGuid().ToString("N"))
                Exec("CREATE UNIQUE INDEX " & Q(idx) & " ON " & Q(table) & " (" & String.Join(",", names) & ")")
            Case Else
                ' PRIMARY KEY / FOREIGN KEY / CHECK added later: accepted, not enforced
        End Select
    End Sub

    Private Sub Backup(s As List(Of Tok))
        Dim i = 2
        Dim db = ReadName(s, i)
        Dim target = s.FirstOrDefault(Function(t) t.Kind = TK.Str)
        If target Is Nothing Then Throw New SqlFail(102, "Incorrect syntax near 'BACKUP'.")
        If Not File.Exists(DbFile(DataDir, db)) Then Throw New SqlFail(911, "Database '" & db & "' does not exist. Make sure that the name is entered correctly.")
        ' D:\BackupDB\x.bak  ->  <data>/D/BackupDB/x.bak
        Dim rel = target.Text.Replace(":", "").Replace("\", "/").TrimStart("/"c)
        Dim dest = Path.Combine(DataDir, rel)
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(dest)))
        ' An existing backup file is replaced, whereas SQL Server's BACKUP appends to the media
        ' set unless INIT or FORMAT is given.
        If File.Exists(dest) Then File.Delete(dest)
        Using src As New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = DbFile(DataDir, db), .Pooling = False}.ToString()),
              dst As New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = dest, .Pooling = False}.ToString())
            src.Open() : dst.Open()
            src.BackupDatabase(dst)
        End Using
    End Sub

    ' ---------------------------------------------------------------- T-SQL -> SQLite rewriting
    Public Function Translate(src As List(Of Tok)) As String
        Dim s As New List(Of Tok)(src)
        Dim k = 0
        ' table hints:  WITH (NOLOCK)  /  (NOLOCK)
        While k < s.Count
            If s(k).IsSym("(") AndAlso k + 2 < s.Count AndAlso s(k + 1).U = "NOLOCK" AndAlso s(k + 2).IsSym(")") Then
                Dim st = If(k > 0 AndAlso s(k - 1).U = "WITH", k - 1, k)
                s.RemoveRange(st, k + 3 - st) : k = st
            Else
                k += 1
            End If
        End While
        ' dbo.T  ->  T  (one SQLite file per database, no schemas)
        k = 0
        While k + 2 < s.Count
            If s(k).IsName AndAlso s(k).Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso s(k + 1).IsSym(".") AndAlso s(k + 2).IsName Then
                s.RemoveRange(k, 2)
            Else
                k += 1
            End If
        End While
        RewriteValues(s)
        RewriteTop(s)
        If s.Count > 0 AndAlso s(0).U = "UPDATE" Then RewriteUpdateFrom(s)
        Dim texts = TextColumns()
        k = -1
        While k + 1 < s.Count
            k += 1
            Dim t = s(k)
            If t.Kind = TK.Word AndAlso k + 1 < s.Count AndAlso s(k + 1).IsSym("(") Then
                Select Case t.U
                    Case "GETDATE", "SYSDATETIME", "CURRENT_TIMESTAMP"
                        If k + 2 < s.Count AndAlso s(k + 2).IsSym(")") Then
                            ' Only the form with parentheses is caught. CURRENT_TIMESTAMP written
                            ' without them, as T-SQL usually writes it, stays SQLite's own value,
                            ' which is UTC and has no milliseconds.
                            s(k) = New Tok(TK.Word, NowExpr) : s.RemoveRange(k + 1, 2)
                        End If
                    Case "ISNULL" : s(k) = New Tok(TK.Word, "ifnull")
                    Case "SUBSTRING" : s(k) = New Tok(TK.Word, "tsql_substring")
                    Case "DATEADD", "DATEDIFF"
                        If k + 2 < s.Count AndAlso s(k + 2).Kind = TK.Word Then s(k + 2) = New Tok(TK.Str, s(k + 2).Text.ToLowerInvariant())
                End Select
            ElseIf t.Kind = TK.Var Then
                s(k) = New Tok(TK.Var, t.Text.ToLowerInvariant())
            ElseIf t.Kind = TK.Str AndAlso DateLit.IsMatch(t.Text) Then
                Dim d As DateTime
                If ParseDate(t.Text, d) Then s(k) = New Tok(TK.Str, FormatDate(d))
            ElseIf t.IsSym("+") AndAlso k > 0 AndAlso k + 1 < s.Count Then
                ' Concatenation is chosen from string literals and from column names that are text
                ' in every table, not from real types. Two nvarchar variables or function results
                ' joined by + are therefore added as numbers in SQLite, where SQL Server joins
                ' them.
                If IsTextOperand(s, k - 1, texts, True) OrElse IsTextOperand(s, k + 1, texts, False) Then s(k) = New Tok(TK.Sym, "||")
            End If
        End While
        ' a "+" chain that started with text continues as text:  a + ' ' + b
        For k = 2 To s.Count - 1
            If s(k).IsSym("+") AndAlso k >= 2 AndAlso s(k - 2).IsSym("||") AndAlso s(k - 1).Kind <> TK.Num Then s(k) = New Tok(TK.Sym, "||")
        Next
        Return Emit(s)
    End Function

    Private Shared Function IsTextOperand(s As List(Of Tok), k As Integer, texts As Dictionary(Of String, Boolean), left As Boolean) As Boolean
        Dim t = s(k)
        If t.Kind = TK.Str Then Return True
        If t.IsName Then
            If Not left AndAlso k + 2 < s.Count AndAlso s(k + 1).IsSym(".") Then t = s(k + 2)
            Dim isText As Boolean
            Return texts.TryGetValue(t.Text, isText) AndAlso isText
        End If
        Return False
    End Function

    ''' <summary>(values (..),(..)) as em (a,b)  ->  (SELECT column1 AS a, column2 AS b FROM (VALUES (..),(..))) AS em</summary>
    Private Shared Sub RewriteValues(s As List(Of Tok))
        For k = 0 To s.Count - 2
            If Not (s(k).IsSym("(") AndAlso s(k + 1).U = "VALUES") Then Continue For
            Dim e = MatchParen(s, k)
            Dim a = e + 1
            If a < s.Count AndAlso s(a).U = "AS" Then a += 1
            If a + 1 >= s.Count OrElse Not s(a).IsName OrElse Not s(a + 1).IsSym("(") Then Continue For
            Dim ce = MatchParen(s, a + 1)
            Dim names = SplitCommas(s, a + 2, ce)
            Dim repl As New List(Of Tok) From {New Tok(TK.Sym, "("), New Tok(TK.Word, "SELECT")}
            For n = 0 To names.Count - 1
                If n > 0 Then repl.Add(New Tok(TK.Sym, ","))
                repl.Add(New Tok(TK.Word, "column" & (n + 1)))
                repl.Add(New Tok(TK.Word, "AS"))
                repl.Add(New Tok(TK.Ident, names(n)(0).Text))
            Next
            repl.Add(New Tok(TK.Word, "FROM"))
            repl.Add(New Tok(TK.Sym, "("))
            repl.AddRange(s.GetRange(k + 1, e - k - 1))
            repl.Add(New Tok(TK.Sym, ")"))
            repl.Add(New Tok(TK.Sym, ")"))
            repl.Add(New Tok(TK.Word, "AS"))
            repl.Add(s(a))
            s.RemoveRange(k, ce - k + 1)
            s.InsertRange(k, repl)
        Next
    End Sub

    ''' <summary>SELECT [DISTINCT] TOP n ...  ->  SELECT [DISTINCT] ... LIMIT n (at the end of that query).</summary>
    Private Shared Sub RewriteTop(s As List(Of Tok))
        Dim k = 0
        While k < s.Count
            If s(k).U = "TOP" AndAlso k > 0 AndAlso (s(k - 1).U = "SELECT" OrElse s(k - 1).U = "DISTINCT") Then
                Dim n As List(Of Tok), cnt As Integer
                If k + 1 < s.Count AndAlso s(k + 1).IsSym("(") Then
                    Dim e = MatchParen(s, k + 1)
                    n = s.GetRange(k + 2, e - k - 2) : cnt = e - k + 1
                Else
                    n = s.GetRange(k + 1, 1) : cnt = 2
                End If
                s.RemoveRange(k, cnt)
                Dim depth = 0, j = k
                While j < s.Count
                    If s(j).IsSym("(") Then depth += 1
                    If s(j).IsSym(")") Then
                        If depth = 0 Then Exit While
                        depth -= 1
                    End If
                    j += 1
                End While
                s.Insert(j, New Tok(TK.Word, "LIMIT"))
                s.InsertRange(j + 1, n)
            End If
            k += 1
        End While
    End Sub

    ''' <summary>UPDATE T SET T.a=b.a FROM T INNER JOIN (...) AS b ON cond [WHERE w]
    '''   ->  UPDATE T SET a=b.a FROM (...) AS b WHERE (cond) [AND (w)]</summary>
    Private Shared Sub RewriteUpdateFrom(s As List(Of Tok))
        If s.Count < 3 Then Return
        Dim target = s(1).Text
        Dim depth = 0, fromAt = -1, k = 2
        While k < s.Count
            If s(k).IsSym("(") Then depth += 1
            If s(k).IsSym(")") Then depth -= 1
            If depth = 0 AndAlso s(k).U = "FROM" Then fromAt = k : Exit While
            ' SET T.col = ...  ->  SET col = ...
            If depth = 0 AndAlso s(k).IsName AndAlso String.Equals(s(k).Text, target, StringComparison.OrdinalIgnoreCase) AndAlso
               k + 2 < s.Count AndAlso s(k + 1).IsSym(".") AndAlso (s(k - 1).U = "SET" OrElse s(k - 1).IsSym(",")) Then
                s.RemoveRange(k, 2)
            End If
            k += 1
        End While
        If fromAt < 0 OrElse fromAt + 1 >= s.Count Then Return
        Dim p = fromAt + 1
        If Not (s(p).IsName AndAlso String.Equals(s(p).Text, target, StringComparison.OrdinalIgnoreCase)) Then Return
        Dim q = p + 1
        If q < s.Count AndAlso s(q).U = "INNER" Then q += 1
        If q >= s.Count OrElse s(q).U <> "JOIN" Then
            s.RemoveAt(p)   ' FROM T, X  ->  FROM X
            If p < s.Count AndAlso s(p).IsSym(",") Then s.RemoveAt(p) Else s.RemoveAt(fromAt)
            Return
        End If
        s.RemoveRange(p, q - p + 1)
        depth = 0
        Dim onAt = -1, whereAt = -1
        For k = p To s.Count - 1
            If s(k).IsSym("(") Then depth += 1
            If s(k).IsSym(")") Then depth -= 1
            If depth = 0 AndAlso s(k).U = "ON" AndAlso onAt < 0 Then onAt = k
            If depth = 0 AndAlso s(k).U = "WHERE" Then whereAt = k
        Next
        If onAt < 0 Then Return
        If whereAt > onAt Then
            s(whereAt) = New Tok(TK.Word, ") AND (")
            s.Add(New Tok(TK.Sym, ")"))
        End If
        s(onAt) = New Tok(TK.Word, "WHERE (")
        If whereAt < 0 Then s.Add(New Tok(TK.Sym, ")"))
    End Sub

    Public Shared Function Emit(s As List(Of Tok)) As String
        Dim sb As New StringBuilder
        For Each t In s
            If sb.Length > 0 Then sb.Append(" "c)
            Select Case t.Kind
                Case TK.Str : sb.Append("'").Append(t.Text.Replace("'", "''")).Append("'")
                Case TK.Ident : sb.Append(Q(t.Text))
                Case Else : sb.Append(t.Text)
            End Select
        Next
        Return sb.ToString()
    End Function
End Class
