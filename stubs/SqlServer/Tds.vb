' stand-in for SQL Server: the TDS 7.4 side (MS-TDS), only as far as System.Data.SqlClient uses it:
' PRELOGIN (encryption not supported, so no TLS), LOGIN7, SQL batch, RPC sp_executesql (parameters
' inlined as literals), transaction manager begin/commit/rollback, attention, reset connection.
' Results go out as COLMETADATA / ROW / DONE; PostgreSQL errors as ERROR (50000, state 1, class 16).
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports Npgsql

Public Class TdsSession
    Private ReadOnly Sock As Socket
    Private ReadOnly Net As NetworkStream
    Private ReadOnly Spid As Integer
    Private PacketSize As Integer = 4096
    Private Pg As NpgsqlConnection
    Private TxDesc As Long
    Private TxFailed As Boolean    ' a statement failed inside the open transaction
    Private Shared LastTx As Long

    Public Sub New(s As Socket, id As Integer)
        Sock = s : Spid = id : Net = New NetworkStream(s, True)
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte, status As Byte
                Dim msg = ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                If Program.Trace Then Console.Error.WriteLine("[tds " & Spid & "] message type " & type & ", status " & status & ", " & msg.Length & " bytes")
                ' RESETCONNECTION: a pooled connection is taken again; end what the last user left open.
                If (status And &H8) <> 0 AndAlso Pg IsNot Nothing Then EndTransaction("ROLLBACK")
                Select Case type
                    Case 18 : Send(PreLoginReply())
                    Case 16 : If Not Login(msg) Then Exit Do
                    Case 1 : RunSql(Encoding.Unicode.GetString(msg, HeadersEnd(msg), msg.Length - HeadersEnd(msg)), False)
                    Case 3 : Rpc(msg)
                    Case 14 : TransMgr(msg)
                    Case 6
                        ' Attention is acknowledged at once with a DONE carrying status 0x20, and
                        ' nothing is cancelled, because each request here has already finished
                        ' before the next message is read. SQL Server first stops the request that
                        ' is running.
                        Dim w As New TokenWriter : w.Done(&HFD, &H20, 0, 0) : Send(w.ToArray())
                    Case Else
                        Dim w As New TokenWriter : w.ErrorToken("stand-in: TDS message type " & type & " is not supported") : w.Done(&HFD, 2, 0, 0) : Send(w.ToArray())
                End Select
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine("[tds " & Spid & "] " & ex.ToString())
        Finally
            If Pg IsNot Nothing Then Pg.Dispose()
            Sock.Close()
        End Try
    End Sub

    ' ---- packets ----

    Private Function ReadExact(n As Integer) As Byte()
        Dim b(n - 1) As Byte, got = 0
        While got < n
            Dim k = Net.Read(b, got, n - got)
            If k = 0 Then Return Nothing
            got += k
        End While
        Return b
    End Function

    ' One message: the payloads of its packets up to the one with END OF MESSAGE.
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream
        Dim first = True
        Do
            Dim h = ReadExact(8)
            If h Is Nothing Then Return Nothing
            Dim len = (CInt(h(2)) << 8) Or h(3)
            Dim p = ReadExact(len - 8)
            If p Is Nothing Then Return Nothing
            If first Then type = h(0) : status = h(1) : first = False
            ms.Write(p, 0, p.Length)
            If (h(1) And 1) <> 0 Then Exit Do
        Loop
        Return ms.ToArray()
    End Function

    Private Sub Send(payload As Byte())
        Dim max = PacketSize - 8, off = 0, id = 1
        Do
            Dim n = Math.Min(max, payload.Length - off)
            Dim last = off + n >= payload.Length
            Dim pk(n + 7) As Byte
            pk(0) = 4 : pk(1) = If(last, CByte(1), CByte(0))
            pk(2) = CByte((n + 8) >> 8) : pk(3) = CByte((n + 8) And &HFF)
            pk(4) = CByte((Spid >> 8) And &HFF) : pk(5) = CByte(Spid And &HFF)
            pk(6) = CByte(id And &HFF)
            Buffer.BlockCopy(payload, off, pk, 8, n)
            Net.Write(pk, 0, pk.Length)
            off += n : id += 1
            If last Then Exit Do
        Loop
    End Sub

    ' Where the data starts after ALL_HEADERS (its first DWORD is its own total length).
    Private Shared Function HeadersEnd(msg As Byte()) As Integer
        If msg.Length < 4 Then Return 0
        Dim total = BitConverter.ToInt32(msg, 0)
        Return If(total >= 4 AndAlso total <= msg.Length, total, 0)
    End Function

    ' ---- login ----

    Private Shared Function PreLoginReply() As Byte()
        ' options VERSION, ENCRYPTION, INSTOPT, MARS, then the terminator; data follows at offset 21.
        Dim opts = {New Byte() {0, 16, 0, 3, &HE8, 0, 0}, New Byte() {1, 2}, New Byte() {2, 0}, New Byte() {4, 0}}
        Dim head As New List(Of Byte), data As New List(Of Byte)
        Dim off = opts.Length * 5 + 1
        For Each o In opts
            Dim n = o.Length - 1
            head.AddRange({o(0), CByte(off >> 8), CByte(off And &HFF), CByte(n >> 8), CByte(n And &HFF)})
            data.AddRange(o.Skip(1))
            off += n
        Next
        head.Add(&HFF)
        head.AddRange(data)
        Return head.ToArray()
    End Function

    ''' <summary>
    ''' Any login name and password is accepted, and PostgreSQL is always opened with
    ''' Program.PgConnString. The database named in LOGIN7 is only echoed back in the ENVCHANGE and
    ''' does not pick the database. SQL Server, by contrast, checks the credentials and switches to
    ''' the database that was asked for.
    ''' </summary>
    Private Function Login(msg As Byte()) As Boolean
        Dim requested = BitConverter.ToInt32(msg, 8)
        Dim db = Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, 68), BitConverter.ToUInt16(msg, 70) * 2)
        Dim w As New TokenWriter
        Try
            Pg = New NpgsqlConnection(Program.PgConnString)
            Pg.Open()
        Catch ex As Exception
            w.ErrorToken("stand-in: cannot reach PostgreSQL: " & ex.Message)
            w.Done(&HFD, 2, 0, 0)
            Send(w.ToArray())
            Return False
        End Try
        w.EnvChange(1, TokenWriter.BVarChar(db), TokenWriter.BVarChar("master"))
        w.EnvChange(7, TokenWriter.BVarByte(TokenWriter.Collation), TokenWriter.BVarByte({}))
        w.LoginAck()
        Dim size = Math.Max(512, Math.Min(32767, If(requested = 0, 4096, requested)))
        w.EnvChange(4, TokenWriter.BVarChar(size.ToString()), TokenWriter.BVarChar(PacketSize.ToString()))
        w.Done(&HFD, 0, 0, 0)
        Send(w.ToArray())
        PacketSize = size
        Return True
    End Function

    ' ---- requests ----

    ' Runs a batch (or sp_executesql's statement when inProc): one result per statement.
    Private Sub RunSql(sql As String, inProc As Boolean)
        Dim w As New TokenWriter
        Dim doneTok As Byte = If(inProc, CByte(&HFF), CByte(&HFD))
        Dim pend As Integer() = Nothing   ' status, curcmd, count of the last statement's DONE
        Dim failed = False
        For Each st In TSql.SplitStatements(TSql.Tokenize(sql))
            Dim res As StmtResult
            Try
                res = Program.RunStatement(Pg, st)
            Catch ex As Exception
                Console.Error.WriteLine("[tds " & Spid & "] error: " & Program.ErrorText(ex) & vbLf & "  in: " & TSql.ToPg(st))
                If pend IsNot Nothing Then w.Done(doneTok, pend(0) Or 1, pend(1), pend(2))
                pend = Nothing
                w.ErrorToken(Program.ErrorText(ex))
                failed = True
                ' PostgreSQL aborts the whole open transaction after a failed statement, so the
                ' failure is remembered here. SQL Server without XACT_ABORT keeps the transaction
                ' usable, and a later COMMIT keeps the work of the statements that succeeded.
                If TxDesc <> 0 Then TxFailed = True
                ' The batch stops at the first failing statement. For many class 16 errors, SQL
                ' Server goes on with the statements that follow.
                Exit For
            End Try
            If pend IsNot Nothing Then w.Done(doneTok, pend(0) Or 1, pend(1), pend(2))
            If res.Cols IsNot Nothing Then w.Result(res)
            pend = {If(res.Count >= 0, &H10, 0), res.CurCmd, CInt(Math.Max(0, res.Count))}
        Next
        If inProc Then
            If pend IsNot Nothing Then w.Done(&HFF, pend(0) Or 1, pend(1), pend(2))
            w.ReturnStatus(If(failed, -6, 0))
            w.Done(&HFE, If(failed, 2, 0), 0, 0)
        ElseIf failed Then
            w.Done(&HFD, 2, 0, 0)
        ElseIf pend IsNot Nothing Then
            w.Done(&HFD, pend(0), pend(1), pend(2))
        Else
            w.Done(&HFD, 0, 0, 0)
        End If
        Send(w.ToArray())
    End Sub

    ' RPC: sp_executesql (ProcID 10 or by name) with the statement, the declarations, then the values.
    Private Sub Rpc(msg As Byte())
        Dim r As New PayloadReader(msg, HeadersEnd(msg))
        Dim nameLen = r.ReadUShort()
        Dim proc = If(nameLen = &HFFFF, "#" & r.ReadUShort(), r.Unicode(nameLen))
        r.ReadUShort() ' option flags
        Dim ps As New List(Of KeyValuePair(Of String, Object))
        Try
            While r.Pos < msg.Length AndAlso msg(r.Pos) < &H80
                Dim name = r.Unicode(r.ReadByte())
                r.ReadByte() ' status flags
                ps.Add(New KeyValuePair(Of String, Object)(name, r.Value()))
            End While
        Catch ex As Exception
            Dim e As New TokenWriter : e.ErrorToken("stand-in: " & ex.Message) : e.Done(&HFE, 2, 0, 0) : Send(e.ToArray()) : Return
        End Try
        ' Only sp_executesql is run, and any other procedure gets an error here, while SQL Server
        ' would execute it.
        If proc <> "#10" AndAlso Not proc.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse ps.Count = 0 Then
            Dim e As New TokenWriter : e.ErrorToken("stand-in: procedure " & proc & " is not supported") : e.Done(&HFE, 2, 0, 0) : Send(e.ToArray()) : Return
        End If
        Dim vals As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i = 2 To ps.Count - 1
            vals(ps(i).Key) = Literal(ps(i).Value)
        Next
        Dim sb As New StringBuilder
        For Each t In TSql.Tokenize(CStr(ps(0).Value))
            sb.Append(If(t.Kind = TokKind.Var AndAlso vals.ContainsKey(t.Text), vals(t.Text), t.Text))
        Next
        RunSql(sb.ToString(), True)
    End Sub

    ' A parameter value as a SQL literal, so that PostgreSQL infers its type from the context.
    Private Shared Function Literal(v As Object) As String
        Dim inv = Globalization.CultureInfo.InvariantCulture
        If v Is Nothing Then Return "NULL"
        Select Case True
            Case TypeOf v Is String : Return TSql.QuoteLiteral(DirectCast(v, String))
            Case TypeOf v Is Boolean : Return If(DirectCast(v, Boolean), "1", "0")
            Case TypeOf v Is DateTime : Return "'" & DirectCast(v, DateTime).ToString("yyyy-MM-dd HH:mm:ss.fff", inv) & "'"
            Case TypeOf v Is DateTimeOffset : Return "'" & DirectCast(v, DateTimeOffset).ToString("yyyy-MM-dd HH:mm:ss.fffffffzzz", inv) & "'"
            Case TypeOf v Is TimeSpan : Return "'" & DirectCast(v, TimeSpan).ToString("hh\:mm\:ss\.fffffff", inv) & "'"
            Case TypeOf v Is Guid : Return "'" & v.ToString() & "'"
            Case TypeOf v Is Byte() : Return "'\x" & Convert.ToHexString(DirectCast(v, Byte())) & "'::bytea"
            Case TypeOf v Is Double : Return Paren(DirectCast(v, Double).ToString("R", inv))
            Case TypeOf v Is Single : Return Paren(DirectCast(v, Single).ToString("R", inv))
        End Select
        Return Paren(Convert.ToString(v, inv))
    End Function

    Private Shared Function Paren(num As String) As String
        Return If(num.StartsWith("-"), "(" & num & ")", num)
    End Function

    ' Transaction manager: 5 begin, 7 commit, 8 rollback (7 and 8 may begin a new one at once).
    Private Sub TransMgr(msg As Byte())
        Dim r As New PayloadReader(msg, HeadersEnd(msg))
        Dim req = r.ReadUShort()
        Dim w As New TokenWriter
        Try
            Select Case req
                Case 5
                    Dim iso = r.ReadByte()
                    Begin(w, iso)
                Case 7, 8
                    r.Unicode(r.ReadByte()) ' name
                    Dim flags = If(r.Pos < msg.Length, r.ReadByte(), CByte(0))
                    Dim old = TxDesc
                    Dim rolledBack = EndTransaction(If(req = 7, "COMMIT", "ROLLBACK"))
                    ' A COMMIT after such a failure ends in an error and a rollback here, where
                    ' SQL Server would have committed.
                    If req = 7 AndAlso rolledBack Then
                        w.EnvChange(10, TokenWriter.BVarByte({}), TokenWriter.BVarByte(BitConverter.GetBytes(old)))
                        Throw New Exception("The transaction was rolled back: a statement in it failed earlier.")
                    End If
                    w.EnvChange(If(req = 7, CByte(9), CByte(10)), TokenWriter.BVarByte({}), TokenWriter.BVarByte(BitConverter.GetBytes(old)))
                    If (flags And 1) <> 0 Then Begin(w, If(r.Pos < msg.Length, r.ReadByte(), CByte(0)))
                Case Else
                    Throw New Exception("transaction manager request " & req & " is not supported")
            End Select
            w.Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            w.ErrorToken(Program.ErrorText(ex))
            w.Done(&HFD, 2, 0, 0)
        End Try
        Send(w.ToArray())
    End Sub

    Private Sub Begin(w As TokenWriter, iso As Byte)
        ' TDS isolation level 5 (snapshot) is run as REPEATABLE READ on PostgreSQL, and 0 (no
        ' change) or any unknown value becomes a plain BEGIN.
        Dim levels = {"", " ISOLATION LEVEL READ UNCOMMITTED", " ISOLATION LEVEL READ COMMITTED", " ISOLATION LEVEL REPEATABLE READ", " ISOLATION LEVEL SERIALIZABLE", " ISOLATION LEVEL REPEATABLE READ"}
        Using cmd As New NpgsqlCommand("BEGIN" & If(iso < levels.Length, levels(iso), ""), Pg) : cmd.ExecuteNonQuery() : End Using
        TxDesc = Threading.Interlocked.Increment(LastTx)
        w.EnvChange(8, TokenWriter.BVarByte(BitConverter.GetBytes(TxDesc)), TokenWriter.BVarByte({}))
    End Sub

    ' COMMIT or ROLLBACK on PostgreSQL; True when the transaction had failed, so that PostgreSQL
    ' rolls back even on COMMIT (without an error of its own).
    Private Function EndTransaction(sql As String) As Boolean
        Dim failed = TxFailed
        TxDesc = 0 : TxFailed = False
        Using cmd As New NpgsqlCommand(sql, Pg) : cmd.ExecuteNonQuery() : End Using
        Return failed
    End Function
