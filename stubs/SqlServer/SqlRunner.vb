' Stand-in for SQL Server: runs the T-SQL a session receives in SQLite (Mono.Data.Sqlite), after a small translation,
' and keeps stored procedures (table __procedures) and transactions.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Partial Friend Class Session
    Private tranDepth As Integer, tranId As Long = &H1000
    Private ReadOnly savepoints As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

#Region " Running statements "
    ''' <summary>Runs the statements of a batch (or procedure body); each ends with a DONE of type tok (FD in a
    ''' batch, FF inside a procedure). On an error writes ERROR and a DONE with the error bit and returns False.</summary>
    Function RunStatements(sql As String, ps As Dictionary(Of String, Object), tok As Integer) As Boolean
        Dim t = Tokenize(sql)
        For Each rng In SplitStatements(t)
            Dim st = t.GetRange(rng(0), rng(1) - rng(0)), w = Words(st)
            Try
                If w(0) = "BEGIN" AndAlso Not w(1).StartsWith("TRAN") Then ' BEGIN of a BEGIN ... END block
                    st(NextSig(st, -1)) = "" : w = Words(st)
                End If
                Select Case w(0)
                    Case "", "END", "SET", "USE", "PRINT" : Continue For
                    Case "BEGIN" : BeginTran()
                    Case "COMMIT", "ROLLBACK" : EndTran(w(0) = "COMMIT", If(w(1).StartsWith("TRAN") OrElse w(1) = "WORK", w(2), w(1)))
                    Case "SAVE" : Exec("SAVEPOINT """ & w(2) & """") : savepoints.Add(w(2))
                    Case "EXEC", "EXECUTE"
                        If Not ExecText(st, ps) Then Return False
                        Continue For
                    Case "CREATE", "ALTER"
                        If w(1).StartsWith("PROC") OrElse (w(1) = "OR" AndAlso w(3).StartsWith("PROC")) Then ' takes the rest of the batch
                            DefineProc(t.GetRange(rng(0), t.Count - rng(0)), w(0) = "CREATE" AndAlso w(1) <> "OR")
                            out.Done(tok, 1, 0, 0)
                            Return True
                        End If
                        ExecSqlite(st, ps, tok) : Continue For
                    Case "DROP"
                        If Not w(1).StartsWith("PROC") Then ExecSqlite(st, ps, tok) : Continue For
                        Exec("DELETE FROM __procedures WHERE name = @p0", ProcName(String.Concat(st)))
                    Case Else
                        ExecSqlite(st, ps, tok) : Continue For
                End Select
                out.Done(tok, 1, 0, 0)
            Catch ex As Exception
                ReportError(ex)
                out.Done(tok, 3, 0, 0)
                Return False
            End Try
        Next
        Return True
    End Function

    ''' <summary>One statement in SQLite: a result set (COLMETADATA, ROWs) or a row count.</summary>
    Private Sub ExecSqlite(st As List(Of String), ps As Dictionary(Of String, Object), tok As Integer)
        Dim sql = Translate(st), kind = Array.IndexOf({"INSERT", "DELETE", "UPDATE"}, Words(st)(0))
        Trace("sqlite", sql)
        Using c = Cmd(sql, ps), rd = c.ExecuteReader()
            If rd.FieldCount > 0 Then
                out.Done(tok, &H11, &HC1, WriteResult(rd))
            Else
                rd.Close()
                If kind < 0 Then out.Done(tok, 1, 0, 0) Else out.Done(tok, &H11, &HC3 + kind, rd.RecordsAffected)
            End If
        End Using
    End Sub

    Private Function Cmd(sql As String, ps As Dictionary(Of String, Object)) As SqliteCommand
        Dim c = db.CreateCommand()
        c.CommandText = sql
        ' SQL Server matches parameter names without regard to case; SQLite binds them as the SQL spells them.
        Dim spelled As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each m As Match In Regex.Matches(sql, "@\w+")
            spelled(m.Value) = m.Value
        Next
        For Each kv In ps
            Dim v = If(TypeOf kv.Value Is Decimal, CDbl(kv.Value), kv.Value)
            Dim name = If(kv.Key.StartsWith("@"), kv.Key, "@" & kv.Key)
            If spelled.ContainsKey(name) Then name = spelled(name)
            c.Parameters.Add(New SqliteParameter(name, v))
        Next
        Return c
    End Function

    Private Sub Exec(sql As String, ParamArray vals() As Object)
        Dim ps As New Dictionary(Of String, Object)
        For i = 0 To vals.Length - 1
            ps("@p" & i) = vals(i)
        Next
        Using c = Cmd(sql, ps)
            c.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Scalar(sql As String, ps As Dictionary(Of String, Object)) As Object
        Using c = Cmd(sql, ps)
            Return If(c.ExecuteScalar(), DBNull.Value)
        End Using
    End Function

    ''' <summary>Reads all rows, picks each column's type from its declared type (or its values) and writes them.</summary>
    Private Function WriteResult(rd As SqliteDataReader) As Integer
        Dim n = rd.FieldCount, names(n - 1) As String, decl(n - 1) As String, kinds(n - 1) As ColKind, plp(n - 1) As Boolean
        For i = 0 To n - 1
            names(i) = rd.GetName(i) : decl(i) = If(rd.GetDataTypeName(i), "").ToLowerInvariant()
        Next
        Dim rows As New List(Of Object())
        While rd.Read()
            Dim v(n - 1) As Object
            For i = 0 To n - 1
                Try
                    v(i) = rd.GetValue(i)
                Catch ex As Exception ' a value that does not fit its declared type
                    v(i) = rd.GetString(i)
                End Try
            Next
            rows.Add(v)
        End While
        For i = 0 To n - 1
            kinds(i) = PickKind(decl(i), rows, i)
            Dim c = i
            plp(i) = rows.Any(Function(r) (TypeOf r(c) Is String AndAlso CStr(r(c)).Length > 4000) OrElse (TypeOf r(c) Is Byte() AndAlso CType(r(c), Byte()).Length > 8000))
        Next
        out.ColMetadata(names, kinds, plp)
        For Each r In rows
            out.Row(kinds, plp, r)
        Next
        Return rows.Count
    End Function

    ''' <summary>Column type from the declared SQL type, else from the first value; falls back to wider types
    ''' (then nvarchar) when a value does not convert. Converts the column's values in place.</summary>
    Private Shared Function PickKind(t As String, rows As List(Of Object()), i As Integer) As ColKind
        Dim has = Function(s As String()) s.Any(Function(x) t.Contains(x))
        Dim k As ColKind
        If has({"uniqueidentifier", "guid"}) Then
            k = ColKind.Guid
        ElseIf has({"bigint"}) Then
            k = ColKind.I8
        ElseIf has({"int"}) Then
            k = ColKind.I4
        ElseIf has({"bit", "bool"}) Then
            k = ColKind.Bit
        ElseIf has({"float", "real", "doub", "dec", "numeric", "money"}) Then
            k = ColKind.F8
        ElseIf has({"date", "time"}) Then
            k = ColKind.DT
        ElseIf has({"char", "text", "clob", "xml"}) Then
            k = ColKind.Str
        ElseIf has({"binary", "blob", "image"}) Then
            k = ColKind.Bin
        Else
            Dim v = rows.Select(Function(r) r(i)).FirstOrDefault(Function(x) Not IsDBNull(x))
            k = If(TypeOf v Is Boolean, ColKind.Bit, If(TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte, ColKind.I4,
                If(TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal, ColKind.F8, If(TypeOf v Is DateTime, ColKind.DT,
                If(TypeOf v Is Guid, ColKind.Guid, If(TypeOf v Is Byte(), ColKind.Bin, ColKind.Str))))))
        End If
        Dim tries = If(k = ColKind.I4, {k, ColKind.I8, ColKind.F8, ColKind.Str}, If(k = ColKind.I8 OrElse k = ColKind.Bit, {k, ColKind.I8, ColKind.F8, ColKind.Str}, {k, ColKind.F8, ColKind.Str}))
        For Each c In tries
            Try
                Dim vals = rows.Select(Function(r) Conv(c, r(i))).ToArray()
                For j = 0 To rows.Count - 1
                    rows(j)(i) = vals(j)
                Next
                Return c
            Catch ex As Exception
            End Try
        Next
        Return ColKind.Str
    End Function

    Private Shared Function Conv(k As ColKind, v As Object) As Object
        If IsDBNull(v) OrElse v Is Nothing Then Return DBNull.Value
        Dim integral = TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte OrElse TypeOf v Is Boolean
        Dim inv = CultureInfo.InvariantCulture
        Select Case k
            Case ColKind.I4 : If integral Then Return Convert.ToInt32(v)
            Case ColKind.I8 : If integral Then Return Convert.ToInt64(v)
            Case ColKind.Bit : If integral Then Return Convert.ToBoolean(v)
            Case ColKind.F8 : If integral OrElse TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal Then Return Convert.ToDouble(v)
            Case ColKind.DT : If TypeOf v Is DateTime OrElse TypeOf v Is String Then Return Convert.ToDateTime(v, inv)
            Case ColKind.Guid
                If TypeOf v Is Guid Then Return v
                If TypeOf v Is String Then Return New Guid(CStr(v))
                If TypeOf v Is Byte() AndAlso CType(v, Byte()).Length = 16 Then Return New Guid(CType(v, Byte()))
            Case ColKind.Bin : If TypeOf v Is Byte() Then Return v
            Case ColKind.Str
                If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", inv)
                If TypeOf v Is Byte() Then Return "0x" & BitConverter.ToString(v).Replace("-", "")
                Return Convert.ToString(v, inv)
        End Select
        Throw New InvalidCastException()
    End Function

    ''' <summary>Writes an ERROR token: SQLite's messages under SQL Server's error numbers where one fits.</summary>
    Private Sub ReportError(ex As Exception)
        Dim num = 50000, msg = ex.Message.Trim()
        If TypeOf ex Is SqlError Then
            num = CType(ex, SqlError).Number
        Else
            msg = msg.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Last().Trim()
            For Each m In {"208|no such table: (.+)|Invalid object name '$1'.", "207|no such column: (.+)|Invalid column name '$1'.",
                           "102|(.*syntax error.*)|Incorrect syntax: $1", "2627|(UNIQUE constraint failed.*)|Violation of UNIQUE KEY constraint. Cannot insert duplicate key ($1).",
                           "515|NOT NULL constraint failed: (.+)|Cannot insert the value NULL into column '$1'.", "2714|(.+) already exists|There is already an object named $1 in the database."}
                Dim p = m.Split("|"c), rm = Regex.Match(msg, p(1))
                If rm.Success Then num = CInt(p(0)) : msg = rm.Result(p(2)) : Exit For
            Next
        End If
        Trace("error " & num, msg)
        out.ErrorToken(num, 16, msg)
    End Sub

    ''' <summary>INFORMATION_SCHEMA.TABLES and .COLUMNS for this connection, from sqlite_master and table_info.</summary>
    Private Sub CreateCatalogViews()
        Exec("CREATE TEMP VIEW INFORMATION_SCHEMA_TABLES AS SELECT '" & dbName.Replace("'", "''") & "' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, name AS TABLE_NAME, " &
             "CASE type WHEN 'view' THEN 'VIEW' ELSE 'BASE TABLE' END AS TABLE_TYPE FROM main.sqlite_master " &
             "WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite!_%' ESCAPE '!' AND name <> '__procedures'")
        Exec("CREATE TEMP VIEW INFORMATION_SCHEMA_COLUMNS AS SELECT t.TABLE_CATALOG, t.TABLE_SCHEMA, t.TABLE_NAME, p.name AS COLUMN_NAME, " &
             "p.cid + 1 AS ORDINAL_POSITION, p.dflt_value AS COLUMN_DEFAULT, CASE WHEN p.""notnull"" THEN 'NO' ELSE 'YES' END AS IS_NULLABLE, " &
             "lower(trim(replace(CASE WHEN instr(p.type, '(') > 0 THEN substr(p.type, 1, instr(p.type, '(') - 1) ELSE p.type END, '""', ''))) AS DATA_TYPE, " &
             "CASE WHEN instr(p.type, '(') > 0 THEN CAST(substr(p.type, instr(p.type, '(') + 1) AS INTEGER) END AS CHARACTER_MAXIMUM_LENGTH, " &
             "NULL AS CHARACTER_OCTET_LENGTH, NULL AS NUMERIC_PRECISION, NULL AS NUMERIC_PRECISION_RADIX, NULL AS NUMERIC_SCALE, " &
             "NULL AS DATETIME_PRECISION, NULL AS CHARACTER_SET_CATALOG, NULL AS CHARACTER_SET_SCHEMA, NULL AS CHARACTER_SET_NAME, " &
             "NULL AS COLLATION_CATALOG FROM INFORMATION_SCHEMA_TABLES t, pragma_table_info(t.TABLE_NAME) p")
    End Sub
#End Region

#Region " Transactions "
    Private Sub BeginTran()
        If tranDepth = 0 Then
            Exec("BEGIN") : tranId += 1 : savepoints.Clear()
            out.EnvChange(8, TdsWriter.BBytes(BitConverter.GetBytes(tranId)), {0})
        End If
        tranDepth += 1
    End Sub

    ''' <summary>COMMIT (of the outermost level) or ROLLBACK, or ROLLBACK to a savepoint when name is one.</summary>
    Private Sub EndTran(commit As Boolean, name As String)
        Dim what = If(commit, "COMMIT", "ROLLBACK")
        If tranDepth = 0 Then Throw New SqlError(If(commit, 3902, 3903), "The " & what & " TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        If Not commit AndAlso savepoints.Contains(name) Then Exec("ROLLBACK TO """ & name & """") : Return
        tranDepth -= 1
        If commit AndAlso tranDepth > 0 Then Return
        Exec(what) : tranDepth = 0
        out.EnvChange(If(commit, 9, 10), {0}, TdsWriter.BBytes(BitConverter.GetBytes(tranId)))
    End Sub
#End Region

#Region " Stored procedures "
    ''' <summary>CREATE|ALTER PROC[EDURE] name [(] @p type [= default] [OUTPUT], ... [)] AS body: kept in __procedures.</summary>
    Private Sub DefineProc(t As List(Of String), create As Boolean)
        Dim i = NextSig(t, NextSig(t, -1)) ' after CREATE
        If Up(t(i)) = "OR" Then i = NextSig(t, NextSig(t, i))
        Dim nameAt = NextSig(t, i), nameEnd = nameAt
        While Tok(t, NextSig(t, nameEnd)) = "."
            nameEnd = NextSig(t, NextSig(t, nameEnd))
        End While
        Dim name = ProcName(String.Concat(t.GetRange(nameAt, nameEnd - nameAt + 1))), depth = 0, asAt = nameEnd + 1
        While asAt < t.Count AndAlso Not (depth = 0 AndAlso Up(t(asAt)) = "AS")
            depth += If(t(asAt) = "(", 1, If(t(asAt) = ")", -1, 0)) : asAt += 1
        End While
        If asAt >= t.Count Then Throw New SqlError(156, "Incorrect syntax: CREATE PROCEDURE needs AS before its body.")
        Dim params = String.Concat(t.GetRange(nameEnd + 1, asAt - nameEnd - 1)).Trim()
        If params.StartsWith("(") AndAlso params.EndsWith(")") Then params = params.Substring(1, params.Length - 2)
        Exec("CREATE TABLE IF NOT EXISTS __procedures (name TEXT PRIMARY KEY COLLATE NOCASE, params TEXT, body TEXT)")
        If create AndAlso ProcRow(name) IsNot Nothing Then Throw New SqlError(2714, "There is already an object named '" & name & "' in the database.")
        Exec("INSERT OR REPLACE INTO __procedures VALUES (@p0, @p1, @p2)", name, params, String.Concat(t.GetRange(asAt + 1, t.Count - asAt - 1)).Trim())
    End Sub

    Private Function ProcRow(name As String) As String()
        Try
            Using c = Cmd("SELECT params, body FROM __procedures WHERE name = @p0", New Dictionary(Of String, Object) From {{"@p0", name}}), rd = c.ExecuteReader()
                If rd.Read() Then Return {rd.GetString(0), rd.GetString(1)}
            End Using
        Catch ex As SqliteException ' no procedure created yet
        End Try
        Return Nothing
    End Function

    ''' <summary>Runs a kept procedure with arguments by name (key "@p") or by position (key ""), then RETURNSTATUS
    ''' and DONEPROC. Missing arguments take the declared default or NULL.</summary>
    Private Function CallProc(name As String, args As List(Of KeyValuePair(Of String, Object))) As Boolean
        Dim row = ProcRow(name)
        If row Is Nothing Then
            out.ErrorToken(2812, 16, "Could not find stored procedure '" & name & "'.")
            out.Done(&HFE, 3, 0, 0)
            Return False
        End If
        Dim ps As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim positional = args.Where(Function(a) a.Key = "").ToList(), k = 0
        For Each decl In SplitTop(Tokenize(row(0)))
            Dim s = NextSig(decl, -1)
            If s >= decl.Count Then Continue For
            Dim pn = decl(s), eq = decl.IndexOf("=")
            Dim given = args.Where(Function(a) String.Equals(a.Key, pn, StringComparison.OrdinalIgnoreCase)).ToList()
            If given.Count > 0 Then
                ps(pn) = given(0).Value
            ElseIf k < positional.Count Then
                ps(pn) = positional(k).Value
            ElseIf eq > 0 Then
                Dim dflt = decl.Skip(eq + 1).TakeWhile(Function(x) Not {"OUT", "OUTPUT", "READONLY"}.Contains(Up(x))).ToList()
                ps(pn) = Scalar("SELECT " & Translate(dflt), ps)
            Else
                ps(pn) = DBNull.Value
            End If
            k += 1
        Next
        Dim body = Tokenize(row(1)), first = NextSig(body, -1), last = body.FindLastIndex(Function(x) Not IsTrivia(x))
        If first < body.Count AndAlso Up(body(first)) = "BEGIN" AndAlso Not Up(Tok(body, NextSig(body, first))).StartsWith("TRAN") AndAlso Up(body(last)) = "END" Then
            body(first) = "" : body(last) = ""
        End If
        Trace("call " & name, String.Join(", ", ps.Select(Function(p) p.Key & "=" & Convert.ToString(p.Value))))
        Dim ok = RunStatements(String.Concat(body), ps, &HFF)
        If ok Then out.ReturnStatus(0)
        out.Done(&HFE, If(ok, 1, 3), 0, 0)
        Return ok
    End Function

    ''' <summary>EXEC[UTE] [@rc =] name [@p =] value [OUTPUT], ...: values are evaluated by SQLite.</summary>
    Private Function ExecText(st As List(Of String), ps As Dictionary(Of String, Object)) As Boolean
        Dim i = NextSig(st, NextSig(st, -1))
        If Tok(st, i).StartsWith("@") AndAlso Tok(st, NextSig(st, i)) = "=" Then i = NextSig(st, NextSig(st, i))
        Dim nameEnd = i
        While Tok(st, NextSig(st, nameEnd)) = "."
            nameEnd = NextSig(st, NextSig(st, nameEnd))
        End While
        Dim args As New List(Of KeyValuePair(Of String, Object))
        For Each a In SplitTop(st.Skip(nameEnd + 1).ToList())
            Dim s = NextSig(a, -1), key = ""
            If s >= a.Count Then Continue For
            Dim v = a
            If a(s).StartsWith("@") AndAlso Tok(a, NextSig(a, s)) = "=" Then key = a(s) : v = a.Skip(NextSig(a, s) + 1).ToList()
            Dim e = v.FindLastIndex(Function(x) Not IsTrivia(x))
            If e >= 0 AndAlso {"OUT", "OUTPUT"}.Contains(Up(v(e))) Then v(e) = ""
            args.Add(New KeyValuePair(Of String, Object)(key, Scalar("SELECT " & Translate(v), ps)))
        Next
        Return CallProc(ProcName(String.Concat(st.GetRange(i, nameEnd - i + 1))), args)
    End Function

    ''' <summary>The procedure's own name from [schema].[name], dbo.name or name.</summary>
    Shared Function ProcName(name As String) As String
        Return Unq(Tokenize(name).Last(Function(x) Not IsTrivia(x) AndAlso x <> "."))
    End Function
#End Region

#Region " T-SQL tokens and translation "
    ''' <summary>Splits T-SQL into tokens: blanks, comments, 'strings' (N prefix dropped), "identifiers"
    ''' ([brackets] become double quotes), words, numbers and single symbols.</summary>
    Shared Function Tokenize(s As String) As List(Of String)
        Dim t As New List(Of String), i = 0
        While i < s.Length
            Dim c = s(i), j = i + 1, nx = If(i + 1 < s.Length, s(i + 1), ChrW(0))
            If Char.IsWhiteSpace(c) Then
                While j < s.Length AndAlso Char.IsWhiteSpace(s(j))
                    j += 1
                End While
            ElseIf c = "-"c AndAlso nx = "-"c Then
                j = s.IndexOf(vbLf, i) : If j < 0 Then j = s.Length
            ElseIf c = "/"c AndAlso nx = "*"c Then
                j = s.IndexOf("*/", i + 2) : j = If(j < 0, s.Length, j + 2)
            ElseIf c = "'"c OrElse c = """"c OrElse c = "["c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nx = "'"c) Then
                If c = "N"c OrElse c = "n"c Then i += 1 : c = "'"c : j = i + 1
                Dim close = If(c = "["c, "]"c, c)
                Do
                    j = s.IndexOf(close, j)
                    If j < 0 Then j = s.Length : Exit Do
                    j += 1
                    If j < s.Length AndAlso s(j) = close Then j += 1 Else Exit Do
                Loop
                If c = "["c Then
                    t.Add("""" & s.Substring(i + 1, Math.Max(0, j - i - 2)).Replace("]]", "]").Replace("""", """""") & """")
                    i = j : Continue While
                End If
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) OrElse "_@#$".Contains(s(j)))
                    j += 1
                End While
            ElseIf Char.IsDigit(c) Then
                While j < s.Length AndAlso (Char.IsDigit(s(j)) OrElse s(j) = "."c)
                    j += 1
                End While
            End If
            t.Add(s.Substring(i, j - i)) : i = j
        End While
        Return t
    End Function

    Shared Function IsTrivia(x As String) As Boolean
        Return x.Length = 0 OrElse Char.IsWhiteSpace(x(0)) OrElse x.StartsWith("--") OrElse x.StartsWith("/*")
    End Function
    Shared Function NextSig(t As List(Of String), i As Integer) As Integer
        Do
            i += 1
        Loop While i < t.Count AndAlso IsTrivia(t(i))
        Return i
    End Function
    Shared Function Tok(t As List(Of String), i As Integer) As String
        Return If(i >= 0 AndAlso i < t.Count, t(i), "")
    End Function
    Shared Function Unq(x As String) As String
        Return If(x.StartsWith("""") AndAlso x.Length > 1, x.Substring(1, x.Length - 2).Replace("""""", """"), x)
    End Function
    Shared Function Up(x As String) As String
        Return Unq(x).ToUpperInvariant()
    End Function
    ''' <summary>The first four words of a statement, upper case ("" past its end).</summary>
    Shared Function Words(st As List(Of String)) As String()
        Dim w = st.Where(Function(x) Not IsTrivia(x)).Take(4).Select(Function(x) Up(x)).ToList()
        While w.Count < 4
            w.Add("")
        End While
        Return w.ToArray()
    End Function

    ''' <summary>Statement ranges {start, end}: split at ';' and at GO lines.</summary>
    Shared Function SplitStatements(t As List(Of String)) As List(Of Integer())
        Dim res As New List(Of Integer()), start = 0
        For i = 0 To t.Count
            Dim go = i < t.Count AndAlso Up(t(i)) = "GO" AndAlso (i = 0 OrElse t(i - 1).Contains(vbLf))
            If i = t.Count OrElse t(i) = ";" OrElse go Then
                If t.Skip(start).Take(i - start).Any(Function(x) Not IsTrivia(x)) Then res.Add({start, i})
                start = i + 1
            End If
        Next
        Return res
    End Function

    ''' <summary>Splits tokens at commas outside parentheses.</summary>
    Shared Function SplitTop(t As List(Of String)) As List(Of List(Of String))
        Dim res As New List(Of List(Of String)) From {New List(Of String)}, depth = 0
        For Each x In t
            depth += If(x = "(", 1, If(x = ")", -1, 0))
            If x = "," AndAlso depth = 0 Then res.Add(New List(Of String)) Else res.Last().Add(x)
        Next
        Return res
    End Function

    ''' <summary>T-SQL to SQLite: drops dbo. and WITH (NOLOCK), INFORMATION_SCHEMA.X -> the session's views, TOP n -> LIMIT n,
    ''' GETDATE(), SCOPE_IDENTITY(), @@IDENTITY, @@ROWCOUNT, ISNULL, LEN, (max), int IDENTITY -> INTEGER PRIMARY KEY AUTOINCREMENT.</summary>
    Shared Function Translate(t As List(Of String)) As String
        Dim o As New List(Of String), limit As String = Nothing, identity = False, i = 0
        While i < t.Count
            Dim u = Up(t(i)), n1 = NextSig(t, i), n2 = NextSig(t, n1), prev = o.FindLastIndex(Function(x) Not IsTrivia(x))
            Dim prevU = If(prev >= 0, Up(o(prev)), "")
            If u = "DBO" AndAlso Tok(t, n1) = "." Then
                i = n1 + 1 : Continue While
            ElseIf u = "INFORMATION_SCHEMA" AndAlso Tok(t, n1) = "." Then
                o.Add("INFORMATION_SCHEMA_" & Up(Tok(t, n2))) : i = n2 + 1 : Continue While
            ElseIf u = "TOP" AndAlso {"SELECT", "DISTINCT", "ALL"}.Contains(prevU) Then
                If Tok(t, n1) = "(" Then limit = Tok(t, n2) : i = NextSig(t, n2) + 1 Else limit = Tok(t, n1) : i = n1 + 1
                Continue While
            ElseIf {"GETDATE", "SYSDATETIME"}.Contains(u) AndAlso Tok(t, n1) = "(" Then
                o.Add("strftime('%Y-%m-%d %H:%M:%f', 'now', 'localtime')") : i = NextSig(t, n1) + 1 : Continue While
            ElseIf u = "WITH" AndAlso Tok(t, n1) = "(" AndAlso Up(Tok(t, n2)) = "NOLOCK" Then
                i = NextSig(t, n2) + 1 : Continue While
            ElseIf u = "CLUSTERED" OrElse u = "NONCLUSTERED" Then
                i += 1 : Continue While
            ElseIf u = "IDENTITY" Then ' the column becomes SQLite's rowid; a later PRIMARY KEY is dropped
                If prev >= 0 Then o(prev) = "INTEGER"
                o.Add("PRIMARY KEY AUTOINCREMENT") : identity = True : i += 1
                If Tok(t, n1) = "(" Then i = t.IndexOf(")", n1) + 1
                Continue While
            ElseIf identity AndAlso u = "PRIMARY" AndAlso Up(Tok(t, n1)) = "KEY" Then
                i = NextSig(t, n1)
                If Up(Tok(t, i)) = "CLUSTERED" OrElse Up(Tok(t, i)) = "NONCLUSTERED" Then i = NextSig(t, i)
                If Tok(t, i) = "(" Then ' table constraint [, CONSTRAINT name] PRIMARY KEY (cols)
                    o.RemoveRange(o.LastIndexOf(","), o.Count - o.LastIndexOf(",")) : i = t.IndexOf(")", i) + 1
                End If
                Continue While
            End If
            Dim mapped = If(u = "SCOPE_IDENTITY", "last_insert_rowid", If(u = "@@IDENTITY", "last_insert_rowid()", If(u = "@@ROWCOUNT", "changes()",
                         If(u = "ISNULL", "IFNULL", If(u = "LEN", "LENGTH", If(u = "MAX" AndAlso prevU = "(" AndAlso Tok(t, n1) = ")", "2147483647", t(i)))))))
            o.Add(mapped) : i += 1
        End While
        Return String.Concat(o) & If(limit Is Nothing, "", " LIMIT " & limit)
    End Function
#End Region
End Class
