' Stand-in for SQL Server for local runs and tests (not part of the product).
' One TDS client connection: PRELOGIN (no encryption), LOGIN7, SQL batches, RPC sp_executesql,
' transaction manager requests and attention; results go back as COLMETADATA / ROW / DONE tokens.
' Each TDS connection has its own PostgreSQL session.
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports Npgsql

Public Class RawLiteral
    Public ReadOnly Text As String
    Public Sub New(t As String)
        Text = t
    End Sub
End Class

''' <summary>Little-endian token writer.</summary>
Public Class TokenBuffer
    Public ReadOnly Ms As New MemoryStream()
    Public Sub B(v As Integer)
        Ms.WriteByte(CByte(v And &HFF))
    End Sub
    Public Sub U16(v As Integer)
        B(v) : B(v >> 8)
    End Sub
    Public Sub I32(v As Integer)
        Ms.Write(BitConverter.GetBytes(v), 0, 4)
    End Sub
    Public Sub U32(v As UInteger)
        Ms.Write(BitConverter.GetBytes(v), 0, 4)
    End Sub
    Public Sub I64(v As Long)
        Ms.Write(BitConverter.GetBytes(v), 0, 8)
    End Sub
    Public Sub Bytes(v As Byte())
        Ms.Write(v, 0, v.Length)
    End Sub
    Public Sub BVarChar(s As String)
        B(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub UsVarChar(s As String)
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
End Class

Public Class TdsSession
    Implements IDisposable

    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34} ' SQL_Latin1_General_CP1_CI_AS
    Private Shared TxCounter As Long = 0

    Private Const TokColMetadata = &H81, TokRow = &HD1, TokDone = &HFD, TokDoneProc = &HFE, TokDoneInProc = &HFF
    Private Const TokError = &HAA, TokEnvChange = &HE3, TokLoginAck = &HAD, TokReturnStatus = &H79
    Private Const DoneMore = &H1, DoneError = &H2, DoneCount = &H10, DoneAttn = &H20

    Private ReadOnly _client As TcpClient
    Private ReadOnly _net As NetworkStream
    Private _pg As NpgsqlConnection
    Private _tx As NpgsqlTransaction
    Private _txId As Long
    Private _packetSize As Integer = 4096
    Private _tdsVersion As UInteger = &H74000004UI
    Private _resetPending As Boolean

    Public Sub New(client As TcpClient)
        _client = client
        _client.NoDelay = True
        _net = client.GetStream()
    End Sub

    Private ReadOnly Property Tds72 As Boolean
        Get
            Return _tdsVersion >= &H72000000UI
        End Get
    End Property

    ' ---------------------------------------------------------------- packets
    Private Function ReadExact(n As Integer) As Byte()
        Dim buf(n - 1) As Byte
        Dim got = 0
        While got < n
            Dim r = _net.Read(buf, got, n - got)
            If r <= 0 Then Return Nothing
            got += r
        End While
        Return buf
    End Function

    ''' <summary>Reads one message (all packets up to EOM). Returns Nothing at end of stream.</summary>
    Private Function ReadMessage(ByRef type As Integer, ByRef firstStatus As Integer) As Byte()
        Dim ms As New MemoryStream()
        Dim first = True
        Do
            Dim h = ReadExact(8)
            If h Is Nothing Then Return Nothing
            Dim len = (CInt(h(2)) << 8) Or h(3)
            If first Then type = h(0) : firstStatus = h(1) : first = False
            If len > 8 Then
                Dim body = ReadExact(len - 8)
                If body Is Nothing Then Return Nothing
                ms.Write(body, 0, body.Length)
            End If
            If (h(1) And 1) <> 0 Then Exit Do
        Loop
        Return ms.ToArray()
    End Function

    Private Sub Send(type As Integer, payload As Byte())
        Dim maxBody = _packetSize - 8
        Dim pos = 0
        Dim id = 1
        Do
            Dim n = Math.Min(maxBody, payload.Length - pos)
            Dim last = pos + n >= payload.Length
            Dim pkt(n + 7) As Byte
            pkt(0) = CByte(type)
            pkt(1) = CByte(If(last, 1, 0))
            pkt(2) = CByte((n + 8) >> 8)
            pkt(3) = CByte((n + 8) And &HFF)
            pkt(4) = 0 : pkt(5) = 0
            pkt(6) = CByte(id And &HFF)
            pkt(7) = 0
            Array.Copy(payload, pos, pkt, 8, n)
            _net.Write(pkt, 0, pkt.Length)
            pos += n
            id += 1
            If last Then Exit Do
        Loop
        _net.Flush()
    End Sub

    ' ---------------------------------------------------------------- main loop
    Public Sub Run()
        Do
            Dim type = 0, status = 0
            Dim msg = ReadMessage(type, status)
            If msg Is Nothing Then Exit Do
            ' Bits 0x08 and 0x10 trigger the same reset, and that reset only rolls back an open
            ' transaction. SQL Server keeps the transaction for 0x10 (reset without touching the
            ' transaction), and on reset it also restores session options and drops temporary
            ' objects, which never happens here.
            If (status And &H18) <> 0 Then ResetConnection()
            Select Case type
                Case 18 : SendPrelogin()
                Case 16 : DoLogin(msg)
                Case 1 : DoBatch(msg)
                Case 3 : DoRpc(msg)
                Case 14 : DoTm(msg)
                ' Nothing is cancelled here. Each request is fully answered before the next
                ' message is read, so the attention is only acknowledged, whereas SQL Server stops
                ' the running batch.
                Case 6
                    Dim tb As New TokenBuffer()
                    WriteDone(tb, TokDone, DoneAttn, 0, 0)
                    Send(4, tb.Ms.ToArray())
                Case Else
                    Dim tb As New TokenBuffer()
                    WriteError(tb, 50000, "stand-in: unsupported TDS message type " & type)
                    WriteDone(tb, TokDone, DoneError, 0, 0)
                    Send(4, tb.Ms.ToArray())
            End Select
        Loop
    End Sub

    Private Sub ResetConnection()
        If _tx IsNot Nothing Then
            Try : _tx.Rollback() : Catch : End Try
            _tx = Nothing
        End If
        _resetPending = True
    End Sub

    ''' <summary>Starts a response; acknowledges a connection reset that the request asked for.</summary>
    Private Function NewResponse() As TokenBuffer
        Dim tb As New TokenBuffer()
        If _resetPending Then
            _resetPending = False
            tb.B(TokEnvChange) : tb.U16(3) : tb.B(18) : tb.B(0) : tb.B(0)
        End If
        Return tb
    End Function

    Private Sub SendPrelogin()
        ' options: VERSION(0) 6 bytes, ENCRYPTION(1) 1 byte = NOT_SUP, INSTOPT(2) 1 byte, THREADID(3) 4 bytes, MARS(4) 1 byte
        Dim optCount = 5
        Dim headerLen = optCount * 5 + 1
        Dim tb As New TokenBuffer()
        Dim lens = {6, 1, 1, 4, 1}
        Dim off = headerLen
        For i = 0 To optCount - 1
            tb.B(i) : tb.B(off >> 8) : tb.B(off And &HFF) : tb.B(0) : tb.B(lens(i))
            off += lens(i)
        Next
        tb.B(&HFF)
        tb.Bytes(New Byte() {12, 0, &H10, &H0, 0, 0}) ' version 12.0.4096
        ' With NOT_SUP, TLS is never negotiated, while SQL Server offers encryption; a client that
        ' demands encryption cannot connect.
        tb.B(2)                                        ' ENCRYPT_NOT_SUP
        tb.B(0)
        tb.I32(0)
        tb.B(0)
        Send(4, tb.Ms.ToArray())
    End Sub

    Private Sub DoLogin(msg As Byte())
        ' The user name and password in the login are never read, so any credentials succeed; SQL
        ' Server rejects a bad login with error 18456.
        Dim clientVersion = BitConverter.ToUInt32(msg, 4)
        _tdsVersion = Math.Min(clientVersion, &H74000004UI)
        Dim reqSize = BitConverter.ToInt32(msg, 8)
        If reqSize >= 512 AndAlso reqSize <= 32767 Then _packetSize = reqSize
        Dim dbOff = BitConverter.ToUInt16(msg, 68), dbLen = BitConverter.ToUInt16(msg, 70)
        ' The database name appears only in the ENVCHANGE and error texts. Every session opens the
        ' one PostgreSQL database given by Program.PgConnString, whereas SQL Server opens the
        ' database requested.
        Dim db = If(dbLen > 0, Encoding.Unicode.GetString(msg, dbOff, dbLen * 2), "torvelin")

        Dim tb As New TokenBuffer()
        Try
            _pg = New NpgsqlConnection(Program.PgConnString)
            _pg.Open()
        Catch ex As Exception
            WriteError(tb, 4060, "Cannot open database """ & db & """ requested by the login (" & ex.Message & ")", 11)
            WriteDone(tb, TokDone, DoneError, 0, 0)
            Send(4, tb.Ms.ToArray())
            Return
        End Try
        ' database
        Dim envDb As New TokenBuffer()
        envDb.B(1) : envDb.BVarChar(db) : envDb.BVarChar("master")
        WriteEnv(tb, envDb)
        ' collation
        Dim envCol As New TokenBuffer()
        envCol.B(7) : envCol.B(5) : envCol.Bytes(Collation) : envCol.B(0)
        WriteEnv(tb, envCol)
        ' language
        Dim envLang As New TokenBuffer()
        envLang.B(2) : envLang.BVarChar("us_english") : envLang.BVarChar("")
        WriteEnv(tb, envLang)
        ' LOGINACK
        Dim ack As New TokenBuffer()
        ack.B(1)
        ack.B(CInt(_tdsVersion >> 24)) : ack.B(CInt((_tdsVersion >> 16) And &HFF)) : ack.B(CInt((_tdsVersion >> 8) And &HFF)) : ack.B(CInt(_tdsVersion And &HFF))
        ack.BVarChar("Microsoft SQL Server")
        ack.B(12) : ack.B(0) : ack.B(&H10) : ack.B(0)
        Dim ackBytes = ack.Ms.ToArray()
        tb.B(TokLoginAck) : tb.U16(ackBytes.Length) : tb.Bytes(ackBytes)
        ' packet size
        Dim envPs As New TokenBuffer()
        envPs.B(4) : envPs.BVarChar(_packetSize.ToString()) : envPs.BVarChar("4096")
        WriteEnv(tb, envPs)
        WriteDone(tb, TokDone, 0, 0, 0)
        Send(4, tb.Ms.ToArray())
    End Sub

    Private Sub WriteEnv(tb As TokenBuffer, body As TokenBuffer)
        Dim b = body.Ms.ToArray()
        tb.B(TokEnvChange) : tb.U16(b.Length) : tb.Bytes(b)
    End Sub

    Private Sub WriteTxEnv(tb As TokenBuffer, type As Integer, id As Long)
        tb.B(TokEnvChange) : tb.U16(11) : tb.B(type)
        If type = 8 Then
            tb.B(8) : tb.I64(id) : tb.B(0)
        Else
            tb.B(0) : tb.B(8) : tb.I64(id)
        End If
    End Sub

    Private Sub WriteDone(tb As TokenBuffer, token As Integer, status As Integer, curCmd As Integer, count As Long)
        tb.B(token) : tb.U16(status) : tb.U16(curCmd)
        If Tds72 Then tb.I64(count) Else tb.I32(CInt(count))
    End Sub

    Private Sub WriteError(tb As TokenBuffer, number As Integer, text As String, Optional cls As Integer = 16)
        If text.Length > 4000 Then text = text.Substring(0, 4000)
        Dim server = "torvelin"
        Dim len = 4 + 1 + 1 + 2 + text.Length * 2 + 1 + server.Length * 2 + 1 + If(Tds72, 4, 2)
        tb.B(TokError) : tb.U16(len)
        tb.I32(number) : tb.B(1) : tb.B(cls)
        tb.UsVarChar(text) : tb.BVarChar(server) : tb.BVarChar("")
        ' The line number is always 1, as is the state byte written above; SQL Server reports the
        ' line of the failing statement within the batch.
        If Tds72 Then tb.I32(1) Else tb.U16(1)
    End Sub

    ' ---------------------------------------------------------------- requests
    Private Function SkipAllHeaders(msg As Byte(), pos As Integer) As Integer
        If Not Tds72 OrElse msg.Length < 4 Then Return pos
        Dim total = BitConverter.ToInt32(msg, pos)
        If total < 4 OrElse total > msg.Length Then Return pos
        Return pos + total
    End Function

    Private Sub DoBatch(msg As Byte())
        Dim pos = SkipAllHeaders(msg, 0)
        Dim sql = Encoding.Unicode.GetString(msg, pos, msg.Length - pos)
        Dim tb = NewResponse()
        RunStatements(tb, sql, Nothing, False)
        Send(4, tb.Ms.ToArray())
    End Sub

    Private Sub DoTm(msg As Byte())
        Dim pos = SkipAllHeaders(msg, 0)
        Dim req = BitConverter.ToUInt16(msg, pos) : pos += 2
        Dim tb = NewResponse()
        Try
            Select Case req
                Case 5 ' begin
                    ' The isolation level and transaction name carried in the begin request are
                    ' not read, whereas SQL Server applies the requested isolation level.
                    BeginTx(tb)
                Case 7, 8 ' commit / rollback
                    Dim nameLen = msg(pos + 0)
                    Dim name = Encoding.Unicode.GetString(msg, pos + 1, nameLen * 2)
                    pos += 1 + nameLen * 2
                    Dim flags = If(pos < msg.Length, msg(pos), CByte(0))
                    If req = 8 AndAlso name.Length > 0 AndAlso _tx IsNot Nothing Then
                        _tx.Rollback(name)
                    ElseIf req = 7 Then
                        EndTx(tb, True)
                    Else
                        EndTx(tb, False)
                    End If
                    If (flags And 1) <> 0 Then BeginTx(tb)
                Case 9 ' save
                    Dim nameLen = msg(pos + 0)
                    Dim name = Encoding.Unicode.GetString(msg, pos + 1, nameLen * 2)
                    If _tx IsNot Nothing Then _tx.Save(name)
            End Select
            WriteDone(tb, TokDone, 0, 0, 0)
        Catch ex As PostgresException
            WriteError(tb, 50000, ex.MessageText)
            WriteDone(tb, TokDone, DoneError, 0, 0)
        End Try
        Send(4, tb.Ms.ToArray())
    End Sub

    Private Sub BeginTx(tb As TokenBuffer)
        ' A BEGIN while a transaction is open reuses it without counting nesting, so the first
        ' COMMIT commits everything. SQL Server counts @@TRANCOUNT and commits only at the
        ' outermost COMMIT.
        If _tx Is Nothing Then
            _tx = _pg.BeginTransaction()
            _txId = Threading.Interlocked.Increment(TxCounter)
        End If
        WriteTxEnv(tb, 8, _txId)
    End Sub

    Private Sub EndTx(tb As TokenBuffer, commit As Boolean)
        If _tx IsNot Nothing Then
            Try
                If commit Then _tx.Commit() Else _tx.Rollback()
            Finally
                _tx = Nothing
            End Try
        End If
        WriteTxEnv(tb, If(commit, 9, 10), _txId)
    End Sub

    ' ---------------------------------------------------------------- RPC
    Private Class TypeInfo
        Public Type As Integer
        Public MaxLen As Integer
        Public Prec As Integer
        Public Scale As Integer
        Public Plp As Boolean
        Public LenSize As Integer ' 0 fixed, 1, 2, 4 bytes of length prefix
        Public FixedLen As Integer
    End Class

    Private Function ReadTypeInfo(m As Byte(), ByRef p As Integer) As TypeInfo
        Dim ti As New TypeInfo With {.Type = m(p)}
        p += 1
        Select Case ti.Type
            Case &H1F : ti.FixedLen = 0
            Case &H30, &H32 : ti.FixedLen = 1
            Case &H34 : ti.FixedLen = 2
            Case &H38, &H3A, &H3B, &H7A : ti.FixedLen = 4
            Case &H3C, &H3D, &H3E, &H7F : ti.FixedLen = 8
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F
                ti.LenSize = 1 : ti.MaxLen = m(p) : p += 1
            Case &H6A, &H6C
                ti.LenSize = 1 : ti.MaxLen = m(p) : ti.Prec = m(p + 1) : ti.Scale = m(p + 2) : p += 3
            Case &H28
                ti.LenSize = 1
            Case &H29, &H2A, &H2B
                ti.LenSize = 1 : ti.Scale = m(p) : p += 1
            Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF
                ti.LenSize = 2 : ti.MaxLen = BitConverter.ToUInt16(m, p) : p += 2
                If ti.Type = &HA7 OrElse ti.Type = &HAF OrElse ti.Type = &HE7 OrElse ti.Type = &HEF Then p += 5
                If ti.MaxLen = &HFFFF Then ti.Plp = True
            Case &H22, &H23, &H63
                ti.LenSize = 4 : ti.MaxLen = BitConverter.ToInt32(m, p) : p += 4
                If ti.Type <> &H22 Then p += 5
            Case &HF1 ' xml
                ti.Plp = True
                Dim schemaPresent = m(p) : p += 1
                If schemaPresent <> 0 Then
                    p += 1 + m(p) * 2
                    p += 1 + m(p) * 2
                    p += 2 + BitConverter.ToUInt16(m, p) * 2
                End If
            Case Else
                ' Table-valued, sql_variant and CLR-type parameters land here and fail the whole
                ' request, although SQL Server accepts them.
                Throw New NotSupportedException("stand-in: unsupported parameter type 0x" & ti.Type.ToString("X2"))
        End Select
        Return ti
    End Function

    Private Shared ReadOnly Epoch1900 As New DateTime(1900, 1, 1)

    Private Function ReadValue(m As Byte(), ByRef p As Integer, ti As TypeInfo) As Object
        Dim data As Byte()
        If ti.Plp Then
            Dim total = BitConverter.ToUInt64(m, p) : p += 8
            If total = &HFFFFFFFFFFFFFFFFUL Then Return DBNull.Value
            Dim ms As New MemoryStream()
            Do
                Dim chunk = BitConverter.ToInt32(m, p) : p += 4
                If chunk = 0 Then Exit Do
                ms.Write(m, p, chunk) : p += chunk
            Loop
            data = ms.ToArray()
        ElseIf ti.LenSize = 0 Then
            data = New Byte(ti.FixedLen - 1) {}
            Array.Copy(m, p, data, 0, ti.FixedLen) : p += ti.FixedLen
            If ti.Type = &H1F Then Return DBNull.Value
        Else
            Dim len As Integer
            Select Case ti.LenSize
                Case 1
                    len = m(p) : p += 1
                    If len = 0 AndAlso ti.Type <> &HA5 Then Return DBNull.Value
                Case 2
                    len = BitConverter.ToUInt16(m, p) : p += 2
                    If len = &HFFFF Then Return DBNull.Value
                Case Else
                    ' text/ntext/image parameters: a text pointer may precede the length in some clients
                    len = BitConverter.ToInt32(m, p) : p += 4
                    If len = -1 Then Return DBNull.Value
            End Select
            data = New Byte(len - 1) {}
            Array.Copy(m, p, data, 0, len) : p += len
        End If
        Select Case ti.Type
            Case &HE7, &HEF, &H63, &HF1 : Return Encoding.Unicode.GetString(data)
            Case &HA7, &HAF, &H23 : Return Encoding.Latin1.GetString(data)
            Case &HA5, &HAD, &H22 : Return data
            Case &H30, &H32, &H34, &H38, &H7F, &H26
                Select Case data.Length
                    Case 1 : Return If(ti.Type = &H32, CObj(data(0) <> 0), CObj(CInt(data(0))))
                    Case 2 : Return CInt(BitConverter.ToInt16(data, 0))
                    Case 4 : Return BitConverter.ToInt32(data, 0)
                    Case Else : Return BitConverter.ToInt64(data, 0)
                End Select
            Case &H68 : Return data(0) <> 0
            Case &H3B, &H3E, &H6D
                If data.Length = 4 Then Return CDbl(BitConverter.ToSingle(data, 0))
                Return BitConverter.ToDouble(data, 0)
            Case &H3C, &H7A, &H6E
                If data.Length = 4 Then Return BitConverter.ToInt32(data, 0) / 10000D
                Dim hi = CLng(BitConverter.ToInt32(data, 0)), lo = CLng(BitConverter.ToUInt32(data, 4))
                Return ((hi << 32) Or lo) / 10000D
            Case &H3D, &H3A, &H6F
                If data.Length = 4 Then
                    Return Epoch1900.AddDays(BitConverter.ToUInt16(data, 0)).AddMinutes(BitConverter.ToUInt16(data, 2))
                End If
                Dim days = BitConverter.ToInt32(data, 0), ticks = BitConverter.ToUInt32(data, 4)
                Return Epoch1900.AddDays(days).AddTicks(CLng(Math.Round(ticks * 10000000.0 / 300.0)))
            Case &H6A, &H6C
                Dim mag As New BigInteger(data.Skip(1).Concat(New Byte() {0}).ToArray())
                Dim s = mag.ToString().PadLeft(ti.Scale + 1, "0"c)
                If ti.Scale > 0 Then s = s.Substring(0, s.Length - ti.Scale) & "." & s.Substring(s.Length - ti.Scale)
                If data(0) = 0 Then s = "(-" & s & ")"
                Return New RawLiteral(s)
            Case &H24 : Return New Guid(data)
            Case &H28 : Return New DateTime(1, 1, 1).AddDays(Days3(data, 0))
            Case &H29 : Return New TimeSpan(TimeTicks(data, 0, data.Length, ti.Scale))
            Case &H2A
                Dim tl = data.Length - 3
                Return New DateTime(1, 1, 1).AddDays(Days3(data, tl)).AddTicks(TimeTicks(data, 0, tl, ti.Scale))
            Case &H2B
                Dim tl = data.Length - 5
                Dim utc = New DateTime(1, 1, 1).AddDays(Days3(data, tl)).AddTicks(TimeTicks(data, 0, tl, ti.Scale))
                Dim offs = BitConverter.ToInt16(data, tl + 3)
                Return New DateTimeOffset(utc.AddMinutes(offs), TimeSpan.FromMinutes(offs))
        End Select
        Return DBNull.Value
    End Function

    Private Shared Function Days3(d As Byte(), o As Integer) As Integer
        Return d(o) Or (CInt(d(o + 1)) << 8) Or (CInt(d(o + 2)) << 16)
    End Function

    Private Shared Function TimeTicks(d As Byte(), o As Integer, n As Integer, scale As Integer) As Long
        Dim v As Long = 0
        For i = n - 1 To 0 Step -1
            v = (v << 8) Or d(o + i)
        Next
        For i = scale To 6
            v *= 10
        Next
        Return v
    End Function

    Private Sub DoRpc(msg As Byte())
        Dim tb = NewResponse()
        Try
            Dim p = SkipAllHeaders(msg, 0)
            Dim first = True
            While p < msg.Length
                If Not first Then
                    If msg(p) = &H80 OrElse msg(p) = &HFF Then p += 1 Else Exit While
                End If
                Dim nameLen = BitConverter.ToUInt16(msg, p) : p += 2
                Dim procName As String
                If nameLen = &HFFFF Then
                    Dim procId = BitConverter.ToUInt16(msg, p) : p += 2
                    ' Only sp_executesql runs, named or given as procedure id 10. Any other id or
                    ' name, even an existing procedure, gets error 2812 below, unlike SQL Server.
                    procName = If(procId = 10, "sp_executesql", "#" & procId)
                Else
                    procName = Encoding.Unicode.GetString(msg, p, nameLen * 2) : p += nameLen * 2
                End If
                p += 2 ' option flags
                Dim values As New List(Of KeyValuePair(Of String, Object))
                While p < msg.Length AndAlso msg(p) <> &H80 AndAlso msg(p) <> &HFF
                    Dim pn = msg(p)
                    Dim name = Encoding.Unicode.GetString(msg, p + 1, pn * 2)
                    p += 1 + pn * 2
                    p += 1 ' status flags
                    Dim ti = ReadTypeInfo(msg, p)
                    values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(msg, p, ti)))
                End While
                first = False
                Dim pname = procName.ToLowerInvariant()
                If pname.EndsWith("sp_executesql") AndAlso values.Count >= 1 Then
                    Dim prm As New Dictionary(Of String, String)
                    ' The parameter declaration list at index 1 is skipped, so declared types are
                    ' never checked. OUTPUT parameters never come back, because no RETURNVALUE
                    ' token is written, unlike SQL Server.
                    For i = 2 To values.Count - 1
                        Dim key = values(i).Key.ToLowerInvariant()
                        If Not key.StartsWith("@") Then key = "@" & key
                        Dim v = values(i).Value
                        prm(key) = If(TypeOf v Is RawLiteral, DirectCast(v, RawLiteral).Text, Translator.ValueLiteral(v))
                    Next
                    Dim ok = RunStatements(tb, CStr(values(0).Value), prm, True)
                    If ok Then tb.B(TokReturnStatus) : tb.I32(0)
                    WriteDone(tb, TokDoneProc, If(ok, 0, DoneError), 0, 0)
                    If Not ok Then Exit While
                Else
                    WriteError(tb, 2812, "Could not find stored procedure '" & procName & "'.")
                    WriteDone(tb, TokDoneProc, DoneError, 0, 0)
                    Exit While
                End If
            End While
        Catch ex As Exception When TypeOf ex IsNot IOException AndAlso TypeOf ex IsNot SocketException
            WriteError(tb, 50000, "stand-in: " & ex.Message)
            WriteDone(tb, TokDoneProc, DoneError, 0, 0)
        End Try
        Send(4, tb.Ms.ToArray())
    End Sub

    ' ---------------------------------------------------------------- statements
    ''' <summary>Runs the statements of a batch; writes their tokens. inProc: inside an RPC (DONEINPROC).
    ''' Returns False after an error (the error token and a DONE with the error flag are written).</summary>
    Private Function RunStatements(tb As TokenBuffer, sql As String, prm As Dictionary(Of String, String), inProc As Boolean) As Boolean
        Dim stmts As List(Of TStatement)
        Try
            stmts = Translator.SplitBatch(Translator.Tokenize(sql))
        Catch ex As Exception
            WriteError(tb, 102, "Incorrect syntax: " & ex.Message)
            WriteDone(tb, If(inProc, TokDoneInProc, TokDone), DoneError Or If(inProc, DoneMore, 0), 0, 0)
            Return False
        End Try
        Dim doneTok = If(inProc, TokDoneInProc, TokDone)
        If stmts.Count = 0 Then
            If Not inProc Then WriteDone(tb, TokDone, 0, 0, 0)
            Return True
        End If
        For i = 0 To stmts.Count - 1
            Dim st = stmts(i)
            Dim more = If(inProc OrElse i < stmts.Count - 1, DoneMore, 0)
            Dim kind = st.Kind
            Dim second = If(st.Toks.Count > 1, st.Toks(1).Text.ToUpperInvariant(), "")
            Try
                ' BEGIN DISTRIBUTED TRANSACTION opens only a local PostgreSQL transaction here,
                ' with no distributed coordination as in SQL Server.
                If kind = "BEGIN" AndAlso (second = "TRAN" OrElse second = "TRANSACTION" OrElse second = "DISTRIBUTED") Then
                    BeginTx(tb) : WriteDone(tb, doneTok, more, 0, 0) : Continue For
                ElseIf kind = "COMMIT" OrElse kind = "ROLLBACK" Then
                    If _tx Is Nothing Then
                        Throw New TSqlError(If(kind = "COMMIT", 3902, 3903), "The " & kind & " TRANSACTION request has no corresponding BEGIN TRANSACTION.")
                    End If
                    ' A ROLLBACK naming a savepoint still rolls back the whole transaction here,
                    ' while in SQL Server ROLLBACK TRANSACTION with a savepoint name undoes work
                    ' only back to that savepoint.
                    EndTx(tb, kind = "COMMIT") : WriteDone(tb, doneTok, more, 0, 0) : Continue For
                ElseIf kind = "SET" OrElse kind = "USE" OrElse kind = "PRINT" OrElse kind = "SAVE" Then
                    ' These statements are acknowledged and otherwise ignored, all unlike SQL
                    ' Server: SET NOCOUNT and other options have no effect (DONE still carries
                    ' counts), USE switches nothing, PRINT sends no message, and SAVE TRANSACTION
                    ' creates no savepoint.
                    WriteDone(tb, doneTok, more, 0, 0) : Continue For
                End If
                Dim pgSql = Translator.Translate(st.Toks, prm)
                ExecOne(tb, pgSql, kind, doneTok, more)
                If kind = "CREATE" OrElse kind = "ALTER" OrElse kind = "DROP" Then LoadColumnTypes(_pg)
            Catch ex As TSqlError
                WriteError(tb, ex.Number, ex.Message)
                WriteDone(tb, doneTok, DoneError Or If(inProc, DoneMore, 0), 0, 0)
                ' The batch stops at the first failing statement. SQL Server carries on after
                ' statement-level errors, such as a key violation, unless XACT_ABORT is on.
                Return False
            Catch ex As PostgresException
                WriteError(tb, MapError(ex), ex.MessageText & If(String.IsNullOrEmpty(ex.Detail), "", " " & ex.Detail))
                WriteDone(tb, doneTok, DoneError Or If(inProc, DoneMore, 0), 0, 0)
                Return False
            Catch ex As Exception When TypeOf ex IsNot IOException AndAlso TypeOf ex IsNot SocketException
                WriteError(tb, 50000, "stand-in: " & ex.Message)
                WriteDone(tb, doneTok, DoneError Or If(inProc, DoneMore, 0), 0, 0)
                Return False
            End Try
        Next
        Return True
    End Function

    Private Class TSqlError
        Inherits Exception
        Public ReadOnly Number As Integer
        Public Sub New(n As Integer, m As String)
            MyBase.New(m)
            Number = n
        End Sub
    End Class

    Public Shared Sub LoadColumnTypes(c As NpgsqlConnection)
        Using cmd As New NpgsqlCommand("select column_name::text, data_type::text from information_schema.columns where table_schema = 'public'", c)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Translator.ColumnTypes(r.GetString(0).ToLowerInvariant()) = r.GetString(1)
                End While
            End Using
        End Using
    End Sub

    Private Shared Function MapError(ex As PostgresException) As Integer
        Select Case ex.SqlState
            Case "23505" : Return 2627   ' unique key violation
            Case "23502" : Return 515    ' cannot insert NULL
            Case "23503" : Return 547    ' constraint conflict
            Case "42P01" : Return 208    ' invalid object name
            Case "42703" : Return 207    ' invalid column name
            Case "42601" : Return 102    ' incorrect syntax
            Case "22P02", "22007", "22008" : Return 245 ' conversion failed
            Case "22001" : Return 8152   ' string or binary data would be truncated
            Case "22012" : Return 8134   ' divide by zero
            Case "42P07" : Return 2714   ' object already exists
            Case Else : Return 50000
        End Select
    End Function

    Private Sub ExecOne(tb As TokenBuffer, pgSql As String, kind As String, doneTok As Integer, more As Integer)
        Const Sp = "tds_stmt"
        If _tx IsNot Nothing Then _tx.Save(Sp)
        Dim cols As List(Of OutCol) = Nothing
        ' All rows are read before any token is written, so a large result is held entirely in
        ' memory; SQL Server streams its rows.
        Dim rows As New List(Of Object())
        Dim affected As Integer = -1
        Try
            Using cmd As New NpgsqlCommand(pgSql, _pg)
                cmd.CommandTimeout = 0
                Using r = cmd.ExecuteReader()
                    If r.FieldCount > 0 Then
                        cols = DescribeColumns(r)
                        While r.Read()
                            Dim vals(r.FieldCount - 1) As Object
                            For c = 0 To r.FieldCount - 1
                                vals(c) = ReadPg(r, c)
                            Next
                            rows.Add(vals)
                        End While
                    End If
                    While r.NextResult() : End While
                    affected = r.RecordsAffected
                End Using
            End Using
            If _tx IsNot Nothing Then _tx.Release(Sp)
        Catch ex As Exception
            If _tx IsNot Nothing Then
                Try
                    _tx.Rollback(Sp)
                Catch
                End Try
            End If
            Throw
        End Try
        Dim curCmd = 0
        Select Case kind
            Case "SELECT" : curCmd = &HC1
            Case "INSERT" : curCmd = &HC3
            Case "DELETE" : curCmd = &HC4
            Case "UPDATE" : curCmd = &HC5
        End Select
        If cols IsNot Nothing Then
            FinishColumns(cols, rows)
            WriteColMetadata(tb, cols)
            For Each row In rows
                tb.B(TokRow)
                For c = 0 To cols.Count - 1
                    WriteValue(tb, cols(c), row(c))
                Next
            Next
            WriteDone(tb, doneTok, more Or DoneCount, If(curCmd = 0, &HC1, curCmd), rows.Count)
        ElseIf curCmd <> 0 AndAlso affected >= 0 Then
            WriteDone(tb, doneTok, more Or DoneCount, curCmd, affected)
        Else
            WriteDone(tb, doneTok, more, curCmd, 0)
        End If
    End Sub

    ' ---------------------------------------------------------------- result columns
    Private Enum OutKind
        Int2
        Int4
        Int8
        Bit
        Dec
        Flt4
        Flt8
        DateTime
        NVar
        Bin
    End Enum

    Private Class OutCol
        Public Name As String
        Public Kind As OutKind
        Public Prec As Integer = 38
        Public Scale As Integer = -1
        Public Max As Boolean
    End Class

    Private Function DescribeColumns(r As NpgsqlDataReader) As List(Of OutCol)
        Dim schema = r.GetColumnSchema()
        Dim res As New List(Of OutCol)
        For c = 0 To r.FieldCount - 1
            Dim oc As New OutCol With {.Name = r.GetName(c)}
            If oc.Name = "?column?" Then oc.Name = ""
            Dim tn = r.GetPostgresType(c).InternalName
            Select Case tn
                Case "int2" : oc.Kind = OutKind.Int2
                Case "int4", "oid" : oc.Kind = OutKind.Int4
                Case "int8" : oc.Kind = OutKind.Int8
                Case "bool" : oc.Kind = OutKind.Bit
                Case "numeric", "money"
                    oc.Kind = OutKind.Dec
                    Dim sc = schema(c)
                    If sc.NumericPrecision.HasValue AndAlso sc.NumericPrecision.Value > 0 AndAlso sc.NumericPrecision.Value <= 38 AndAlso sc.NumericScale.HasValue Then
                        oc.Prec = sc.NumericPrecision.Value : oc.Scale = sc.NumericScale.Value
                    End If
                Case "float4" : oc.Kind = OutKind.Flt4
                Case "float8" : oc.Kind = OutKind.Flt8
                Case "timestamp", "timestamptz", "date" : oc.Kind = OutKind.DateTime
                Case "bytea" : oc.Kind = OutKind.Bin
                ' Every PostgreSQL type not listed, uuid and time among them, comes back as
                ' nvarchar text where SQL Server would send uniqueidentifier or time, and money
                ' comes back as decimal rather than money.
                Case Else : oc.Kind = OutKind.NVar
            End Select
            res.Add(oc)
        Next
        Return res
    End Function

    Private Function ReadPg(r As NpgsqlDataReader, c As Integer) As Object
        If r.IsDBNull(c) Then Return Nothing
        Dim tn = r.GetPostgresType(c).InternalName
        Select Case tn
            Case "int2", "int4", "int8", "bool", "numeric", "float4", "float8", "bytea", "timestamp", "date", "oid"
                Dim v = r.GetValue(c)
                If TypeOf v Is DateOnly Then Return CType(v, DateOnly).ToDateTime(TimeOnly.MinValue)
                Return v
            Case "timestamptz" : Return r.GetFieldValue(Of DateTime)(c).ToLocalTime()
            Case "money" : Return r.GetFieldValue(Of Decimal)(c)
            Case Else
                Try
                    Return r.GetFieldValue(Of String)(c)
                Catch ex As InvalidCastException
                    Return Convert.ToString(r.GetValue(c), Globalization.CultureInfo.InvariantCulture)
                End Try
        End Select
    End Function

    Private Sub FinishColumns(cols As List(Of OutCol), rows As List(Of Object()))
        For c = 0 To cols.Count - 1
            Dim oc = cols(c)
            If oc.Kind = OutKind.Dec AndAlso oc.Scale < 0 Then
                Dim sc = 0
                For Each row In rows
                    If row(c) IsNot Nothing Then sc = Math.Max(sc, CInt((Decimal.GetBits(CDec(row(c)))(3) >> 16) And &HFF))
                Next
                ' Without a declared scale, precision becomes 38 and scale the largest scale seen
                ' in the rows, capped at 18, so two reads of the same column can report different
                ' metadata; SQL Server reports the declared type.
                oc.Prec = 38 : oc.Scale = Math.Min(sc, 18)
            ElseIf oc.Kind = OutKind.NVar Then
                For Each row In rows
                    If row(c) IsNot Nothing AndAlso CStr(row(c)).Length > 4000 Then oc.Max = True : Exit For
                Next
            ElseIf oc.Kind = OutKind.Bin Then
                For Each row In rows
                    If row(c) IsNot Nothing AndAlso CType(row(c), Byte()).Length > 8000 Then oc.Max = True : Exit For
                Next
            End If
        Next
    End Sub

    Private Sub WriteColMetadata(tb As TokenBuffer, cols As List(Of OutCol))
        tb.B(TokColMetadata) : tb.U16(cols.Count)
        For Each oc In cols
            If Tds72 Then tb.I32(0) Else tb.U16(0)
            ' Every column is flagged nullable whatever its definition, whereas SQL Server reports
            ' each column's real nullability.
            tb.U16(&H1 Or &H8) ' nullable, updateable unknown
            Select Case oc.Kind
                Case OutKind.Int2 : tb.B(&H26) : tb.B(2)
                Case OutKind.Int4 : tb.B(&H26) : tb.B(4)
                Case OutKind.Int8 : tb.B(&H26) : tb.B(8)
                Case OutKind.Bit : tb.B(&H68) : tb.B(1)
                Case OutKind.Dec : tb.B(&H6A) : tb.B(17) : tb.B(oc.Prec) : tb.B(oc.Scale)
                Case OutKind.Flt4 : tb.B(&H6D) : tb.B(4)
                Case OutKind.Flt8 : tb.B(&H6D) : tb.B(8)
                Case OutKind.DateTime : tb.B(&H6F) : tb.B(8)
                Case OutKind.Bin : tb.B(&HA5) : tb.U16(If(oc.Max, &HFFFF, 8000))
                ' All text goes out as nvarchar(4000) or nvarchar(max) with one fixed collation,
                ' whatever the source column's type and length.
                Case Else : tb.B(&HE7) : tb.U16(If(oc.Max, &HFFFF, 8000)) : tb.Bytes(Collation)
            End Select
            tb.BVarChar(If(oc.Name.Length > 128, oc.Name.Substring(0, 128), oc.Name))
        Next
    End Sub

    Private Sub WriteValue(tb As TokenBuffer, oc As OutCol, v As Object)
        Select Case oc.Kind
            Case OutKind.Int2, OutKind.Int4, OutKind.Int8
                If v Is Nothing Then tb.B(0) : Return
                Dim l = Convert.ToInt64(v)
                If oc.Kind = OutKind.Int2 Then
                    tb.B(2) : tb.U16(CInt(l))
                ElseIf oc.Kind = OutKind.Int4 Then
                    tb.B(4) : tb.I32(CInt(l))
                Else
                    tb.B(8) : tb.I64(l)
                End If
            Case OutKind.Bit
                If v Is Nothing Then tb.B(0) : Return
                tb.B(1) : tb.B(If(CBool(v), 1, 0))
            Case OutKind.Flt4
                If v Is Nothing Then tb.B(0) : Return
                tb.B(4) : tb.Bytes(BitConverter.GetBytes(Convert.ToSingle(v)))
            Case OutKind.Flt8
                If v Is Nothing Then tb.B(0) : Return
                tb.B(8) : tb.Bytes(BitConverter.GetBytes(Convert.ToDouble(v)))
            Case OutKind.DateTime
                If v Is Nothing Then tb.B(0) : Return
                Dim dt = CDate(v)
                Dim days = CInt(Math.Floor((dt.Date - Epoch1900).TotalDays))
                Dim ticks = CLng(Math.Round(dt.TimeOfDay.Ticks * 300.0 / 10000000.0))
                If ticks >= 300L * 86400L Then days += 1 : ticks = 0
                tb.B(8) : tb.I32(days) : tb.U32(CUInt(ticks))
            Case OutKind.Dec
                If v Is Nothing Then tb.B(0) : Return
                Dim d = CDec(v)
                Dim bits = Decimal.GetBits(d)
                Dim scale = (bits(3) >> 16) And &HFF
                Dim mag = New BigInteger(CUInt(bits(2))) << 64 Or New BigInteger(CUInt(bits(1))) << 32 Or New BigInteger(CUInt(bits(0)))
                If scale < oc.Scale Then
                    mag *= BigInteger.Pow(10, oc.Scale - scale)
                ElseIf scale > oc.Scale Then
                    Dim div = BigInteger.Pow(10, scale - oc.Scale)
                    Dim remainder As BigInteger
                    mag = BigInteger.DivRem(mag, div, remainder)
                    If remainder * 2 >= div Then mag += 1
                End If
                Dim raw = mag.ToByteArray()
                Dim buf(15) As Byte
                Array.Copy(raw, buf, Math.Min(16, raw.Length))
                tb.B(17) : tb.B(If(d < 0, 0, 1)) : tb.Bytes(buf)
            Case OutKind.Bin
                WriteVarBytes(tb, If(v Is Nothing, Nothing, CType(v, Byte())), oc.Max)
            Case Else
                WriteVarBytes(tb, If(v Is Nothing, Nothing, Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))), oc.Max)
        End Select
    End Sub

    Private Sub WriteVarBytes(tb As TokenBuffer, b As Byte(), plp As Boolean)
        If plp Then
            If b Is Nothing Then tb.I64(-1) : Return
            tb.I64(b.Length)
            If b.Length > 0 Then tb.I32(b.Length) : tb.Bytes(b)
            tb.I32(0)
        Else
            If b Is Nothing Then tb.U16(&HFFFF) : Return
            tb.U16(b.Length) : tb.Bytes(b)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If _tx IsNot Nothing Then _tx.Rollback()
        Catch
        End Try
        Try
            _pg?.Dispose()
        Catch
        End Try
    End Sub
End Class
