' Stand-in for SQL Server: listens on 127.0.0.1 and serves each SqlClient connection (TDS 7.2) with a Session
' whose SQL runs in SQLite (see SqlRunner.vb).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

''' <summary>The server: accepts SqlClient connections on 127.0.0.1 and logs in the one user with its password.</summary>
Public Class Server
    Private pPort As Integer
    Private listener As TcpListener
    Private ReadOnly sessions As New List(Of Session)
    Public ReadOnly DbFile As String, User As String, Password As String

    ''' <param name="port">TCP port on 127.0.0.1; 0 takes a free one (see Port after Start).</param>
    ''' <param name="dbFile">SQLite database file that holds the data (created when missing).</param>
    Public Sub New(port As Integer, dbFile As String, user As String, password As String)
        pPort = port : Me.DbFile = dbFile : Me.User = user : Me.Password = password
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return pPort
        End Get
    End Property

    Public Sub Start()
        ' This stub binds to the loopback address only, so clients on other machines cannot
        ' connect, unlike SQL Server, which can listen on other interfaces.
        listener = New TcpListener(IPAddress.Loopback, pPort)
        listener.Start()
        pPort = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub [Stop]()
        listener.Stop()
        SyncLock sessions
            For Each s In sessions.ToArray()
                s.Close()
            Next
        End SyncLock
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim s As New Session(listener.AcceptTcpClient(), Me)
                SyncLock sessions
                    sessions.Add(s)
                End SyncLock
                Dim t As New Thread(AddressOf s.Run) With {.IsBackground = True}
                t.Start()
            Loop
        Catch ex As SocketException ' listener stopped
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Friend Sub Ended(s As Session)
        SyncLock sessions
            sessions.Remove(s)
        End SyncLock
    End Sub
End Class

''' <summary>One client connection: TDS messages in, token responses out.</summary>
Partial Friend Class Session
    Private ReadOnly client As TcpClient, net As NetworkStream, srv As Server
    Private db As SqliteConnection
    Private dbName As String = "master"
    Private out As TdsWriter
    Private Shared ReadOnly TraceOn As Boolean = Environment.GetEnvironmentVariable("SQLSTANDIN_TRACE") IsNot Nothing

    Sub New(c As TcpClient, s As Server)
        client = c : net = c.GetStream() : srv = s
    End Sub

    Sub Close()
        Try
            client.Close()
            If db IsNot Nothing Then db.Dispose()
        Catch ex As Exception
        End Try
        srv.Ended(Me)
    End Sub

    Shared Sub Trace(what As String, text As String)
        If TraceOn Then Console.Error.WriteLine("[sqlstandin] " & what & ": " & text)
    End Sub

    Sub Run()
        Try
            Do
                Dim type As Integer
                Dim data = ReadMessage(type)
                If data Is Nothing Then Exit Do
                out = New TdsWriter
                Try
                    Select Case type
                        Case &H12 ' PRELOGIN: VERSION 9.0.5000 and ENCRYPT_NOT_SUP
                            out.Bytes({0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 9, 0, &H13, &H88, 0, 0, 2})
                            Send(False)
                            Continue Do
                        Case &H10
                            If Not Login(data) Then Send(True) : Exit Do
                        Case &H1 : Batch(data)
                        Case &H3 : Rpc(data)
                        Case &HE : TransactionRequest(data)
                        ' This stub answers any other message type, such as an attention (cancel)
                        ' or a bulk load, with an error, whereas SQL Server acts on it.
                        Case Else : Throw New SqlError(4002, "The stand-in does not take TDS messages of type " & type & ".")
                    End Select
                Catch ex As Exception When Not TypeOf ex Is IOException
                    out = New TdsWriter : ReportError(ex) : out.Done(&HFD, 2, 0, 0)
                End Try
                Send(True)
            Loop
        Catch ex As Exception ' client gone or server stopped
            Trace("connection ended", ex.Message)
        Finally
            Close()
        End Try
    End Sub

    Private Sub Send(tokens As Boolean)
        Dim b = out.Packets(4, tokens)
        net.Write(b, 0, b.Length)
    End Sub

    ''' <summary>Reads packets up to the end-of-message bit; Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef type As Integer) As Byte()
        Dim ms As New MemoryStream, first = True
        Do
            Dim h = ReadExact(8)
            If h Is Nothing Then Return Nothing
            If first Then type = h(0) : first = False
            Dim body = ReadExact(((CInt(h(2)) << 8) Or h(3)) - 8)
            If body Is Nothing Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    Private Function ReadExact(n As Integer) As Byte()
        Dim b(n - 1) As Byte, got = 0
        While got < n
            Dim r = net.Read(b, got, n - got)
            If r <= 0 Then Return Nothing
            got += r
        End While
        Return b
    End Function

    ''' <summary>LOGIN7: checks user and password, opens the SQLite file, answers ENVCHANGE, LOGINACK and DONE.</summary>
    Private Function Login(d As Byte()) As Boolean
        Dim field = Function(at As Integer) Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, at), BitConverter.ToUInt16(d, at + 2) * 2)
        ' The password travels with each byte's nibbles swapped and XOR A5: undo both.
        Dim pOff As Integer = BitConverter.ToUInt16(d, 44), pb(BitConverter.ToUInt16(d, 46) * 2 - 1) As Byte
        For i = 0 To pb.Length - 1
            Dim b As Integer = d(pOff + i) Xor &HA5
            pb(i) = CByte(((b << 4) And &HF0) Or (b >> 4))
        Next
        Dim user = field(40)
        ' Only the single user given to the constructor can log in. Its name is compared without
        ' regard to case and its password exactly, unlike SQL Server, which checks its own set of
        ' logins.
        If Not String.Equals(user, srv.User, StringComparison.OrdinalIgnoreCase) OrElse Encoding.Unicode.GetString(pb) <> srv.Password Then
            out.ErrorToken(18456, 14, "Login failed for user '" & user & "'.")
            out.Done(&HFD, 2, 0, 0)
            Return False
        End If
        If field(68) <> "" Then dbName = field(68)
        ' Whatever database the client names, this stub reads the data from the one SQLite file
        ' given at start, unlike SQL Server, where each database holds its own data.
        db = New SqliteConnection("Data Source=" & srv.DbFile)
        db.Open()
        Exec("PRAGMA busy_timeout = 10000")
        CreateCatalogViews()
        out.EnvChange(1, TdsWriter.BStr(dbName), TdsWriter.BStr("master"))
        out.EnvChange(7, TdsWriter.BBytes(TdsWriter.Collation), {0})
        out.LoginAck("Microsoft SQL Server")
        out.Done(&HFD, 0, 0, 0)
        Return True
    End Function

    ''' <summary>SQL batch: ALL_HEADERS, then the text.</summary>
    Private Sub Batch(d As Byte())
        Dim r As New TdsReader(d)
        r.SkipHeaders()
        Dim sql = Encoding.Unicode.GetString(d, r.Pos, d.Length - r.Pos)
        Trace("batch", sql)
        RunStatements(sql, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), &HFD)
    End Sub

    ''' <summary>RPC: sp_executesql (ProcID 10 or by name) or a stored procedure by name, with typed parameters.</summary>
    Private Sub Rpc(d As Byte())
        Dim r As New TdsReader(d)
        r.SkipHeaders()
        While r.Pos < d.Length
            Dim n = r.U16(), name = If(n = &HFFFF, "#" & r.U16(), r.Ucs(n))
            r.U16() ' option flags
            Dim ps As New List(Of KeyValuePair(Of String, Object))
            While r.Pos < d.Length AndAlso d(r.Pos) <> &H80 AndAlso d(r.Pos) <> &HFF
                Dim pn = r.BVarChar()
                r.U8() ' status flags
                ps.Add(New KeyValuePair(Of String, Object)(pn, r.TypedValue()))
            End While
            r.Pos += 1 ' batch separator, if any
            Trace("rpc " & name, String.Join(", ", ps.Select(Function(p) p.Key & "=" & Convert.ToString(p.Value))))
            If name = "#10" OrElse ProcName(name) = "sp_executesql" Then
                Dim args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For i = 2 To ps.Count - 1
                    args(ps(i).Key) = ps(i).Value
                Next
                Dim ok = RunStatements(CStr(ps(0).Value), args, &HFF)
                If ok Then out.ReturnStatus(0)
                out.Done(&HFE, If(ok, 1, 3), 0, 0)
                If Not ok Then Exit While
            ElseIf Not CallProc(ProcName(name), ps) Then
                Exit While
            End If
        End While
    End Sub

    ''' <summary>Transaction manager request (what SqlTransaction sends): begin, commit, rollback.</summary>
    Private Sub TransactionRequest(d As Byte())
        Dim r As New TdsReader(d)
        r.SkipHeaders()
        Dim req = r.U16()
        Trace("transaction request", CStr(req))
        Try
            Select Case req
                Case 5 : BeginTran()
                Case 7 : EndTran(True)
                Case 8 : EndTran(False)
                ' This stub handles only begin, commit and rollback. Other transaction manager
                ' requests that SQL Server supports, such as saving a savepoint, get error 8509
                ' here.
                Case Else : Throw New SqlError(8509, "Transaction manager request " & req & " is not supported.")
            End Select
            out.Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            ReportError(ex)
            out.Done(&HFD, 2, 0, 0)
        End Try
    End Sub
End Class
