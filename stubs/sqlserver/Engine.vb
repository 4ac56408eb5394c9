' stands in for SQL Server: the storage (SQLite through Mono.Data.Sqlite), the rewriting of the
' program's T-SQL into SQLite SQL, and the encoding of results as TDS tokens.
Imports System.Globalization
Imports Mono.Data.Sqlite

Public Class Engine
    Private ReadOnly conn As SqliteConnection
    Private Shared ReadOnly IC As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    Public Sub New(file As String, schemaFile As String)
        SqliteFunction.RegisterFunction(GetType(FnGetDate))
        SqliteFunction.RegisterFunction(GetType(FnServerProperty))
        SqliteFunction.RegisterFunction(GetType(FnLike))
        SqliteFunction.RegisterFunction(GetType(FnDate))
        conn = New SqliteConnection("Data Source=" & file & ";Version=3;")
        conn.Open()
        Exec("PRAGMA journal_mode=WAL; PRAGMA synchronous=NORMAL;")
        Using cmd As New SqliteCommand("select count(*) from sqlite_master where type='table'", conn)
            If CLng(cmd.ExecuteScalar()) = 0 Then
                CreateSchema(System.IO.File.ReadAllText(schemaFile))
                Console.WriteLine("schema created from " & schemaFile)
            End If
        End Using
    End Sub

    Private Sub Exec(sql As String)
        Using cmd As New SqliteCommand(sql, conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' ---------------------------------------------------------------- schema

    ' Each T-SQL CREATE TABLE becomes a SQLite one. Column types are kept with a "sv_" prefix, so
    ' SQLite still gives them the right affinity, Mono.Data.Sqlite hands back the stored values
    ' untouched, and the result columns can be typed from the declared T-SQL type. Text compares
    ' case-insensitively as in SQL Server. Datetime columns get triggers that store one canonical
    ' text form (and refuse text that is no date, like SQL Server).
    Private Sub CreateSchema(script As String)
        script = Regex.Replace(script, "--[^\n]*", "")
        For Each st In SplitStatements(script)
            Dim m = Regex.Match(st, "^\s*create\s+table\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?\s*\((.*)\)\s*$", IC)
            ' Any statement other than CREATE TABLE in the schema script stops startup here. This
            ' includes views, indexes and ALTER statements, all of which SQL Server would run.
            If Not m.Success Then Throw New Exception("schema: only CREATE TABLE is understood: " & st)
            Dim table = m.Groups(1).Value
            Dim cols As New List(Of String), dates As New List(Of String)
            For Each def In SplitTop(m.Groups(2).Value, ","c)
                Dim c = Regex.Match(def, "^\s*\[?(\w+)\]?\s+(\w+)\s*(\(\s*(\d+|max)\s*(,\s*\d+\s*)?\))?(.*)$", IC)
                If Not c.Success OrElse Regex.IsMatch(def, "^\s*(primary|unique|constraint|foreign|check)\b", IC) Then
                    cols.Add(def.Trim())
                    Continue For
                End If
                Dim name = c.Groups(1).Value, type = c.Groups(2).Value.ToLower(), rest = c.Groups(6).Value
                ' An IDENTITY column becomes SQLite's autoincrementing primary key. A seed and
                ' step given as IDENTITY(seed, step) are dropped, so numbering starts at 1 and
                ' steps by 1. The column is also made the key, where SQL Server would not make
                ' IDENTITY a primary key by itself.
                If Regex.IsMatch(rest, "\bidentity\b", IC) Then
                    cols.Add(name & " integer PRIMARY KEY AUTOINCREMENT")
                    Continue For
                End If
                Dim sqliteType = "sv_" & type
                If type.Contains("char") OrElse type.Contains("text") Then
                    ' NOCASE folds only the ASCII letters A to Z, so é and É still compare unequal
                    ' here. SQL Server's case-insensitive collations fold accented and other
                    ' non-ASCII letters too.
                    sqliteType &= " COLLATE NOCASE"
                ElseIf type.Contains("binary") OrElse type = "image" Then
                    sqliteType &= " blob"
                ElseIf type.Contains("date") Then
                    dates.Add(name)
                End If
                cols.Add(name & " " & sqliteType & " " & rest.Trim())
            Next
            Exec("CREATE TABLE " & table & " (" & String.Join(", ", cols) & ")")
            If dates.Count > 0 Then
                Dim check = "SELECT RAISE(ABORT,'Conversion failed when converting date and/or time from character string.') WHERE " &
                    String.Join(" OR ", dates.ConvertAll(Function(d) "(NEW." & d & " IS NOT NULL AND svdt(NEW." & d & ") IS NULL)")) & "; " &
                    "UPDATE " & table & " SET " & String.Join(", ", dates.ConvertAll(Function(d) d & "=svdt(" & d & ")")) & " WHERE rowid=NEW.rowid; END"
                Exec("CREATE TRIGGER " & table & "_dt_i AFTER INSERT ON " & table & " BEGIN " & check)
                Exec("CREATE TRIGGER " & table & "_dt_u AFTER UPDATE OF " & String.Join(",", dates) & " ON " & table & " BEGIN " & check)
            End If
        Next
    End Sub

    ' Statements split at ';' and at GO lines, outside quotes.
    Public Shared Function SplitStatements(sql As String) As List(Of String)
        Dim res As New List(Of String)
        For Each part In Regex.Split(sql, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            For Each st In SplitTop(part, ";"c)
                If st.Trim() <> "" Then res.Add(st)
            Next
        Next
        Return res
    End Function

    ' Splits at sep where it is outside quotes and parentheses.
    Private Shared Function SplitTop(s As String, sep As Char) As List(Of String)
        Dim res As New List(Of String)
        Dim depth = 0, start = 0, inQuote = False
        For i = 0 To s.Length - 1
            Dim c = s(i)
            If c = "'"c Then
                inQuote = Not inQuote
            ElseIf Not inQuote Then
                If c = "("c Then depth += 1
                If c = ")"c Then depth -= 1
                If c = sep AndAlso depth = 0 Then
                    res.Add(s.Substring(start, i - start))
                    start = i + 1
                End If
            End If
        Next
        res.Add(s.Substring(start))
        Return res
    End Function

    ' ---------------------------------------------------------------- T-SQL to SQLite

    Public Shared Function Translate(sql As String) As String
        ' String literals are set aside (as \x01n\x02) so the rewrites never touch them.
        Dim lits As New List(Of String)
        Dim sb As New StringBuilder()
        Dim i = 0
        While i < sql.Length
            If sql(i) = "'"c Then
                Dim j = i + 1
                While j < sql.Length
                    If sql(j) = "'"c Then
                        If j + 1 < sql.Length AndAlso sql(j + 1) = "'"c Then j += 1 Else Exit While
                    End If
                    j += 1
                End While
                ' N'..' is the same literal in SQLite
                If sb.Length > 0 AndAlso Char.ToUpper(sb(sb.Length - 1)) = "N"c AndAlso (sb.Length = 1 OrElse Not Char.IsLetterOrDigit(sb(sb.Length - 2))) Then sb.Length -= 1
                lits.Add(sql.Substring(i, Math.Min(j, sql.Length - 1) - i + 1))
                sb.Append(ChrW(1) & (lits.Count - 1) & ChrW(2))
                i = j + 1
            Else
                sb.Append(sql(i))
                i += 1
            End If
        End While
        Dim q = sb.ToString()
        q = Regex.Replace(q, "\bwith\s*\(\s*nolock\s*\)", " ", IC)
        q = Regex.Replace(q, "(\[dbo\]|\bdbo)\s*\.", "", IC)
        q = Regex.Replace(q, "\bisnull\s*\(", "ifnull(", IC)
        ' + next to a string literal joins strings
        q = Regex.Replace(q, "(?<=\x02\s*)\+|\+(?=\s*\x01)", "||")
        q = ValuesAlias(q)
        q = TopToLimit(q)
        q = UpdateFrom(q)
        Return Regex.Replace(q, "\x01(\d+)\x02", Function(m) lits(CInt(m.Groups(1).Value)))
    End Function

    Private Shared Function CloseParen(q As String, open As Integer) As Integer
        Dim depth = 0
        For i = open To q.Length - 1
            If q(i) = "("c Then depth += 1
            If q(i) = ")"c Then
                depth -= 1
                If depth = 0 Then Return i
            End If
        Next
        Return q.Length - 1
    End Function

    ' (values (..),(..)) as em (a,b)  ->  (select column1 as a, column2 as b from (values ...)) as em
    Private Shared Function ValuesAlias(q As String) As String
        Dim start = 0
        Do
            Dim m = Regex.Match(q.Substring(start), "\(\s*values\b", IC)
            If Not m.Success Then Return q
            Dim open = start + m.Index
            Dim close = CloseParen(q, open)
            Dim a = Regex.Match(q.Substring(close + 1), "^\s*as\s+(\w+)\s*\(([^()]*)\)", IC)
            If Not a.Success Then
                start = close + 1
                Continue Do
            End If
            Dim names = a.Groups(2).Value.Split(","c)
            Dim sel As New List(Of String)
            For k = 0 To names.Length - 1
                sel.Add("column" & (k + 1) & " as " & names(k).Trim())
            Next
            Dim head = q.Substring(0, open) & "(select " & String.Join(", ", sel) & " from "
            q = head & q.Substring(open, close - open + 1) & ") as " & a.Groups(1).Value & q.Substring(close + 1 + a.Length)
            start = close + 1 + (head.Length - open)
        Loop
    End Function

    ' select top n ...  ->  select ... LIMIT n (at the end of that select, also inside parentheses)
    Private Shared Function TopToLimit(q As String) As String
        Do
            ' Only a literal number is turned into LIMIT. TOP with a variable, such as TOP (@n),
            ' which SQL Server accepts, is left as written, so SQLite fails on it.
            Dim m = Regex.Match(q, "\bselect\s+(distinct\s+)?top\s*\(?\s*(\d+)\s*\)?\s*", IC)
            If Not m.Success Then Return q
            Dim e = m.Index + m.Length, depth = 0
            While e < q.Length
                If q(e) = "("c Then depth += 1
                If q(e) = ")"c Then depth -= 1
                If depth < 0 Then Exit While
                e += 1
            End While
            Dim body = q.Substring(m.Index + m.Length, e - m.Index - m.Length)
            q = q.Substring(0, m.Index) & "select " & m.Groups(1).Value & body & " LIMIT " & m.Groups(2).Value & " " & q.Substring(e)
        Loop
    End Function

    ' UPDATE T SET T.a=b.a FROM T INNER JOIN (..) AS b ON cond  ->  UPDATE T SET a=b.a FROM (..) AS b WHERE cond
    Private Shared Function UpdateFrom(q As String) As String
        Dim u = Regex.Match(q, "^\s*update\s+\[?(\w+)\]?\s+set\s", IC)
        If Not u.Success Then Return q
        Dim t = u.Groups(1).Value
        Dim j = Regex.Match(q, "^\s*update\s+\[?\w+\]?\s+set\s+(.*?)\s+from\s+\[?(\w+)\]?\s+(?:inner\s+)?join\s+(.*)\s+on\s+(.*)$", IC)
        If j.Success AndAlso String.Equals(j.Groups(2).Value, t, StringComparison.OrdinalIgnoreCase) Then
            q = "update " & t & " set " & j.Groups(1).Value & " from " & j.Groups(3).Value & " where " & j.Groups(4).Value
        End If
        ' SQLite wants plain column names on the left of SET
        Dim s = Regex.Match(q, "^\s*update\s+\w+\s+set\s+(.*?)(?=\s(from|where)\s|$)", IC)
        Dim setPart = Regex.Replace(s.Groups(1).Value, "(?<![\w.])\[?" & t & "\]?\.(\[?\w+\]?)(?=\s*=)", "$1", IC)
        Return q.Substring(0, s.Groups(1).Index) & setPart & q.Substring(s.Groups(1).Index + s.Groups(1).Length)
    End Function

    ' ---------------------------------------------------------------- execution

    ' Runs a batch (or the statement of an sp_executesql call) and returns the reply tokens.
    Public Function Run(sql As String, ps As Dictionary(Of String, Object), rpc As Boolean) As Byte()
        Dim w As New TokenWriter()
        Dim tok = If(rpc, &HFF, &HFD)
        Dim status = 0
        ' A single lock runs every caller's batch on this engine one at a time, whereas SQL Server
        ' runs the batches of different sessions concurrently.
        SyncLock Me
            For Each st In SplitStatements(sql)
                Dim kind = Regex.Match(st, "^\s*(\w*)").Groups(1).Value.ToLower()
                ' SET and USE get a plain DONE and are not run. SET NOCOUNT ON, SET @var = ...
                ' assignments and database switches therefore have no effect here, while SQL
                ' Server applies them.
                If kind = "set" OrElse kind = "use" Then
                    w.Done(tok, 1, 0, 0)
                    Continue For
                End If
                Try
                    Dim q = Translate(st)
                    Using cmd As New SqliteCommand(q, conn)
                        For Each kv In ps
                            If Regex.IsMatch(q, Regex.Escape(kv.Key) & "(?![\w@#$])", RegexOptions.IgnoreCase) Then cmd.Parameters.AddWithValue(kv.Key, ForSqlite(kv.Value))
                        Next
                        Using r = cmd.ExecuteReader()
                            If r.FieldCount > 0 Then
                                w.Done(tok, &H11, &HC1, WriteResult(w, r))
                            Else
                                Dim cur = If(kind = "insert", &HC3, If(kind = "update", &HC5, If(kind = "delete", &HC4, 0)))
                                w.Done(tok, If(cur = 0, 1, &H11), cur, Math.Max(r.RecordsAffected, 0))
                            End If
                        End Using
                    End Using
                Catch ex As Exception
                    Console.WriteLine("error: " & ex.Message & " in: " & st.Trim())
                    w.ErrorToken(ex.Message.Replace(Environment.NewLine, " "))
                    w.Done(tok, 3, 0, 0)
                    status = 2
                    ' The batch ends at the first failing statement. After statement-level errors
                    ' such as a key violation, SQL Server goes on with the next statement unless
                    ' XACT_ABORT is on.
                    Exit For
                End Try
            Next
        End SyncLock
        If rpc Then
            w.B(&H79) : w.I32(0)
            w.Done(&HFE, status, 0, 0)
        Else
            w.Done(&HFD, status, 0, 0)
        End If
        Return w.ToArray()
    End Function

    Private Shared Function ForSqlite(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is DateTime Then Return CanonDate(CDate(v))
        Return v
    End Function

    Public Shared Function CanonDate(d As DateTime) As String
        Return d.ToString(If(d.Millisecond = 0, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff"), CultureInfo.InvariantCulture)
    End Function

    ' Text (or a number of days since 1900) as a date, as SQL Server converts it. ISO text with an
    ' offset (a device's raw event time, e.g. 2024-05-01T09:30:15+07:00) keeps its clock time.
    Public Shared Function ParseDate(v As Object) As DateTime?
        If TypeOf v Is Long OrElse TypeOf v Is Double Then Return New DateTime(1900, 1, 1).AddDays(CDbl(v))
        Dim s = CStr(v).Trim()
        Dim d As DateTime, o As DateTimeOffset
        If Regex.IsMatch(s, "\d[T ]\d.*([+-]\d\d:?\d\d|Z)$") AndAlso DateTimeOffset.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, o) Then Return o.DateTime
        If DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
        If DateTime.TryParseExact(s, {"yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

    ' ---------------------------------------------------------------- results

    Private Enum K
        Int
        Big
        Bit
        Flt
        Dat
        Txt
        Bin
    End Enum

    ' Type from the declared column type ("sv_<T-SQL type>"), or from the values for expressions.
    Private Shared Function KindOf(decl As String, rows As List(Of Object()), col As Integer) As K
        Dim d = If(decl, "").ToLower()
        If d = "integer" Then d = "sv_int"
        If d.StartsWith("sv_") Then
            d = d.Substring(3)
            If d = "bit" Then Return K.Bit
            If d.StartsWith("bigint") Then Return K.Big
            If d.Contains("int") Then Return If(rows.Exists(Function(r) TypeOf r(col) Is Long AndAlso (CLng(r(col)) > Integer.MaxValue OrElse CLng(r(col)) < Integer.MinValue)), K.Big, K.Int)
            If d.Contains("date") Then Return K.Dat
            If d.Contains("float") OrElse d.Contains("real") OrElse d.Contains("dec") OrElse d.Contains("num") OrElse d.Contains("money") Then Return K.Flt
            If d.Contains("binary") OrElse d = "image" Then Return K.Bin
            Return K.Txt
        End If
        Dim kind As K = K.Txt, seen = False
        For Each r In rows
            Dim v = r(col)
            If TypeOf v Is Long Then
                If Not seen Then kind = K.Int
                If CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue Then kind = K.Big
            ElseIf Not seen AndAlso TypeOf v Is Double Then
                kind = K.Flt
            ElseIf Not seen AndAlso TypeOf v Is Byte() Then
                kind = K.Bin
            ElseIf Not seen AndAlso TypeOf v Is String Then
                kind = K.Txt
            Else
                Continue For
            End If
            seen = True
        Next
        Return kind
    End Function

    ' COLMETADATA and ROW tokens; returns the row count.
    Private Function WriteResult(w As TokenWriter, r As SqliteDataReader) As Integer
        Dim n = r.FieldCount
        Dim rows As New List(Of Object())
        While r.Read()
            Dim vals(n - 1) As Object
            For i = 0 To n - 1
                vals(i) = r.GetValue(i)
                If TypeOf vals(i) Is DBNull Then vals(i) = Nothing
            Next
            rows.Add(vals)
        End While
        Dim kinds(n - 1) As K, cells(n - 1) As Object, plp(n - 1) As Boolean
        w.B(&H81) : w.U16(n)
        For i = 0 To n - 1
            kinds(i) = KindOf(r.GetDataTypeName(i), rows, i)
            Dim col = i
            For Each row In rows
                row(col) = Encode(row(col), kinds(col))
                If TypeOf row(col) Is Byte() AndAlso CType(row(col), Byte()).Length > 8000 Then plp(col) = True
            Next
            w.I32(0) : w.U16(1)
            Select Case kinds(i)
                Case K.Int : w.B(&H26) : w.B(4)
                Case K.Big : w.B(&H26) : w.B(8)
                Case K.Bit : w.B(&H68) : w.B(1)
                ' Decimal, numeric, money and real all go out as 8-byte float. SQL Server sends
                ' decimal and numeric as exact decimals, money as money and real as a 4-byte
                ' float.
                Case K.Flt : w.B(&H6D) : w.B(8)
                ' Every type whose name contains "date" is sent as 8-byte datetime with
                ' 1/300-second precision and no offset. This covers date, datetime2, smalldatetime
                ' and datetimeoffset, which SQL Server sends as their own types.
                Case K.Dat : w.B(&H6F) : w.B(8)
                ' All text columns, varchar included, go out as nvarchar(8000), or nvarchar(max)
                ' once any value exceeds 8000 bytes. SQL Server keeps char, varchar and text as
                ' declared.
                Case K.Txt : w.B(&HE7) : w.U16(If(plp(i), &HFFFF, 8000)) : w.Bytes(TokenWriter.Collation)
                Case K.Bin : w.B(&HA5) : w.U16(If(plp(i), &HFFFF, 8000))
            End Select
            w.BVarChar(r.GetName(i))
        Next
        For Each row In rows
            w.B(&HD1)
            For i = 0 To n - 1
                Dim v = row(i)
                Select Case kinds(i)
                    Case K.Int, K.Big, K.Bit, K.Flt, K.Dat
                        If v Is Nothing Then
                            w.B(0)
                        Else
                            Dim b = CType(v, Byte())
                            w.B(b.Length) : w.Bytes(b)
                        End If
                    Case Else
                        Dim b = CType(v, Byte())
                        If plp(i) Then
                            If b Is Nothing Then
                                w.Bytes(BitConverter.GetBytes(ULong.MaxValue))
                            Else
                                w.Bytes(BitConverter.GetBytes(CLng(b.Length)))
                                If b.Length > 0 Then w.I32(b.Length) : w.Bytes(b)
                                w.I32(0)
                            End If
                        ElseIf b Is Nothing Then
                            w.U16(&HFFFF)
                        Else
                            w.U16(b.Length) : w.Bytes(b)
                        End If
                End Select
            Next
        Next
        Return rows.Count
    End Function

    ' A stored value as the bytes of the column's TDS type (Nothing = NULL).
    Private Shared Function Encode(v As Object, kind As K) As Byte()
        If v Is Nothing Then Return Nothing
        Dim inv = CultureInfo.InvariantCulture
        Dim num As Double
        Select Case kind
            Case K.Int, K.Big, K.Bit, K.Flt
                If TypeOf v Is Long OrElse TypeOf v Is Double Then
                    num = CDbl(v)
                ElseIf TypeOf v Is String Then
                    If CStr(v).Trim() = "" Then
                        num = 0
                    ElseIf CStr(v).ToLower() = "true" OrElse CStr(v).ToLower() = "false" Then
                        num = If(CStr(v).ToLower() = "true", 1, 0)
                    ElseIf Not Double.TryParse(CStr(v), NumberStyles.Float, inv, num) Then
                        ' Stored text that is no number is sent as NULL here. SQL Server would
                        ' have raised a conversion error instead.
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
                If kind = K.Int Then Return BitConverter.GetBytes(CInt(Math.Truncate(num)))
                If kind = K.Big Then Return BitConverter.GetBytes(CLng(Math.Truncate(num)))
                If kind = K.Bit Then Return {CByte(If(num <> 0, 1, 0))}
                Return BitConverter.GetBytes(num)
            Case K.Dat
                Dim d = ParseDate(v)
                If Not d.HasValue Then Return Nothing
                Dim days = (d.Value.Date - New DateTime(1900, 1, 1)).Days
                Dim ticks = CUInt(Math.Min(Math.Round(d.Value.TimeOfDay.TotalMilliseconds * 0.3), 25919999))
                Dim b(7) As Byte
                Buffer.BlockCopy(BitConverter.GetBytes(days), 0, b, 0, 4)
                Buffer.BlockCopy(BitConverter.GetBytes(ticks), 0, b, 4, 4)
                Return b
            Case K.Bin
                If TypeOf v Is Byte() Then Return CType(v, Byte())
                Return Encoding.UTF8.GetBytes(System.Convert.ToString(v, inv))
            Case Else
                If TypeOf v Is Byte() Then Return Encoding.Unicode.GetBytes(Encoding.UTF8.GetString(CType(v, Byte())))
                If TypeOf v Is Double Then Return Encoding.Unicode.GetBytes(CDbl(v).ToString("R", inv))
                Return Encoding.Unicode.GetBytes(System.Convert.ToString(v, inv))
        End Select
    End Function
End Class

' ---------------------------------------------------------------- SQL functions SQLite lacks

<SqliteFunction(Name:="getdate", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class FnGetDate
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        Return Engine.CanonDate(DateTime.Now)
    End Function
End Class

<SqliteFunction(Name:="serverproperty", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class FnServerProperty
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        ' ProductVersion is fixed, and every other property name gives NULL. SQL Server reports
        ' real values for properties such as Edition or MachineName.
        If String.Equals(CStr(args(0)), "ProductVersion", StringComparison.OrdinalIgnoreCase) Then Return "15.0.2000.5"
        Return DBNull.Value
    End Function
End Class

' The canonical stored form of a datetime value (NULL when the text is no date).
<SqliteFunction(Name:="svdt", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class FnDate
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If TypeOf args(0) Is DBNull Then Return DBNull.Value
        Dim d = Engine.ParseDate(args(0))
        If d.HasValue Then Return Engine.CanonDate(d.Value)
        Return DBNull.Value
    End Function
End Class

' Replaces SQLite's LIKE (called as like(pattern, value)) with SQL Server's: case-insensitive,
' % _ and [a-z] / [^a-z] character classes.
<SqliteFunction(Name:="like", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class FnLike
    Inherits SqliteFunction
    Private Shared ReadOnly cache As New Dictionary(Of String, Regex)

    ''' <summary>
    ''' This override is registered for two arguments only. A LIKE with an ESCAPE clause therefore
    ''' calls SQLite's built-in three-argument like, which folds only ASCII case and has no [ ]
    ''' classes, unlike SQL Server's LIKE.
    ''' </summary>
    Public Overrides Function Invoke(args As Object()) As Object
        If TypeOf args(0) Is DBNull OrElse TypeOf args(1) Is DBNull Then Return DBNull.Value
        Dim pattern = System.Convert.ToString(args(0), CultureInfo.InvariantCulture)
        Dim re As Regex = Nothing
        SyncLock cache
            If Not cache.TryGetValue(pattern, re) Then
                re = New Regex(ToRegex(pattern), RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant)
                cache(pattern) = re
            End If
        End SyncLock
        Return If(re.IsMatch(System.Convert.ToString(args(1), CultureInfo.InvariantCulture)), 1L, 0L)
    End Function

    Private Shared Function ToRegex(p As String) As String
        Dim sb As New StringBuilder("^")
        Dim i = 0
        While i < p.Length
            Dim c = p(i)
            Dim close = If(c = "["c, p.IndexOf("]"c, i + 1), -1)
            If c = "%"c Then
                sb.Append(".*")
            ElseIf c = "_"c Then
                sb.Append(".")
            ElseIf close > i + 1 Then
                Dim inner = p.Substring(i + 1, close - i - 1)
                Dim neg = inner.StartsWith("^")
                If neg Then inner = inner.Substring(1)
                sb.Append(If(neg, "[^", "[")).Append(inner.Replace("\", "\\").Replace("[", "\[")).Append("]")
                i = close
            Else
                sb.Append(Regex.Escape(c.ToString()))
            End If
            i += 1
        End While
        Return sb.Append("$").ToString()
    End Function
End Class