End Class

' Reads RPC and transaction manager payloads.
Public Class PayloadReader
    Private ReadOnly B As Byte()
    Public Pos As Integer

    Public Sub New(data As Byte(), start As Integer)
        B = data : Pos = start
    End Sub

    Public Function ReadByte() As Byte
        Pos += 1 : Return B(Pos - 1)
    End Function
    Public Function ReadUShort() As Integer
        Pos += 2 : Return BitConverter.ToUInt16(B, Pos - 2)
    End Function
    Public Function ReadInt() As Integer
        Pos += 4 : Return BitConverter.ToInt32(B, Pos - 4)
    End Function
    Public Function Bytes(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Buffer.BlockCopy(B, Pos, r, 0, n) : Pos += n
        Return r
    End Function
    Public Function Unicode(chars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(chars * 2))
    End Function
    Private Function ULongLE(n As Integer) As ULong
        Dim v As ULong = 0
        For i = n - 1 To 0 Step -1
            v = (v << 8) Or B(Pos + i)
        Next
        Pos += n
        Return v
    End Function

    ' Partially length-prefixed data: total length, then chunks up to a zero-length one.
    Private Function Plp() As Byte()
        Dim total = BitConverter.ToUInt64(B, Pos) : Pos += 8
        If total = ULong.MaxValue Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = ReadInt()
            If n = 0 Then Exit Do
            ms.Write(B, Pos, n) : Pos += n
        Loop
        Return ms.ToArray()
    End Function

    ' TYPE_INFO then the value (MS-TDS 2.2.5.4 / 2.2.5.5).
    Public Function Value() As Object
        Dim t = ReadByte()
        Select Case t
            Case &H1F : Return Nothing                                 ' NULLTYPE
            Case &H30 : Return ReadByte()                                ' INT1
            Case &H32 : Return ReadByte() <> 0                           ' BIT
            Case &H34 : Return CShort(ReadUShort())                        ' INT2
            Case &H38 : Return ReadInt()                                   ' INT4
            Case &H7F : Return CLng(ULongLE(8))                        ' INT8
            Case &H3B : Pos += 4 : Return BitConverter.ToSingle(B, Pos - 4)
            Case &H3E : Pos += 8 : Return BitConverter.ToDouble(B, Pos - 8)
            Case &H3D, &H3A, &H3C, &H7A
                Return Fixed(t, If(t = &H3D OrElse t = &H3C, 8, 4))
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24                    ' INTN BITN FLTN MONEYN DATETIMN GUID
                ReadByte()
                Dim n = ReadByte()
                Return If(n = 0, Nothing, Fixed(t, n))
            Case &H6A, &H6C                                            ' DECIMALN NUMERICN
                ReadByte() : ReadByte()
                Dim scale = ReadByte()
                Dim n = ReadByte()
                If n = 0 Then Return Nothing
                Dim neg = ReadByte() = 0
                Dim mag As New BigInteger(Bytes(n - 1).Concat({CByte(0)}).ToArray())
                Dim s = mag.ToString().PadLeft(scale + 1, "0"c)
                If scale > 0 Then s = s.Insert(s.Length - scale, ".")
                Return Decimal.Parse(If(neg, "-", "") & s, Globalization.CultureInfo.InvariantCulture)
            Case &H28                                                  ' DATEN
                Dim n = ReadByte()
                Return If(n = 0, Nothing, CObj(New DateTime(1, 1, 1).AddDays(ULongLE(3))))
            Case &H29, &H2A, &H2B                                      ' TIMEN DATETIME2N DATETIMEOFFSETN
                Dim scale = ReadByte()
                Dim n = ReadByte()
                If n = 0 Then Return Nothing
                Dim tl = If(scale <= 2, 3, If(scale <= 4, 4, 5))
                Dim ticks = CLng(ULongLE(tl)) * CLng(Math.Pow(10, 7 - scale))
                If t = &H29 Then Return New TimeSpan(ticks)
                Dim d = New DateTime(1, 1, 1).AddDays(ULongLE(3)).AddTicks(ticks)
                If t = &H2A Then Return d
                Dim offMin = CShort(ReadUShort())
                Return New DateTimeOffset(d.AddMinutes(offMin), TimeSpan.FromMinutes(offMin))
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD                    ' NVARCHAR NCHAR VARCHAR CHAR VARBINARY BINARY
                Dim max = ReadUShort()
                If t <> &HA5 AndAlso t <> &HAD Then Pos += 5             ' collation
                Dim data As Byte()
                If max = &HFFFF Then
                    data = Plp()
                Else
                    Dim n = ReadUShort()
                    data = If(n = &HFFFF, Nothing, Bytes(n))
                End If
                If data Is Nothing Then Return Nothing
                If t = &HE7 OrElse t = &HEF Then Return Encoding.Unicode.GetString(data)
                If t = &HA7 OrElse t = &HAF Then Return Encoding.Latin1.GetString(data)
                Return data
            Case &H63, &H23, &H22                                      ' NTEXT TEXT IMAGE
                ReadInt()
                If t <> &H22 Then Pos += 5
                Dim n = ReadInt()
                If n = -1 Then Return Nothing
                Dim data = Bytes(n)
                If t = &H63 Then Return Encoding.Unicode.GetString(data)
                If t = &H23 Then Return Encoding.Latin1.GetString(data)
                Return data
        End Select
        Throw New NotSupportedException("parameter type 0x" & t.ToString("X2") & " is not supported")
    End Function

    Private Function Fixed(t As Byte, n As Integer) As Object
        Select Case t
            Case &H26
                Select Case n
                    Case 1 : Return ReadByte()
                    Case 2 : Return CShort(ReadUShort())
                    Case 4 : Return ReadInt()
                    Case Else : Return CLng(ULongLE(8))
                End Select
            Case &H68 : Return ReadByte() <> 0
            Case &H6D : Return If(n = 4, CObj(ReadSingle()), CObj(ReadDouble()))
            Case &H6E, &H3C, &H7A                                          ' money: 1/10000 units
                If n = 4 Then Return ReadInt() / 10000D
                Dim hi = CLng(ReadInt()), lo = ReadInt() And &HFFFFFFFFL
                Return ((hi << 32) Or lo) / 10000D
            Case &H6F, &H3D, &H3A                                          ' datetime: days since 1900, 1/300 s
                If n = 4 Then Return New DateTime(1900, 1, 1).AddDays(ReadUShort()).AddMinutes(ReadUShort())
                Dim days = ReadInt()
                Dim t300 = ReadInt() And &HFFFFFFFFL
                Return New DateTime(1900, 1, 1).AddDays(days).AddTicks(CLng(Math.Round(t300 * 10000000.0 / 300)))
            Case &H24 : Return New Guid(Bytes(16))
        End Select
        Throw New NotSupportedException("parameter type 0x" & t.ToString("X2"))
    End Function
    Private Function ReadSingle() As Single
        Pos += 4 : Return BitConverter.ToSingle(B, Pos - 4)
    End Function
    Private Function ReadDouble() As Double
        Pos += 8 : Return BitConverter.ToDouble(B, Pos - 8)
    End Function
End Class

' Builds a token stream (MS-TDS 2.2.7).
Public Class TokenWriter
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34} ' SQL_Latin1_General_CP1_CI_AS (NVARCHAR only here)
    Private ReadOnly Ms As New MemoryStream
    Private ReadOnly W As New BinaryWriter(Ms)

    Public Function ToArray() As Byte()
        W.Flush() : Return Ms.ToArray()
    End Function

    Public Shared Function BVarChar(s As String) As Byte()
        Return New Byte() {CByte(s.Length)}.Concat(Encoding.Unicode.GetBytes(s)).ToArray()
    End Function
    Public Shared Function BVarByte(b As Byte()) As Byte()
        Return New Byte() {CByte(b.Length)}.Concat(b).ToArray()
    End Function

    Public Sub EnvChange(type As Byte, newV As Byte(), oldV As Byte())
        W.Write(CByte(&HE3)) : W.Write(CUShort(1 + newV.Length + oldV.Length))
        W.Write(type) : W.Write(newV) : W.Write(oldV)
    End Sub

    Public Sub LoginAck()
        Dim prog = BVarChar("Microsoft SQL Server")
        W.Write(CByte(&HAD)) : W.Write(CUShort(1 + 4 + prog.Length + 4))
        W.Write(CByte(1))                          ' interface: SQL_TSQL
        W.Write(New Byte() {&H74, 0, 0, 4})        ' TDS 7.4
        W.Write(prog)
        ' LOGINACK, like PRELOGIN, always reports version 16.0.1000 and the product name above,
        ' whatever database runs behind it.
        W.Write(New Byte() {16, 0, 3, &HE8})       ' 16.0.1000
    End Sub

    Public Sub Done(token As Byte, status As Integer, curCmd As Integer, count As Long)
        W.Write(token) : W.Write(CUShort(status)) : W.Write(CUShort(curCmd)) : W.Write(count)
    End Sub

    Public Sub ReturnStatus(v As Integer)
        W.Write(CByte(&H79)) : W.Write(v)
    End Sub

    Public Sub ErrorToken(message As String)
        If message.Length > 4000 Then message = message.Substring(0, 4000)
        Dim text = Encoding.Unicode.GetBytes(message)
        Dim server = BVarChar("SqlServerStandIn"), proc = BVarChar("")
        W.Write(CByte(&HAA)) : W.Write(CUShort(4 + 1 + 1 + 2 + text.Length + server.Length + proc.Length + 4))
        W.Write(50000) : W.Write(CByte(1)) : W.Write(CByte(16))
        W.Write(CUShort(message.Length)) : W.Write(text)
        W.Write(server) : W.Write(proc) : W.Write(1)
    End Sub

    Public Sub Result(res As StmtResult)
        W.Write(CByte(&H81)) : W.Write(CUShort(res.Cols.Count))
        For Each c In res.Cols
            ' Every column is announced with user type 0 and the nullable flag, whatever the
            ' PostgreSQL column allows. SQL Server sends each column's own flags.
            W.Write(0UI) : W.Write(CUShort(1))     ' user type; flags: nullable
            Select Case c.Kind
                Case "i"c : W.Write(CByte(&H26)) : W.Write(CByte(c.Size))
                ' Decimal columns always go out with precision 38 and the result's scale, not with
                ' the declared precision that SQL Server would send.
                Case "d"c : W.Write(CByte(&H6A)) : W.Write(CByte(17)) : W.Write(CByte(38)) : W.Write(CByte(c.Scale))
                Case "f"c : W.Write(CByte(&H6D)) : W.Write(CByte(c.Size))
                Case "b"c : W.Write(CByte(&H68)) : W.Write(CByte(1))
                ' All date and time columns are sent as DATETIME, so values are rounded to 1/300
                ' s. For a DateTimeOffset, only the clock time is kept and the offset is dropped.
                Case "t"c : W.Write(CByte(&H6F)) : W.Write(CByte(8))
                ' Any kind not handled above goes out as NVARCHAR(4000) or NVARCHAR(MAX) filled
                ' from ColInfo.ToText, so such columns reach the client as strings rather than in
                ' their own TDS type.
                Case Else : W.Write(CByte(&HE7)) : W.Write(If(c.IsMax, CUShort(&HFFFF), CUShort(8000))) : W.Write(Collation)
            End Select
            W.Write(BVarChar(c.Name))
        Next
        For Each row In res.Rows
            W.Write(CByte(&HD1))
            For i = 0 To res.Cols.Count - 1
                WriteValue(res.Cols(i), row(i))
            Next
        Next
    End Sub

    Private Sub WriteValue(c As ColInfo, v As Object)
        If c.Kind = "s"c Then
            If v Is Nothing Then
                If c.IsMax Then W.Write(ULong.MaxValue) Else W.Write(CUShort(&HFFFF))
                Return
            End If
            Dim b = Encoding.Unicode.GetBytes(ColInfo.ToText(v))
            If c.IsMax Then
                W.Write(CULng(b.Length))
                If b.Length > 0 Then W.Write(CUInt(b.Length)) : W.Write(b)
                W.Write(0UI)
            Else
                W.Write(CUShort(b.Length)) : W.Write(b)
            End If
            Return
        End If
        If v Is Nothing Then W.Write(CByte(0)) : Return
        Select Case c.Kind
            Case "i"c
                W.Write(CByte(c.Size))
                Select Case c.Size
                    Case 2 : W.Write(Convert.ToInt16(v))
                    Case 4 : W.Write(Convert.ToInt32(v))
                    Case Else : W.Write(Convert.ToInt64(v))
                End Select
            Case "f"c
                W.Write(CByte(c.Size))
                If c.Size = 4 Then W.Write(Convert.ToSingle(v)) Else W.Write(Convert.ToDouble(v))
            Case "b"c
                W.Write(CByte(1)) : W.Write(If(CBool(v), CByte(1), CByte(0)))
            Case "t"c
                Dim d As DateTime
                If TypeOf v Is DateTimeOffset Then
                    d = DirectCast(v, DateTimeOffset).DateTime
                ElseIf TypeOf v Is DateOnly Then
                    d = DirectCast(v, DateOnly).ToDateTime(TimeOnly.MinValue)
                Else
                    d = CDate(v)
                End If
                Dim days = (d.Date - New DateTime(1900, 1, 1)).Days
                Dim t300 = CLng(Math.Round(d.TimeOfDay.Ticks * 300.0 / 10000000))
                If t300 >= 300L * 86400 Then days += 1 : t300 = 0
                W.Write(CByte(8)) : W.Write(days) : W.Write(CUInt(t300))
            Case "d"c
                Dim dv = CDec(v)
                Dim bits = Decimal.GetBits(dv)
                Dim mag = (New BigInteger(CUInt(bits(2) And &HFFFFFFFFL)) << 64) Or (New BigInteger(CUInt(bits(1) And &HFFFFFFFFL)) << 32) Or New BigInteger(CUInt(bits(0) And &HFFFFFFFFL))
                Dim s = (bits(3) >> 16) And &HFF
                If c.Scale >= s Then
                    mag *= BigInteger.Pow(10, c.Scale - s)
                Else
                    Dim p = BigInteger.Pow(10, s - c.Scale)
                    mag = (mag + p / 2) / p
                End If
                Dim m(15) As Byte
                Dim mb = mag.ToByteArray()
                Array.Copy(mb, m, Math.Min(16, mb.Length))
                W.Write(CByte(17)) : W.Write(If(bits(3) < 0, CByte(0), CByte(1))) : W.Write(m)
        End Select
    End Sub
End Class
