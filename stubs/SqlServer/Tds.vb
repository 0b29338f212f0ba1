' Stand-in for SQL Server: the TDS 7.2 (MS-TDS) encoding that the stand-in reads from and writes to SqlClient.
Imports System.IO
Imports System.Text

''' <summary>Column types the stand-in sends back (INTN, NVARCHAR).</summary>
Friend Enum ColKind
    I4
    Str
End Enum

''' <summary>Builds the tokens of one server response and cuts them into packets.</summary>
Friend Class TdsWriter
    Public ReadOnly Buf As New MemoryStream
    Private ReadOnly W As New BinaryWriter(Buf)
    Private lastDone As Long = -1
    ' SQL_Latin1_General_CP1_CI_AS
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub U8(v As Integer)
        W.Write(CByte(v And &HFF))
    End Sub
    Sub U16(v As Integer)
        W.Write(CUShort(v And &HFFFF))
    End Sub
    Sub I32(v As Integer)
        W.Write(v)
    End Sub
    Sub I64(v As Long)
        W.Write(v)
    End Sub
    Sub Bytes(b As Byte())
        W.Write(b)
    End Sub
    Sub BVarChar(s As String)
        U8(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Shared Function BStr(s As String) As Byte()
        Return New Byte() {CByte(s.Length)}.Concat(Encoding.Unicode.GetBytes(s)).ToArray()
    End Function
    Shared Function BBytes(b As Byte()) As Byte()
        Return New Byte() {CByte(b.Length)}.Concat(b).ToArray()
    End Function

    ''' <summary>ENVCHANGE; new and old value come length-prefixed (BStr/BBytes).</summary>
    Sub EnvChange(type As Integer, newVal As Byte(), oldVal As Byte())
        U8(&HE3) : U16(1 + newVal.Length + oldVal.Length) : U8(type) : Bytes(newVal) : Bytes(oldVal)
    End Sub

    ''' <summary>LOGINACK for TDS 7.2, server version 9.00.5000 (so GetSchema uses its INFORMATION_SCHEMA queries).</summary>
    Sub LoginAck(progName As String)
        U8(&HAD) : U16(10 + progName.Length * 2)
        U8(1) : Bytes({&H72, &H9, 0, 2}) : BVarChar(progName) : Bytes({9, 0, &H13, &H88})
    End Sub

    ''' <summary>DONE (FD), DONEPROC (FE) or DONEINPROC (FF); status 1 = more, 2 = error, &H10 = count.</summary>
    Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        U8(token) : W.Flush() : lastDone = Buf.Position : U16(status) : U16(curCmd) : I64(count)
    End Sub

    Sub ReturnStatus(v As Integer)
        U8(&H79) : I32(v)
    End Sub

    Sub ErrorToken(number As Integer, cls As Integer, msg As String)
        Const server As String = "SQLSTANDIN"
        U8(&HAA) : U16(4 + 1 + 1 + 2 + msg.Length * 2 + 1 + server.Length * 2 + 1 + 4)
        I32(number) : U8(1) : U8(cls) : U16(msg.Length) : Bytes(Encoding.Unicode.GetBytes(msg))
        BVarChar(server) : BVarChar("") : I32(1)
    End Sub

    Sub ColMetadata(names As String(), kinds As ColKind())
        U8(&H81) : U16(names.Length)
        For i = 0 To names.Length - 1
            I32(0) : U16(1) ' user type, flags: nullable
            If kinds(i) = ColKind.I4 Then U8(&H26) : U8(4) Else U8(&HE7) : U16(8000) : Bytes(Collation)
            BVarChar(names(i))
        Next
    End Sub

    Sub Row(kinds As ColKind(), values As Object())
        U8(&HD1)
        For i = 0 To kinds.Length - 1
            Dim v = values(i)
            If IsDBNull(v) Then
                If kinds(i) = ColKind.I4 Then U8(0) Else U16(&HFFFF)
            ElseIf kinds(i) = ColKind.I4 Then
                U8(4) : I32(v)
            Else
                Dim b = Encoding.Unicode.GetBytes(CStr(v))
                U16(b.Length) : Bytes(b)
            End If
        Next
    End Sub

    ''' <summary>Ends the response (clears DONE_MORE on the last DONE) and cuts it into packets of the given type.</summary>
    Function Packets(type As Integer, tokens As Boolean) As Byte()
        If tokens AndAlso lastDone < 0 Then Done(&HFD, 0, 0, 0)
        W.Flush()
        Dim data = Buf.ToArray(), res As New MemoryStream, pos = 0, id = 1
        If tokens Then data(CInt(lastDone)) = data(CInt(lastDone)) And &HFE
        Do
            Dim n = Math.Min(4088, data.Length - pos), last = pos + n >= data.Length
            res.Write({CByte(type), CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, CByte(id And &HFF), 0}, 0, 8)
            res.Write(data, pos, n) : pos += n : id += 1
            If last Then Exit Do
        Loop
        Return res.ToArray()
    End Function
End Class

''' <summary>Reads a request message: primitives and typed RPC parameter values.</summary>
Friend Class TdsReader
    Public ReadOnly D As Byte()
    Public Pos As Integer

    Sub New(data As Byte())
        D = data
    End Sub
    Function U8() As Integer
        Pos += 1 : Return D(Pos - 1)
    End Function
    Function U16() As Integer
        Pos += 2 : Return BitConverter.ToUInt16(D, Pos - 2)
    End Function
    Function I32() As Integer
        Pos += 4 : Return BitConverter.ToInt32(D, Pos - 4)
    End Function
    Function Bytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(D, Pos, b, 0, n) : Pos += n : Return b
    End Function
    Function Ucs(chars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(chars * 2))
    End Function
    Function BVarChar() As String
        Return Ucs(U8())
    End Function

    ''' <summary>Skips ALL_HEADERS (first DWORD is their total length).</summary>
    Sub SkipHeaders()
        Pos += BitConverter.ToInt32(D, Pos)
    End Sub

    ''' <summary>TYPE_INFO followed by the value, as an RPC parameter carries them.</summary>
    Function TypedValue() As Object
        Dim t = U8(), raw As Byte()
        Select Case t
            Case &H1F : Return DBNull.Value
            Case &H30 : Return CInt(U8()) ' fixed-length types: tinyint, bit, smallint, int, bigint, real, float
            Case &H32 : Return U8() <> 0
            Case &H34 : Return Fixed(&H26, Bytes(2))
            Case &H38 : Return Fixed(&H26, Bytes(4))
            Case &H7F : Return Fixed(&H26, Bytes(8))
            Case &H3B : Return Fixed(&H6D, Bytes(4))
            Case &H3E : Return Fixed(&H6D, Bytes(8))
            Case &H26, &H68, &H6D ' INTN, BITN, FLTN
                U8()
                Dim n = U8()
                Return If(n = 0, DBNull.Value, Fixed(t, Bytes(n)))
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR, NCHAR, VARCHAR, CHAR, VARBINARY, BINARY
                U16()
                If t <> &HA5 AndAlso t <> &HAD Then Pos += 5 ' collation
                Dim n = U16()
                raw = If(n = &HFFFF, Nothing, Bytes(n))
            Case Else
                Throw New SqlError(8016, "The stand-in does not take parameters of TDS type 0x" & Hex(t) & ".")
        End Select
        If raw Is Nothing Then Return DBNull.Value
        Select Case t
            Case &HE7, &HEF : Return Encoding.Unicode.GetString(raw)
            Case &HA7, &HAF : Return Encoding.GetEncoding(1252).GetString(raw)
            Case Else : Return raw
        End Select
    End Function

    Private Shared Function Fixed(t As Integer, b As Byte()) As Object
        Select Case t
            Case &H26 : Return If(b.Length = 1, CInt(b(0)), If(b.Length = 2, CInt(BitConverter.ToInt16(b, 0)), If(b.Length = 4, CObj(BitConverter.ToInt32(b, 0)), BitConverter.ToInt64(b, 0))))
            Case &H68 : Return b(0) <> 0
            Case Else : Return If(b.Length = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
        End Select
    End Function
End Class

''' <summary>An error the stand-in reports as a SQL Server ERROR token with this number.</summary>
Friend Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer
    Sub New(number As Integer, msg As String)
        MyBase.New(msg)
        Me.Number = number
    End Sub
End Class
