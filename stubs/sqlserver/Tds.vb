' The protocol side of the stand-in: TDS 7.x packets and tokens as described in the public MS-TDS
' specification (PRELOGIN, LOGIN7, SQL batch, RPC sp_executesql, attention, transactions).
Option Strict Off
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text

''' <summary>
''' TdsConnection serves one client socket on its own thread. Run reads whole TDS messages, which
''' ReadMessage reassembles from packets. It dispatches each on its type to the prelogin, login,
''' batch, RPC, attention or transaction handlers, and stops when the socket closes or login fails.
''' LOGIN7 creates the Session that every later request uses, so a batch or RPC sent before login
''' fails and ends the connection. Batches and sp_executesql calls both reach Session.ExecuteBatch
''' through Execute, which turns the results into COLMETADATA, ROW and DONE tokens. Send then splits
''' them into packets of the negotiated packetSize.
''' </summary>
Public Class TdsConnection
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly dataDir As String
    Private sess As Session
    Private packetSize As Integer = 4096
    Private packetId As Byte = 1
    Private tdsVersion As UInteger = &H74000004UI
    ''' <summary>
    ''' Every nvarchar column and the login reply carry this one fixed collation, whereas SQL Server
    ''' reports the collation of the actual database or column.
    ''' </summary>
    Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}   ' Latin1_General, case-insensitive
    Shared ReadOnly UCS2 As Encoding = Encoding.Unicode

    Public Sub New(c As TcpClient, dataDir As String)
        client = c
        client.NoDelay = True
        stream = c.GetStream()
        Me.dataDir = dataDir
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim msg = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                Select Case type
                    ' The client's PRELOGIN payload is never read, so the same fixed reply goes
                    ' out whatever the client asks for, encryption included, unlike SQL Server,
                    ' which answers the client's options.
                    Case &H12 : SendPrelogin()
                    Case &H10 : If Not Login(msg) Then Exit Do
                    Case 1 : Batch(msg)
                    Case 3 : Rpc(msg)
                    Case 6 : Send(DoneToken(&HFD, &H20, 0, 0))
                    Case 14 : TransactionRequest(msg)
                    Case Else : Send(ErrorToken(50000, "Unsupported TDS message type " & type, 16), DoneToken(&HFD, 2, 0, 0))
                End Select
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine("connection error: " & ex.ToString())
        Finally
            If sess IsNot Nothing Then sess.Close()
            client.Close()
        End Try
    End Sub

    ' ---------------------------------------------------------------- packets
    Private Sub ReadExact(buf As Byte(), count As Integer)
        Dim got = 0
        While got < count
            Dim n = stream.Read(buf, got, count - got)
            If n <= 0 Then Throw New IOException("closed")
            got += n
        End While
    End Sub

    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim ms As New MemoryStream
        Dim hdr(7) As Byte
        Do
            Try
                ReadExact(hdr, 8)
            Catch ex As IOException
                Return Nothing
            End Try
            type = hdr(0)
            Dim len = (CInt(hdr(2)) << 8) Or hdr(3)
            If len < 8 Then Throw New IOException("bad packet")
            ' RESETCONNECTION (a pooled connection reused): SET options go back to their defaults.
            If ms.Length = 0 AndAlso (hdr(1) And &H18) <> 0 AndAlso sess IsNot Nothing Then
                sess.FmtOnly = False : sess.NoBrowseTable = False : sess.NoCount = False
            End If
            Dim body(len - 9) As Byte
            ReadExact(body, len - 8)
            ms.Write(body, 0, body.Length)
            If (hdr(1) And 1) = 1 Then Exit Do
        Loop
        Return ms.ToArray()
    End Function

    Private Sub Send(ParamArray parts As Byte()())
        Dim all As New MemoryStream
        For Each p In parts : all.Write(p, 0, p.Length) : Next
        Dim data = all.ToArray()
        Dim max = packetSize - 8, off = 0
        Do
            Dim n = Math.Min(max, data.Length - off)
            Dim last = (off + n >= data.Length)
            Dim pkt(n + 7) As Byte
            pkt(0) = 4
            pkt(1) = If(last, CByte(1), CByte(0))
            pkt(2) = CByte((n + 8) >> 8) : pkt(3) = CByte((n + 8) And &HFF)
            pkt(6) = packetId : packetId = CByte((packetId + 1) Mod 256)
            Buffer.BlockCopy(data, off, pkt, 8, n)
            stream.Write(pkt, 0, pkt.Length)
            off += n
            If last Then Exit Do
        Loop
    End Sub

    ' ---------------------------------------------------------------- token helpers
    Private Shared Sub BVarChar(w As BinaryWriter, s As String)
        s = If(s, "")
        w.Write(CByte(s.Length)) : w.Write(UCS2.GetBytes(s))
    End Sub

    Private Shared Sub USVarChar(w As BinaryWriter, s As String)
        s = If(s, "")
        w.Write(CUShort(s.Length)) : w.Write(UCS2.GetBytes(s))
    End Sub

    ''' <summary>Token = type byte + USHORT length + body.</summary>
    Private Shared Function Sized(tokenType As Byte, body As Action(Of BinaryWriter)) As Byte()
        Dim ms As New MemoryStream, w As New BinaryWriter(ms)
        body(w)
        Dim b = ms.ToArray()
        Dim o As New MemoryStream, ow As New BinaryWriter(o)
        ow.Write(tokenType) : ow.Write(CUShort(b.Length)) : ow.Write(b)
        Return o.ToArray()
    End Function

    Public Shared Function DoneToken(tokenType As Byte, status As Integer, curCmd As Integer, count As Long) As Byte()
        Dim ms As New MemoryStream, w As New BinaryWriter(ms)
        w.Write(tokenType) : w.Write(CUShort(status)) : w.Write(CUShort(curCmd)) : w.Write(count)
        Return ms.ToArray()
    End Function

    Private Shared Function ErrorToken(number As Integer, msg As String, severity As Integer) As Byte()
        Return Sized(&HAA, Sub(w)
                               w.Write(number) : w.Write(CByte(1)) : w.Write(CByte(severity))
                               ' The server name is always "localhost" and the line number always
                               ' 1, whereas SQL Server reports its own name and the line of the
                               ' failing statement.
                               USVarChar(w, msg) : BVarChar(w, "localhost") : BVarChar(w, "") : w.Write(1)
                           End Sub)
    End Function

    Private Shared Function EnvChange(type As Byte, newVal As String, oldVal As String) As Byte()
        Return Sized(&HE3, Sub(w)
                               w.Write(type) : BVarChar(w, newVal) : BVarChar(w, oldVal)
                           End Sub)
    End Function

    Private Shared Function EnvChangeBytes(type As Byte, newVal As Byte(), oldVal As Byte()) As Byte()
        Return Sized(&HE3, Sub(w)
                               w.Write(type)
                               w.Write(CByte(newVal.Length)) : w.Write(newVal)
                               w.Write(CByte(oldVal.Length)) : w.Write(oldVal)
                           End Sub)
    End Function

    ' ---------------------------------------------------------------- PRELOGIN and LOGIN7
    Private Sub SendPrelogin()
        Dim ms As New MemoryStream, w As New BinaryWriter(ms)
        Dim opts = {New Byte() {16, 0, 3, &HE8, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim off = opts.Length * 5 + 1
        For i = 0 To opts.Length - 1
            w.Write(CByte(i)) : w.Write(CByte(off >> 8)) : w.Write(CByte(off And &HFF))
            w.Write(CByte(0)) : w.Write(CByte(opts(i).Length))
            off += opts(i).Length
        Next
        w.Write(CByte(&HFF))
        For Each o In opts : w.Write(o) : Next
        Send(ms.ToArray())
    End Sub

    Private Shared Function LoginString(msg As Byte(), at As Integer) As String
        Dim off = BitConverter.ToUInt16(msg, at), len = BitConverter.ToUInt16(msg, at + 2)
        If len = 0 OrElse off + len * 2 > msg.Length Then Return ""
        Return UCS2.GetString(msg, off, len * 2)
    End Function

    Private Function Login(msg As Byte()) As Boolean
        tdsVersion = BitConverter.ToUInt32(msg, 4)
        If tdsVersion > &H74000004UI OrElse tdsVersion < &H71000000UI Then tdsVersion = &H74000004UI
        Dim requested = BitConverter.ToInt32(msg, 8)
        ' Only the database name is taken from LOGIN7; user name and password are ignored, so no
        ' login is authenticated as SQL Server would do.
        Dim db = LoginString(msg, 68)
        sess = New Session
        Try
            sess.Open(dataDir, db, False)
        Catch ex As SqlFail
            Send(ErrorToken(ex.Number, ex.Message, ex.Severity), DoneToken(&HFD, 2, 0, 0))
            Return False
        End Try
        Dim newSize = If(requested >= 512 AndAlso requested <= 32767, requested, 4096)
        Dim ack = Sized(&HAD, Sub(w)
                                  w.Write(CByte(1))
                                  w.Write(CByte(tdsVersion >> 24)) : w.Write(CByte((tdsVersion >> 16) And &HFF))
                                  w.Write(CByte((tdsVersion >> 8) And &HFF)) : w.Write(CByte(tdsVersion And &HFF))
                                  BVarChar(w, "SQL Server stand-in")
                                  w.Write(New Byte() {16, 0, 3, &HE8})
                              End Sub)
        Send(EnvChange(1, sess.DbName, "master"), EnvChange(2, "us_english", ""), EnvChangeBytes(7, Collation, {}),
             ack, EnvChange(4, newSize.ToString(), packetSize.ToString()), DoneToken(&HFD, 0, 0, 0))
        packetSize = newSize
        Return True
    End Function

    ' ---------------------------------------------------------------- requests
    Private Shared Function SkipHeaders(msg As Byte()) As Integer
        If msg.Length >= 4 Then
            Dim total = BitConverter.ToInt32(msg, 0)
            If total >= 4 AndAlso total <= msg.Length Then Return total
        End If
        Return 0
    End Function

    Private Sub Batch(msg As Byte())
        Dim p = SkipHeaders(msg)
        Dim sql = UCS2.GetString(msg, p, msg.Length - p)
        Execute(sql, Nothing, False)
    End Sub

    Private Sub TransactionRequest(msg As Byte())
        Dim p = SkipHeaders(msg)
        Dim req = BitConverter.ToUInt16(msg, p)
        Dim descr = BitConverter.GetBytes(1L)
        Dim env As Byte() = {}
        Try
            Select Case req
                ' The isolation level and transaction name in the request are not read, and the
                ' descriptor is always 1; any other request type runs nothing yet still gets a
                ' plain DONE.
                Case 5 : RunPlain("BEGIN") : env = EnvChangeBytes(8, descr, {})
                Case 7 : RunPlain("COMMIT") : env = EnvChangeBytes(9, {}, descr)
                Case 8 : RunPlain("ROLLBACK") : env = EnvChangeBytes(10, {}, descr)
            End Select
            Send(env, DoneToken(&HFD, 0, 0, 0))
        Catch ex As Exception
            Send(ErrorToken(50000, ex.Message, 16), DoneToken(&HFD, 2, 0, 0))
        End Try
    End Sub

    Private Sub RunPlain(sql As String)
        Using cmd = sess.Conn.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub Rpc(msg As Byte())
        Dim r As New BinaryReader(New MemoryStream(msg))
        r.BaseStream.Position = SkipHeaders(msg)
        Dim nameLen = r.ReadUInt16()
        Dim proc As String
        If nameLen = &HFFFF Then
            Dim id = r.ReadUInt16()
            proc = If(id = 10, "sp_executesql", "proc#" & id)
        Else
            proc = UCS2.GetString(r.ReadBytes(nameLen * 2))
        End If
        r.ReadUInt16()   ' option flags
        Dim positional As New List(Of Object)
        Dim named As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Try
            While r.BaseStream.Position < r.BaseStream.Length
                Dim nlen = r.ReadByte()
                ' Any further RPCs in the same message are dropped without a reply, whereas SQL
                ' Server executes each one.
                If nlen = &H80 OrElse nlen = &HFF Then Exit While   ' next RPC in a batch: not used by the client
                Dim pname = UCS2.GetString(r.ReadBytes(nlen * 2))
                r.ReadByte()   ' status flags
                Dim v = ReadParam(r)
                ' The @params declaration is collected but never passed on, so values bind by name
                ' without the declaration check SQL Server makes.
                If positional.Count < 2 AndAlso (pname = "" OrElse pname.Equals("@stmt", StringComparison.OrdinalIgnoreCase) OrElse pname.Equals("@params", StringComparison.OrdinalIgnoreCase)) Then
                    positional.Add(v)
                Else
                    named(pname) = v
                End If
            End While
        Catch ex As Exception
            Send(ErrorToken(8016, "The incoming RPC request has an unsupported parameter: " & ex.Message, 16), DoneToken(&HFE, 2, 0, 0))
            Return
        End Try
        If Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse positional.Count = 0 Then
            Send(ErrorToken(2812, "Could not find stored procedure '" & proc & "'.", 16), DoneToken(&HFE, 2, 0, 0))
            Return
        End If
        Execute(CStr(positional(0)), named, True)
    End Sub

    ''' <summary>Reads TYPE_INFO and the value of one RPC parameter.</summary>
    Private Shared Function ReadParam(r As BinaryReader) As Object
        Dim t = r.ReadByte()
        Select Case t
            Case &H1F : Return DBNull.Value
            Case &H30 : Return CLng(r.ReadByte())
            Case &H32 : Return r.ReadByte() <> 0
            Case &H34 : Return CLng(r.ReadInt16())
            Case &H38 : Return CLng(r.ReadInt32())
            Case &H7F : Return r.ReadInt64()
            Case &H3B : Return CDbl(r.ReadSingle())
            Case &H3E : Return r.ReadDouble()
            Case &H3D : Return ReadDateTime(r.ReadBytes(8))
            Case &H3A : Return New DateTime(1900, 1, 1).AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16())
            Case &H3C : Dim hi = r.ReadInt32(), lo = r.ReadUInt32() : Return CDec(((CLng(hi) << 32) Or lo)) / 10000D
            Case &H7A : Return CDec(r.ReadInt32()) / 10000D
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24   ' INTN BITN FLTN MONEYN DATETIMN GUID
                r.ReadByte()
                Dim len = r.ReadByte()
                If len = 0 Then Return DBNull.Value
                Dim b = r.ReadBytes(len)
                Select Case t
                    Case &H26 : Return If(len = 1, CLng(b(0)), If(len = 2, CLng(BitConverter.ToInt16(b, 0)), If(len = 4, CLng(BitConverter.ToInt32(b, 0)), BitConverter.ToInt64(b, 0))))
                    Case &H68 : Return b(0) <> 0
                    Case &H6D : Return If(len = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    Case &H6E : Return If(len = 4, CDec(BitConverter.ToInt32(b, 0)) / 10000D, CDec((CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)) / 10000D)
                    Case &H6F : Return If(len = 4, New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2)), ReadDateTime(b))
                    Case Else : Return New Guid(b).ToString()
                End Select
            Case &H6A, &H6C, &H37, &H3F   ' DECIMALN NUMERICN
                r.ReadByte() : r.ReadByte()
                Dim scale = r.ReadByte()
                Dim len = r.ReadByte()
                If len = 0 Then Return DBNull.Value
                Dim sign = r.ReadByte()
                Dim mag = r.ReadBytes(len - 1)
                Dim bi As New BigInteger(mag.Concat({CByte(0)}).ToArray())
                Dim d = CDec(bi) / CDec(Math.Pow(10, scale))
                Return If(sign = 0, -d, d)
            Case &H28   ' DATEN
                Dim len = r.ReadByte()
                If len = 0 Then Return DBNull.Value
                Dim b = r.ReadBytes(3)
                Return New DateTime(1, 1, 1).AddDays(b(0) Or (CInt(b(1)) << 8) Or (CInt(b(2)) << 16))
            Case &H29, &H2A, &H2B   ' TIMEN DATETIME2N DATETIMEOFFSETN
                Dim scale = r.ReadByte()
                Dim len = r.ReadByte()
                If len = 0 Then Return DBNull.Value
                Dim b = r.ReadBytes(len)
                Dim tlen = If(scale <= 2, 3, If(scale <= 4, 4, 5))
                Dim ticks As Long = 0
                For i = tlen - 1 To 0 Step -1 : ticks = (ticks << 8) Or b(i) : Next
                For i = scale To 6 : ticks *= 10 : Next
                If t = &H29 Then Return New TimeSpan(ticks).ToString()
                Dim days = b(tlen) Or (CInt(b(tlen + 1)) << 8) Or (CInt(b(tlen + 2)) << 16)
                ' For DATETIMEOFFSETN the offset bytes after the date are ignored, so only the UTC
                ' value comes back and the offset is lost.
                Return New DateTime(1, 1, 1).AddDays(days).AddTicks(ticks)
            Case &HA5, &HA7, &HAD, &HAF, &HE7, &HEF   ' BIGVARBIN BIGVARCHR BIGBINARY BIGCHAR NVARCHAR NCHAR
                Dim maxLen = r.ReadUInt16()
                Dim isChar = (t = &HA7 OrElse t = &HAF OrElse t = &HE7 OrElse t = &HEF)
                If isChar Then r.ReadBytes(5)
                Dim data As Byte()
                If maxLen = &HFFFF Then
                    data = ReadPlp(r)
                Else
                    Dim len = r.ReadUInt16()
                    data = If(len = &HFFFF, Nothing, r.ReadBytes(len))
                End If
                If data Is Nothing Then Return DBNull.Value
                If Not isChar Then Return data
                ' Non-Unicode text is decoded as Latin-1 whatever collation the five skipped bytes
                ' named, while SQL Server uses that collation's code page.
                Return If(t = &HE7 OrElse t = &HEF, UCS2.GetString(data), Encoding.Latin1.GetString(data))
            Case &H22, &H23, &H63   ' IMAGE TEXT NTEXT
                r.ReadInt32()
                If t <> &H22 Then r.ReadBytes(5)
                Dim len = r.ReadInt32()
                If len = -1 Then Return DBNull.Value
                Dim data = r.ReadBytes(len)
                Return If(t = &H22, CObj(data), If(t = &H63, UCS2.GetString(data), Encoding.Latin1.GetString(data)))
            Case &HF1   ' XML
                r.ReadByte()
                Dim data = ReadPlp(r)
                Return If(data Is Nothing, DBNull.Value, CObj(UCS2.GetString(data)))
            Case Else
                Throw New NotSupportedException("type 0x" & t.ToString("X2"))
        End Select
    End Function

    Private Shared Function ReadPlp(r As BinaryReader) As Byte()
        Dim total = r.ReadUInt64()
        If total = ULong.MaxValue Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = r.ReadInt32()
            If n = 0 Then Exit Do
            ms.Write(r.ReadBytes(n), 0, n)
        Loop
        Return ms.ToArray()
    End Function

    Private Shared Function ReadDateTime(b As Byte()) As DateTime
        Dim days = BitConverter.ToInt32(b, 0), ticks = BitConverter.ToUInt32(b, 4)
        Return New DateTime(1900, 1, 1).AddDays(days).AddMilliseconds(Math.Round(ticks * 10 / 3.0))
    End Function

    ' ---------------------------------------------------------------- running and answering
    Shared ReadOnly LogSql As Boolean = Environment.GetEnvironmentVariable("SQLSTUB_LOG") = "1"

    Private Sub Execute(sql As String, prms As Dictionary(Of String, Object), isRpc As Boolean)
        If LogSql Then Console.Error.WriteLine(If(isRpc, "rpc: ", "batch: ") & sql)
        Dim results As New List(Of StmtResult)
        Dim fail As SqlFail = Nothing
        ' SET options changed inside sp_executesql last only for that call, as on SQL Server.
        Dim saved = {sess.FmtOnly, sess.NoBrowseTable, sess.NoCount}
        Try
            sess.ExecuteBatch(sql, prms, results)
        Catch ex As SqlFail
            fail = ex
        Catch ex As Exception
            fail = New SqlFail(50000, ex.Message)
        End Try
        If isRpc Then sess.FmtOnly = saved(0) : sess.NoBrowseTable = saved(1) : sess.NoCount = saved(2)
        Dim ms As New MemoryStream
        Dim doneType As Byte = If(isRpc, &HFF, &HFD)
        For i = 0 To results.Count - 1
            Dim res = results(i)
            Dim last = (i = results.Count - 1) AndAlso fail Is Nothing AndAlso Not isRpc
            Dim status = If(last, 0, 1)
            If res.Cols IsNot Nothing Then
                WriteResultSet(ms, res)
                If Not res.FmtOnly Then status = status Or &H10
            ElseIf res.Count >= 0 AndAlso Not sess.NoCount Then
                status = status Or &H10
            End If
            Dim b = DoneToken(doneType, status, res.CurCmd, Math.Max(0, res.Count))
            ms.Write(b, 0, b.Length)
        Next
        If fail IsNot Nothing Then
            Dim e = ErrorToken(fail.Number, fail.Message, fail.Severity)
            ms.Write(e, 0, e.Length)
        End If
        If isRpc Then
            ms.WriteByte(&H79) : ms.Write(BitConverter.GetBytes(If(fail Is Nothing, 0, -6)), 0, 4)
            Dim d = DoneToken(&HFE, If(fail Is Nothing, 0, 2), 0, 0)
            ms.Write(d, 0, d.Length)
        ElseIf fail IsNot Nothing OrElse results.Count = 0 Then
            Dim d = DoneToken(&HFD, If(fail Is Nothing, 0, 2), 0, 0)
            ms.Write(d, 0, d.Length)
        End If
        Send(ms.ToArray())
    End Sub

    Private Sub WriteResultSet(ms As MemoryStream, res As StmtResult)
        Dim w As New BinaryWriter(ms)
        w.Write(CByte(&H81)) : w.Write(CUShort(res.Cols.Count))
        For Each c In res.Cols
            w.Write(0)   ' user type
            ' Always flagged nullable: the client reads a non-nullable INTN/BITN/FLTN/DATETIMN column as
            ' the fixed-length type (no length byte), so every column is sent with the nullable encoding.
            Dim flags = 1
            If c.BaseColumn IsNot Nothing AndAlso Not c.Identity Then flags = flags Or &H8
            If c.Identity Then flags = flags Or &H10
            w.Write(CUShort(flags))
            Select Case c.Kind
                Case ColKind.Bit : w.Write(CByte(&H68)) : w.Write(CByte(1))
                Case ColKind.Int : w.Write(CByte(&H26)) : w.Write(CByte(c.Size))
                Case ColKind.Float : w.Write(CByte(&H6D)) : w.Write(CByte(c.Size))
                Case ColKind.Numeric : w.Write(CByte(&H6C)) : w.Write(CByte(NumericLen(c.Prec))) : w.Write(CByte(c.Prec)) : w.Write(CByte(c.Scale))
                Case ColKind.DateTime : w.Write(CByte(&H6F)) : w.Write(CByte(8))
                ' Non-MAX binary and text columns always claim 8000 bytes instead of their
                ' declared length, and WriteBytes cuts longer values silently.
                Case ColKind.Binary : w.Write(CByte(&HA5)) : w.Write(CUShort(If(c.IsMax, &HFFFF, 8000)))
                Case Else : w.Write(CByte(&HE7)) : w.Write(CUShort(If(c.IsMax, &HFFFF, 8000))) : w.Write(Collation)
            End Select
            BVarChar(w, c.Name)
        Next
        If res.KeyInfo Then
            ' TABNAME + COLINFO: base table and column of each column, for CommandBehavior.KeyInfo
            Dim tables = res.Cols.Where(Function(c) c.BaseTable IsNot Nothing).Select(Function(c) c.BaseTable).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            Dim tn = Sized(&HA4, Sub(tw)
                                     For Each t In tables : tw.Write(CByte(1)) : USVarChar(tw, t) : Next
                                 End Sub)
            w.Write(tn)
            Dim ci = Sized(&HA5, Sub(cw)
                                     For i = 0 To res.Cols.Count - 1
                                         Dim c = res.Cols(i)
                                         cw.Write(CByte(i + 1))
                                         If c.BaseTable Is Nothing Then
                                             cw.Write(CByte(0)) : cw.Write(CByte(&H4))
                                         Else
                                             cw.Write(CByte(tables.FindIndex(Function(x) x.Equals(c.BaseTable, StringComparison.OrdinalIgnoreCase)) + 1))
                                             Dim diff = Not c.BaseColumn.Equals(c.Name)
                                             cw.Write(CByte(If(c.IsKey, &H8, 0) Or If(diff, &H20, 0)))
                                             If diff Then BVarChar(cw, c.BaseColumn)
                                         End If
                                     Next
                                 End Sub)
            w.Write(ci)
        End If
        If res.FmtOnly Then w.Flush() : Return
        For Each row In res.Rows
            w.Write(CByte(&HD1))
            For i = 0 To res.Cols.Count - 1
                WriteValue(w, res.Cols(i), row(i))
            Next
        Next
        w.Flush()
    End Sub

    Private Shared Function NumericLen(prec As Integer) As Integer
        Return If(prec <= 9, 5, If(prec <= 19, 9, If(prec <= 28, 13, 17)))
    End Function

    Private Shared Sub WriteValue(w As BinaryWriter, c As ColInfo, v As Object)
        If TypeOf v Is DBNull OrElse v Is Nothing Then
            WriteNull(w, c) : Return
        End If
        Try
            Select Case c.Kind
                Case ColKind.Bit
                    Dim b = If(TypeOf v Is String, CStr(v) = "1" OrElse CStr(v).Equals("true", StringComparison.OrdinalIgnoreCase), Convert.ToDouble(v) <> 0)
                    w.Write(CByte(1)) : w.Write(CByte(If(b, 1, 0)))
                Case ColKind.Int
                    Dim n = CLng(Math.Round(Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture)))
                    If TypeOf v Is Long Then n = CLng(v)
                    w.Write(CByte(c.Size))
                    Select Case c.Size
                        Case 1 : w.Write(CByte(n And &HFF))
                        Case 2 : w.Write(CShort(n))
                        Case 4 : w.Write(CInt(n))
                        Case Else : w.Write(n)
                    End Select
                Case ColKind.Float
                    Dim d = Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture)
                    If c.Size = 4 Then w.Write(CByte(4)) : w.Write(CSng(d)) Else w.Write(CByte(8)) : w.Write(d)
                Case ColKind.Numeric
                    Dim d = Convert.ToDecimal(v, Globalization.CultureInfo.InvariantCulture)
                    Dim scaled = New BigInteger(Math.Round(Math.Abs(d) * CDec(Math.Pow(10, c.Scale))))
                    Dim len = NumericLen(c.Prec)
                    Dim mag(len - 2) As Byte
                    Dim bytes = scaled.ToByteArray()
                    ' A magnitude needing more bytes than the precision allows is silently
                    ' truncated here instead of raising an overflow error as SQL Server does.
                    Array.Copy(bytes, mag, Math.Min(bytes.Length, mag.Length))
                    w.Write(CByte(len)) : w.Write(CByte(If(d < 0, 0, 1))) : w.Write(mag)
                Case ColKind.DateTime
                    Dim d As DateTime
                    If Not Session.ParseDate(v, d) Then WriteNull(w, c) : Return
                    Dim days = CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)
                    Dim ticks = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                    If ticks >= 25920000 Then days += 1 : ticks = 0
                    w.Write(CByte(8)) : w.Write(days) : w.Write(CUInt(ticks))
                Case ColKind.Binary
                    Dim b = If(TypeOf v Is Byte(), CType(v, Byte()), Encoding.UTF8.GetBytes(ValueText(v)))
                    WriteBytes(w, c, b)
                Case Else
                    WriteBytes(w, c, UCS2.GetBytes(ValueText(v)))
            End Select
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            WriteNull(w, c)
        End Try
    End Sub

    Private Shared Function ValueText(v As Object) As String
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", Globalization.CultureInfo.InvariantCulture)
        If TypeOf v Is Byte() Then Return Encoding.UTF8.GetString(CType(v, Byte()))
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub WriteBytes(w As BinaryWriter, c As ColInfo, b As Byte())
        If c.IsMax Then
            w.Write(CULng(b.Length))
            If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
            w.Write(0)
        Else
            If b.Length > 8000 Then Array.Resize(b, 8000)
            w.Write(CUShort(b.Length)) : w.Write(b)
        End If
    End Sub

    Private Shared Sub WriteNull(w As BinaryWriter, c As ColInfo)
        If c.Kind = ColKind.Text OrElse c.Kind = ColKind.Binary OrElse c.Kind = ColKind.Unknown Then
            If c.IsMax Then w.Write(ULong.MaxValue) Else w.Write(CUShort(&HFFFF))
        Else
            w.Write(CByte(0))
        End If
    End Sub
End Class
