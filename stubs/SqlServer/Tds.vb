' Stands in for SQL Server: the TDS (SQL Server wire protocol) side of the stand-in.
' One TdsSession serves one client connection on its own thread; the T-SQL itself is run by
' a Session (TSql.vb) on its own PostgreSQL connection.
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text

Namespace SqlServerStandIn

    ''' <summary>The kinds of column the stand-in sends back, each with its TDS TYPE_INFO.</summary>
    Public Enum ColKind
        Int
        Bit
        Float
        Dec
        DateTime
        NVarChar
        NVarCharMax
        VarBinaryMax
    End Enum

    Public Class ColInfo
        Public Name As String
        Public Kind As ColKind
        Public Size As Integer = 4
        Public Precision As Integer = 38
        Public Scale As Integer
    End Class

    ''' <summary>Builds the token stream of one answer (MS-TDS 2.2.7).</summary>
    Public Class TokenWriter
        Public ReadOnly Buf As New MemoryStream()
        Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
        Public Const DONE_MORE = &H1, DONE_ERROR = &H2, DONE_COUNT = &H10, DONE_ATTN = &H20
        Public Const CMD_SELECT = &HC1, CMD_INSERT = &HC3, CMD_DELETE = &HC4, CMD_UPDATE = &HC5

        Sub B(v As Integer)
            Buf.WriteByte(CByte(v And &HFF))
        End Sub
        Sub Bytes(a As Byte())
            Buf.Write(a, 0, a.Length)
        End Sub
        Sub U16(v As Integer)
            B(v) : B(v >> 8)
        End Sub
        Sub I32(v As Integer)
            Bytes(BitConverter.GetBytes(v))
        End Sub
        Sub U64(v As ULong)
            Bytes(BitConverter.GetBytes(v))
        End Sub
        Sub BVarChar(s As String)
            B(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
        End Sub
        Sub UsVarChar(s As String)
            U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
        End Sub

        ''' <summary>A token whose body is preceded by its 2-byte length.</summary>
        Sub LengthToken(tokenType As Integer, body As Action(Of TokenWriter))
            Dim inner As New TokenWriter()
            body(inner)
            B(tokenType) : U16(CInt(inner.Buf.Length)) : Bytes(inner.Buf.ToArray())
        End Sub

        Sub EnvChange(envType As Integer, newValue As Byte(), oldValue As Byte())
            LengthToken(&HE3, Sub(w)
                                  w.B(envType)
                                  w.B(newValue.Length) : w.Bytes(newValue)
                                  w.B(oldValue.Length) : w.Bytes(oldValue)
                              End Sub)
        End Sub

        Sub EnvChangeString(envType As Integer, newValue As String, oldValue As String)
            LengthToken(&HE3, Sub(w)
                                  w.B(envType) : w.BVarChar(newValue) : w.BVarChar(oldValue)
                              End Sub)
        End Sub

        Sub LoginAck()
            LengthToken(&HAD, Sub(w)
                                  w.B(1) : w.Bytes({&H74, 0, 0, 4})
                                  w.BVarChar("Microsoft SQL Server")
                                  w.Bytes({15, 0, 7, &HD0})
                              End Sub)
        End Sub

        Sub Done(tokenType As Integer, status As Integer, cmd As Integer, count As Long)
            B(tokenType) : U16(status) : U16(cmd) : U64(CULng(Math.Max(count, 0)))
        End Sub

        Sub [Error](number As Integer, cls As Integer, message As String)
            LengthToken(&HAA, Sub(w)
                                  w.I32(number) : w.B(1) : w.B(cls)
                                  w.UsVarChar(If(message.Length > 4000, message.Substring(0, 4000), message))
                                  ' The line number is always 1, unlike SQL Server, which reports
                                  ' the line of the batch where the error was raised.
                                  w.BVarChar("SCHEDULERGLOBALS") : w.BVarChar("") : w.I32(1)
                              End Sub)
        End Sub

        Sub ReturnStatus(v As Integer)
            B(&H79) : I32(v)
        End Sub

        Sub ColMetadata(cols As List(Of ColInfo))
            B(&H81) : U16(cols.Count)
            For Each c In cols
                I32(0) : U16(&H9)
                Select Case c.Kind
                    Case ColKind.Int : B(&H26) : B(c.Size)
                    Case ColKind.Bit : B(&H68) : B(1)
                    Case ColKind.Float : B(&H6D) : B(c.Size)
                    Case ColKind.Dec : B(&H6C) : B(17) : B(c.Precision) : B(c.Scale)
                    Case ColKind.DateTime : B(&H6F) : B(8)
                    Case ColKind.NVarChar : B(&HE7) : U16(8000) : Bytes(Collation)
                    Case ColKind.NVarCharMax : B(&HE7) : U16(&HFFFF) : Bytes(Collation)
                    Case ColKind.VarBinaryMax : B(&HA5) : U16(&HFFFF)
                End Select
                BVarChar(c.Name)
            Next
        End Sub

        Sub Row(cols As List(Of ColInfo), values As Object())
            B(&HD1)
            For i = 0 To cols.Count - 1
                Value(cols(i), values(i))
            Next
        End Sub

        Private Sub Value(c As ColInfo, v As Object)
            Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
            Select Case c.Kind
                Case ColKind.Int
                    If isNull Then B(0) : Return
                    B(c.Size)
                    Dim n = Convert.ToInt64(v)
                    For k = 0 To c.Size - 1
                        B(CInt((n >> (8 * k)) And &HFF))
                    Next
                Case ColKind.Bit
                    If isNull Then B(0) Else B(1) : B(If(Convert.ToBoolean(v), 1, 0))
                Case ColKind.Float
                    If isNull Then B(0) : Return
                    B(c.Size)
                    If c.Size = 4 Then Bytes(BitConverter.GetBytes(Convert.ToSingle(v))) Else Bytes(BitConverter.GetBytes(Convert.ToDouble(v)))
                Case ColKind.Dec
                    If isNull Then B(0) : Return
                    Dim d = Convert.ToDecimal(v)
                    Dim scaled = BigInteger.Abs(New BigInteger(Decimal.Round(d * Pow10(c.Scale), 0)))
                    B(17) : B(If(d < 0, 0, 1))
                    Dim mag = scaled.ToByteArray()
                    For k = 0 To 15
                        B(If(k < mag.Length, mag(k), 0))
                    Next
                Case ColKind.DateTime
                    If isNull Then B(0) : Return
                    Dim t = CDate(v)
                    Dim days = CInt((t.Date - New Date(1900, 1, 1)).TotalDays)
                    Dim ticks = CLng(Math.Round(t.TimeOfDay.TotalMilliseconds * 0.3))
                    If ticks >= 25920000 Then days += 1 : ticks = 0
                    B(8) : I32(days) : I32(CInt(ticks))
                Case ColKind.NVarChar
                    If isNull Then U16(&HFFFF) : Return
                    Dim bs = Encoding.Unicode.GetBytes(CStr(v))
                    U16(bs.Length) : Bytes(bs)
                Case ColKind.NVarCharMax, ColKind.VarBinaryMax
                    If isNull Then U64(&HFFFFFFFFFFFFFFFFUL) : Return
                    Dim bs = If(c.Kind = ColKind.VarBinaryMax, CType(v, Byte()), Encoding.Unicode.GetBytes(CStr(v)))
                    U64(CULng(bs.Length))
                    If bs.Length > 0 Then I32(bs.Length) : Bytes(bs)
                    I32(0)
            End Select
        End Sub

        Private Shared Function Pow10(n As Integer) As Decimal
            Dim r = 1D
            For k = 1 To n
                r *= 10D
            Next
            Return r
        End Function
    End Class

    ''' <summary>Serves one client connection: packets, PRELOGIN, LOGIN7, batches, RPC, transactions.</summary>
    Public Class TdsSession
        Private ReadOnly _client As TcpClient
        Private ReadOnly _net As NetworkStream
        Private _packetSize As Integer = 4096
        Private _session As Session

        Sub New(client As TcpClient)
            _client = client
            _net = client.GetStream()
        End Sub

        Sub Run()
            Try
                Using _client
                    Do
                        Dim msgType As Integer, reset As Boolean
                        Dim payload = ReadMessage(msgType, reset)
                        If payload Is Nothing Then Exit Do
                        If reset AndAlso _session IsNot Nothing Then _session.Reset()
                        Select Case msgType
                            Case &H12 : Send(&H4, PreloginReply())
                            Case &H10 : Send(&H4, Login(payload))
                            Case &H1 : Send(&H4, Batch(payload))
                            Case &H3 : Send(&H4, Rpc(payload))
                            Case &HE : Send(&H4, Transaction(payload))
                            ' An attention is only acknowledged. Each request is answered in full
                            ' before the next message is read, so nothing is left to cancel. SQL
                            ' Server, by contrast, stops the request that is still running.
                            Case &H6
                                Dim w As New TokenWriter()
                                w.Done(&HFD, TokenWriter.DONE_ATTN, 0, 0)
                                Send(&H4, w.Buf.ToArray())
                            Case Else
                                Console.Error.WriteLine("stand-in: unknown TDS message type " & msgType)
                                Exit Do
                        End Select
                    Loop
                End Using
            Catch ex As IOException
            Catch ex As SocketException
            Catch ex As ObjectDisposedException
            Catch ex As Exception
                Console.Error.WriteLine("stand-in: connection failed: " & ex.ToString())
            Finally
                If _session IsNot Nothing Then _session.Dispose()
            End Try
        End Sub

        ''' <summary>Joins packets up to the one with the EOM bit; Nothing when the client has gone.</summary>
        Private Function ReadMessage(ByRef msgType As Integer, ByRef reset As Boolean) As Byte()
            Dim data As New MemoryStream()
            Dim header(7) As Byte
            Dim first = True
            Do
                If Not ReadExact(header, 8) Then Return Nothing
                If first Then msgType = header(0) : reset = (header(1) And &H8) <> 0 : first = False
                Dim length = (CInt(header(2)) << 8) Or header(3)
                Dim body(length - 9) As Byte
                If length > 8 AndAlso Not ReadExact(body, length - 8) Then Return Nothing
                data.Write(body, 0, length - 8)
                If (header(1) And &H1) <> 0 Then Exit Do
            Loop
            Return data.ToArray()
        End Function

        Private Function ReadExact(buf As Byte(), count As Integer) As Boolean
            Dim got = 0
            While got < count
                Dim n = _net.Read(buf, got, count - got)
                If n <= 0 Then Return False
                got += n
            End While
            Return True
        End Function

        Private Sub Send(packetType As Integer, data As Byte())
            Dim chunk = _packetSize - 8
            Dim offset = 0
            Dim packetId = 1
            Do
                Dim n = Math.Min(chunk, data.Length - offset)
                Dim last = offset + n >= data.Length
                Dim header As Byte() = {CByte(packetType), CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, CByte(packetId And &HFF), 0}
                _net.Write(header, 0, 8)
                _net.Write(data, offset, n)
                offset += n : packetId += 1
                If last Then Exit Do
            Loop
            _net.Flush()
        End Sub

        Private Shared Function PreloginReply() As Byte()
            ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID (empty), MARS, terminator.
            Dim opts = {(0, New Byte() {15, 0, 7, &HD0, 0, 0}), (1, New Byte() {2}), (2, New Byte() {0}),
                        (3, New Byte() {}), (4, New Byte() {0})}
            Dim ms As New MemoryStream()
            Dim offset = opts.Length * 5 + 1
            For Each o In opts
                ms.WriteByte(CByte(o.Item1))
                ms.WriteByte(CByte(offset >> 8)) : ms.WriteByte(CByte(offset And &HFF))
                ms.WriteByte(0) : ms.WriteByte(CByte(o.Item2.Length))
                offset += o.Item2.Length
            Next
            ms.WriteByte(&HFF)
            For Each o In opts
                ms.Write(o.Item2, 0, o.Item2.Length)
            Next
            Return ms.ToArray()
        End Function

        ''' <summary>
        ''' Any login is accepted. The user name and password in the LOGIN7 record are never read,
        ''' whereas SQL Server checks them and fails the login when they are wrong.
        ''' </summary>
        Private Function Login(p As Byte()) As Byte()
            Dim requested = BitConverter.ToInt32(p, 8)
            Dim w As New TokenWriter()
            Try
                _session = New Session()
            Catch ex As Exception
                w.Error(4060, 11, "Cannot open database: " & ex.Message)
                w.Done(&HFD, TokenWriter.DONE_ERROR, 0, 0)
                Return w.Buf.ToArray()
            End Try
            ' The requested database name is only echoed back in the ENVCHANGE and is not given to
            ' the Session. SQL Server switches to that database, or fails the login if it cannot.
            Dim dbOffset = BitConverter.ToUInt16(p, 68), dbLength = BitConverter.ToUInt16(p, 70)
            Dim database = If(dbLength > 0, Encoding.Unicode.GetString(p, dbOffset, dbLength * 2), "scheduler")
            w.EnvChangeString(1, database, "master")
            w.EnvChange(7, TokenWriter.Collation, New Byte() {})
            w.LoginAck()
            If requested >= 512 AndAlso requested <= 32767 Then
                w.EnvChangeString(4, requested.ToString(), "4096")
                _packetSize = requested
            End If
            w.Done(&HFD, 0, 0, 0)
            Return w.Buf.ToArray()
        End Function

        Private Shared Function SkipHeaders(p As Byte()) As Integer
            Return BitConverter.ToInt32(p, 0)
        End Function

        Private Function Batch(p As Byte()) As Byte()
            Dim start = SkipHeaders(p)
            Dim sql = Encoding.Unicode.GetString(p, start, p.Length - start)
            Dim w As New TokenWriter()
            _session.Execute(sql, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), New ResultSink(w, False))
            w.Done(&HFD, 0, 0, 0)
            Return w.Buf.ToArray()
        End Function

        Private Function Transaction(p As Byte()) As Byte()
            Dim pos = SkipHeaders(p)
            Dim request = BitConverter.ToUInt16(p, pos)
            Dim w As New TokenWriter()
            Dim descriptor = BitConverter.GetBytes(CLng(_session.GetHashCode()) + 1)
            ' Only begin, commit and rollback requests act on the Session. Any other
            ' transaction-manager request, such as a savepoint, gets a plain DONE and does
            ' nothing; SQL Server carries it out or reports an error.
            Select Case request
                Case 5
                    _session.BeginTransaction()
                    w.EnvChange(8, descriptor, New Byte() {})
                Case 7
                    _session.EndTransaction(True)
                    w.EnvChange(9, New Byte() {}, descriptor)
                Case 8
                    _session.EndTransaction(False)
                    w.EnvChange(10, New Byte() {}, descriptor)
            End Select
            w.Done(&HFD, 0, 0, 0)
            Return w.Buf.ToArray()
        End Function

        ' ---- RPC: sp_executesql with its statement, declarations and named parameters ----

        Private Function Rpc(p As Byte()) As Byte()
            Dim pos = SkipHeaders(p)
            Dim nameLength = BitConverter.ToUInt16(p, pos) : pos += 2
            Dim procName As String
            If nameLength = &HFFFF Then
                procName = "#" & BitConverter.ToUInt16(p, pos) : pos += 2
            Else
                procName = Encoding.Unicode.GetString(p, pos, nameLength * 2) : pos += nameLength * 2
            End If
            pos += 2 ' option flags
            Dim values As New List(Of Object)
            Dim parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            ' Reading stops at the first batch separator, so only the first call of a batched RPC
            ' message is run. SQL Server runs each call in the message.
            While pos < p.Length AndAlso p(pos) <> &H80 AndAlso p(pos) <> &HFF
                Dim n = p(pos) : pos += 1
                Dim name = Encoding.Unicode.GetString(p, pos, n * 2) : pos += n * 2
                pos += 1 ' status flags
                Dim v = ReadParam(p, pos)
                If name <> "" Then parameters(name) = v Else values.Add(v)
            End While
            Dim w As New TokenWriter()
            ' Only sp_executesql runs here; any other procedure gets error 2812. The declaration
            ' string in values(1) is never parsed, so named parameters are bound without checking
            ' that they are declared or that their types match, unlike SQL Server.
            If (procName = "#10" OrElse procName.ToLowerInvariant().EndsWith("sp_executesql")) AndAlso values.Count >= 1 Then
                _session.Execute(CStr(values(0)), parameters, New ResultSink(w, True))
                w.ReturnStatus(0)
                w.Done(&HFE, 0, 0, 0)
            Else
                w.Error(2812, 16, "Could not find stored procedure '" & procName & "'.")
                w.Done(&HFE, TokenWriter.DONE_ERROR, 0, 0)
            End If
            Return w.Buf.ToArray()
        End Function

        ''' <summary>Reads one parameter's TYPE_INFO and value (MS-TDS 2.2.5.4, 2.2.6.6).</summary>
        Private Shared Function ReadParam(p As Byte(), ByRef pos As Integer) As Object
            Dim t = p(pos) : pos += 1
            Select Case t
                Case &H26, &H68, &H6D, &H6F, &H6E, &H24 ' INTN BITN FLTN DATETIMN MONEYN GUID
                    pos += 1
                    Dim n = p(pos) : pos += 1
                    If n = 0 Then Return DBNull.Value
                    Dim v = FixedValue(t, p, pos, n)
                    pos += n
                    Return v
                Case &H30, &H34, &H38, &H7F, &H32, &H3E, &H3B, &H3D ' fixed-length types
                    Dim n = Select1(t)
                    Dim v = FixedValue(t, p, pos, n)
                    pos += n
                    Return v
                Case &H6C, &H6A ' NUMERICN DECIMALN
                    pos += 1
                    Dim scale = p(pos + 1) : pos += 2
                    Dim n = p(pos) : pos += 1
                    If n = 0 Then Return DBNull.Value
                    Dim sign = p(pos)
                    Dim mag(n - 1) As Byte
                    Array.Copy(p, pos + 1, mag, 0, n - 1)
                    pos += n
                    Dim d = CDec(New BigInteger(mag))
                    For k = 1 To scale
                        d /= 10D
                    Next
                    Return If(sign = 0, -d, d)
                Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR NCHAR VARCHAR CHAR VARBINARY BINARY
                    Dim maxLen = BitConverter.ToUInt16(p, pos) : pos += 2
                    Dim isText = t <> &HA5 AndAlso t <> &HAD
                    If isText Then pos += 5
                    Dim raw As Byte()
                    If maxLen = &HFFFF Then
                        raw = ReadPlp(p, pos)
                    Else
                        Dim n = BitConverter.ToUInt16(p, pos) : pos += 2
                        If n = &HFFFF Then Return DBNull.Value
                        raw = New Byte(n - 1) {}
                        Array.Copy(p, pos, raw, 0, n) : pos += n
                    End If
                    If raw Is Nothing Then Return DBNull.Value
                    If Not isText Then Return raw
                    Return If(t = &HE7 OrElse t = &HEF, Encoding.Unicode.GetString(raw), Encoding.Latin1.GetString(raw))
                Case &H22, &H23, &H63 ' IMAGE TEXT NTEXT
                    pos += 4
                    If t <> &H22 Then pos += 5
                    Dim n = BitConverter.ToInt32(p, pos) : pos += 4
                    If n = -1 Then Return DBNull.Value
                    Dim raw(n - 1) As Byte
                    Array.Copy(p, pos, raw, 0, n) : pos += n
                    If t = &H22 Then Return raw
                    Return If(t = &H63, Encoding.Unicode.GetString(raw), Encoding.Latin1.GetString(raw))
                Case Else
                    Throw New NotSupportedException("parameter type 0x" & t.ToString("X2"))
            End Select
        End Function

        Private Shared Function Select1(t As Byte) As Integer
            Select Case t
                Case &H30, &H32 : Return 1
                Case &H34 : Return 2
                Case &H38, &H3B : Return 4
                Case Else : Return 8
            End Select
        End Function

        Private Shared Function FixedValue(t As Byte, p As Byte(), pos As Integer, n As Integer) As Object
            Select Case t
                Case &H68, &H32 : Return p(pos) <> 0
                Case &H6D, &H3E, &H3B
                    Return If(n = 4, CDbl(BitConverter.ToSingle(p, pos)), BitConverter.ToDouble(p, pos))
                Case &H6F, &H3D
                    If n = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(p, pos)).AddMinutes(BitConverter.ToUInt16(p, pos + 2))
                    Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(p, pos)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(p, pos + 4) / 0.3))
                Case &H6E
                    If n = 4 Then Return BitConverter.ToInt32(p, pos) / 10000D
                    Return ((CLng(BitConverter.ToInt32(p, pos)) << 32) Or BitConverter.ToUInt32(p, pos + 4)) / 10000D
                Case &H24
                    Dim g(15) As Byte
                    Array.Copy(p, pos, g, 0, 16)
                    Return New Guid(g).ToString()
                Case Else
                    Select Case n
                        Case 1 : Return CInt(p(pos))
                        Case 2 : Return CInt(BitConverter.ToInt16(p, pos))
                        Case 4 : Return BitConverter.ToInt32(p, pos)
                        Case Else : Return BitConverter.ToInt64(p, pos)
                    End Select
            End Select
        End Function

        Private Shared Function ReadPlp(p As Byte(), ByRef pos As Integer) As Byte()
            Dim total = BitConverter.ToUInt64(p, pos) : pos += 8
            If total = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
            Dim ms As New MemoryStream()
            Do
                Dim n = BitConverter.ToInt32(p, pos) : pos += 4
                If n = 0 Then Exit Do
                ms.Write(p, pos, n) : pos += n
            Loop
            Return ms.ToArray()
        End Function
    End Class

    ''' <summary>Where a Session puts the outcome of each statement: result sets, counts, errors.</summary>
    Public Class ResultSink
        Private ReadOnly _w As TokenWriter
        Private ReadOnly _inProc As Boolean
        Public HadError As Boolean

        Sub New(w As TokenWriter, inProc As Boolean)
            _w = w : _inProc = inProc
        End Sub

        Private ReadOnly Property DoneToken As Integer
            Get
                Return If(_inProc, &HFF, &HFD)
            End Get
        End Property

        Sub ResultSet(cols As List(Of ColInfo), rows As List(Of Object()))
            _w.ColMetadata(cols)
            For Each r In rows
                _w.Row(cols, r)
            Next
            _w.Done(DoneToken, TokenWriter.DONE_MORE Or TokenWriter.DONE_COUNT, TokenWriter.CMD_SELECT, rows.Count)
        End Sub

        Sub Count(cmd As Integer, n As Long)
            _w.Done(DoneToken, TokenWriter.DONE_MORE Or TokenWriter.DONE_COUNT, cmd, n)
        End Sub

        Sub [Error](number As Integer, message As String)
            HadError = True
            ' The severity is always 16, whatever the error number, unlike SQL Server, where the
            ' severity depends on the error.
            _w.Error(number, 16, message)
            _w.Done(DoneToken, TokenWriter.DONE_MORE Or TokenWriter.DONE_ERROR, 0, 0)
        End Sub
    End Class

End Namespace
