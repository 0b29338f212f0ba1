' Stand-in for SQL Server: runs the T-SQL a session receives in SQLite (Mono.Data.Sqlite), after a small translation,
' and keeps stored procedures (table __procedures) and transactions.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Partial Friend Class Session
    Private tranDepth As Integer, tranId As Long = &H1000

#Region " Running statements "
    ''' <summary>Runs the statements of a batch (or procedure body); each ends with a DONE of type tok (FD in a
    ''' batch, FF inside a procedure). On an error writes ERROR and a DONE with the error bit and returns False.</summary>
    Function RunStatements(sql As String, ps As Dictionary(Of String, Object), tok As Integer) As Boolean
        Dim t = Tokenize(sql)
        For Each rng In SplitStatements(t)
            Dim st = t.GetRange(rng(0), rng(1) - rng(0)), w = Words(st)
            Try
                ' Unlike SQL Server, which rejects CREATE PROCEDURE unless it opens its batch,
                ' here it may follow other statements in the batch; its body still runs to the
                ' batch's end.
                If w(0) = "CREATE" AndAlso w(1).StartsWith("PROC") Then ' takes the rest of the batch
                    DefineProc(t.GetRange(rng(0), t.Count - rng(0)))
                    out.Done(tok, 1, 0, 0)
                    Return True
                End If
                ExecSqlite(st, ps, tok)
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
            ' Decimal values are bound as Double, so digits beyond a double's precision are lost,
            ' unlike SQL Server's exact decimal.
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

    ''' <summary>Reads all rows, picks each column's type from its declared type (or its values) and writes them.</summary>
    Private Function WriteResult(rd As SqliteDataReader) As Integer
        Dim n = rd.FieldCount, names(n - 1) As String, decl(n - 1) As String, kinds(n - 1) As ColKind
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
        Next
        out.ColMetadata(names, kinds)
        For Each r In rows
            out.Row(kinds, r)
        Next
        Return rows.Count
    End Function

    ''' <summary>Column type from the declared SQL type, else from the first value; falls back to nvarchar
    ''' when a value does not convert. Converts the column's values in place.</summary>
    Private Shared Function PickKind(t As String, rows As List(Of Object()), i As Integer) As ColKind
        Dim v = rows.Select(Function(r) r(i)).FirstOrDefault(Function(x) Not IsDBNull(x))
        ' Only int and nvarchar columns are produced. A declared real, datetime or decimal column,
        ' or an untyped column whose first value is a Double, comes back as text, where SQL Server
        ' would send its own type.
        Dim k = If(t.Contains("int") OrElse (t = "" AndAlso (TypeOf v Is Long OrElse TypeOf v Is Integer)), ColKind.I4, ColKind.Str)
        For Each c In {k, ColKind.Str}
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
        If k = ColKind.Str Then Return Convert.ToString(v, CultureInfo.InvariantCulture)
        If TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte OrElse TypeOf v Is Boolean Then Return Convert.ToInt32(v)
        Throw New InvalidCastException()
    End Function

    ''' <summary>Writes an ERROR token: a SqlError under its number, else SQLite's message under 50000.</summary>
    Private Sub ReportError(ex As Exception)
        Dim num = 50000, msg = ex.Message.Trim()
        If TypeOf ex Is SqlError Then
            num = CType(ex, SqlError).Number
        Else
            msg = msg.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Last().Trim()
        End If
        Trace("error " & num, msg)
        out.ErrorToken(num, 16, msg)
    End Sub

    ''' <summary>INFORMATION_SCHEMA.TABLES and .COLUMNS for this connection, from sqlite_master and table_info.</summary>
    Private Sub CreateCatalogViews()
        Exec("CREATE TEMP VIEW INFORMATION_SCHEMA_TABLES AS SELECT '" & dbName.Replace("'", "''") & "' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, name AS TABLE_NAME, " &
             "CASE type WHEN 'view' THEN 'VIEW' ELSE 'BASE TABLE' END AS TABLE_TYPE FROM main.sqlite_master " &
             "WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite!_%' ESCAPE '!' AND name <> '__procedures'")
        ' Unlike SQL Server, NUMERIC_PRECISION and the other size columns stay NULL, and
        ' CHARACTER_MAXIMUM_LENGTH is read from whatever follows "(" in the declared type. So
        ' nvarchar(50) gives 50 and decimal(10,2) gives 10, where SQL Server gives NULL. A (max)
        ' column, already stored as (2147483647) by Translate, gives 2147483647, where SQL Server
        ' reports -1.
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
            Exec("BEGIN") : tranId += 1
            out.EnvChange(8, TdsWriter.BBytes(BitConverter.GetBytes(tranId)), {0})
        End If
        tranDepth += 1
    End Sub

    ''' <summary>COMMIT (of the outermost level) or ROLLBACK.</summary>
    Private Sub EndTran(commit As Boolean)
        Dim what = If(commit, "COMMIT", "ROLLBACK")
        If tranDepth = 0 Then Throw New SqlError(If(commit, 3902, 3903), "The " & what & " TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        tranDepth -= 1
        If commit AndAlso tranDepth > 0 Then Return
        Exec(what) : tranDepth = 0
        out.EnvChange(If(commit, 9, 10), {0}, TdsWriter.BBytes(BitConverter.GetBytes(tranId)))
    End Sub
#End Region

#Region " Stored procedures "
    ''' <summary>CREATE PROC[EDURE] name [@p type, ...] AS body: the body is kept in __procedures.</summary>
    Private Sub DefineProc(t As List(Of String))
        Dim nameAt = NextSig(t, NextSig(t, NextSig(t, -1))), nameEnd = nameAt
        While Tok(t, NextSig(t, nameEnd)) = "."
            nameEnd = NextSig(t, NextSig(t, nameEnd))
        End While
        Dim name = ProcName(String.Concat(t.GetRange(nameAt, nameEnd - nameAt + 1))), asAt = t.FindIndex(nameEnd + 1, Function(x) Up(x) = "AS")
        If asAt < 0 Then Throw New SqlError(156, "Incorrect syntax: CREATE PROCEDURE needs AS before its body.")
        Exec("CREATE TABLE IF NOT EXISTS __procedures (name TEXT PRIMARY KEY COLLATE NOCASE, body TEXT)")
        ' Defining a name that already exists breaks the primary key. The failure comes back as
        ' SQLite's message under 50000, not as SQL Server's error 2714.
        Exec("INSERT INTO __procedures VALUES (@p0, @p1)", name, String.Concat(t.GetRange(asAt + 1, t.Count - asAt - 1)).Trim())
    End Sub

    ''' <summary>Runs a kept procedure with its arguments by name, then RETURNSTATUS and DONEPROC.</summary>
    Private Function CallProc(name As String, args As List(Of KeyValuePair(Of String, Object))) As Boolean
        Dim body As String = Nothing
        Try
            Using c = Cmd("SELECT body FROM __procedures WHERE name = @p0", New Dictionary(Of String, Object) From {{"@p0", name}})
                body = TryCast(c.ExecuteScalar(), String)
            End Using
        Catch ex As SqliteException ' no procedure created yet
        End Try
        If body Is Nothing Then
            out.ErrorToken(2812, 16, "Could not find stored procedure '" & name & "'.")
            out.Done(&HFE, 3, 0, 0)
            Return False
        End If
        ' The procedure's declared parameter list is not kept, so arguments are neither checked
        ' against it nor given defaults as in SQL Server. Each one is bound by name into the
        ' body's statements.
        Dim ps = args.ToDictionary(Function(a) a.Key, Function(a) a.Value, StringComparer.OrdinalIgnoreCase)
        Trace("call " & name, String.Join(", ", ps.Select(Function(p) p.Key & "=" & Convert.ToString(p.Value))))
        Dim ok = RunStatements(body, ps, &HFF)
        ' The return status is always 0, whereas SQL Server sends the value given by a RETURN
        ' statement.
        If ok Then out.ReturnStatus(0)
        out.Done(&HFE, If(ok, 1, 3), 0, 0)
        Return ok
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
            ' SQL Server itself rejects GO as a syntax error, since only client tools treat it as
            ' a batch separator. Here a GO at the start of a line ends a statement just as ';'
            ' does.
            Dim go = i < t.Count AndAlso Up(t(i)) = "GO" AndAlso (i = 0 OrElse t(i - 1).Contains(vbLf))
            If i = t.Count OrElse t(i) = ";" OrElse go Then
                If t.Skip(start).Take(i - start).Any(Function(x) Not IsTrivia(x)) Then res.Add({start, i})
                start = i + 1
            End If
        Next
        Return res
    End Function

    ''' <summary>T-SQL to SQLite: drops dbo., INFORMATION_SCHEMA.X -> the session's views, (max) -> (2147483647).</summary>
    Shared Function Translate(t As List(Of String)) As String
        ' Only these three rewrites happen; other T-SQL, such as TOP or GETDATE(), reaches SQLite
        ' unchanged.
        Dim o As New List(Of String), i = 0
        While i < t.Count
            Dim u = Up(t(i)), n1 = NextSig(t, i), n2 = NextSig(t, n1), prev = o.FindLastIndex(Function(x) Not IsTrivia(x))
            If u = "DBO" AndAlso Tok(t, n1) = "." Then
                i = n1 + 1 : Continue While
            ElseIf u = "INFORMATION_SCHEMA" AndAlso Tok(t, n1) = "." Then
                o.Add("INFORMATION_SCHEMA_" & Up(Tok(t, n2))) : i = n2 + 1 : Continue While
            End If
            o.Add(If(u = "MAX" AndAlso prev >= 0 AndAlso o(prev) = "(" AndAlso Tok(t, n1) = ")", "2147483647", t(i))) : i += 1
        End While
        Return String.Concat(o)
    End Function
#End Region
End Class
