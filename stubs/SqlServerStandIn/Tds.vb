' SQL Server stand-in: the TDS 7.4 side. It answers PRELOGIN (no encryption), LOGIN7, SQL
' batches, RPC sp_executesql, transaction-manager requests and the reset-connection flag, and
' sends result sets, row counts and errors as SQL Server does.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Reads TDS messages from one TCP client, joining multi-packet messages, and dispatches each by
''' packet type to the prelogin, login, batch, RPC, transaction-manager or attention handlers. Each
''' handler builds a token stream with TokenWriter, and Send splits it into packets. SQL text and
''' parameters go to an Engine, which returns result sets, row counts or exceptions. TdsReader
''' decodes RPC parameters into Long, Double, String, byte arrays or DBNull, and TokenWriter picks
''' each result column's wire type from the values that column holds.
''' </summary>
Public Class TdsConnection
    Private ReadOnly Stream As NetworkStream
    Private ReadOnly Db As Engine
    ''' <summary>
    ''' The packet size stays 4096 here, because the size a client requests in LOGIN7 is never read;
    ''' SQL Server negotiates the size from that request.
    ''' </summary>
    Private PacketSize As Integer = 4096
    Private TranId As Long = 0
    Private Shared ReadOnly Ucs2 As Encoding = Encoding.Unicode
    ' Chinese_Taiwan_Stroke_CI_AS: LCID 0x0404 (code page 950), case-insensitive
    Private Shared ReadOnly Collation As Byte() = {&H4, &H4, &H10, &H0, &H0}

    Public Sub New(client As TcpClient, dbFile As String)
        Stream = client.GetStream()
        Db = New Engine(dbFile)
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte, status As Byte
                Dim msg = ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                If (status And &H8) <> 0 OrElse (status And &H10) <> 0 Then Db.Reset()
                Select Case type
                    Case 18 : PreLogin()
                    Case 16 : Login()
                    Case 1 : Batch(msg)
                    Case 3 : Rpc(msg)
                    Case 14 : TransactionManager(msg)
                    Case 6 : Send(Done(&H20, 0))
                End Select
            Loop
        Catch ex As IOException
        Finally
            Db.Dispose()
            Stream.Dispose()
        End Try
    End Sub

    Private Function ReadExact(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Dim got = 0
        While got < n
            Dim k = Stream.Read(b, got, n - got)
            If k = 0 Then Return Nothing
            got += k
        End While
        Return b
    End Function

    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream
        Dim first = True
        Do
            Dim h = ReadExact(8)
            If h Is Nothing Then Return Nothing
            If first Then type = h(0) : status = h(1) : first = False
            Dim len = (CInt(h(2)) << 8) Or h(3)
            Dim body = ReadExact(len - 8)
            If body Is Nothing Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Exit Do
        Loop
        Return ms.ToArray()
    End Function

    Private Sub Send(payload As Byte(), Optional type As Byte = 4)
        Dim max = PacketSize - 8
        Dim off = 0
        Dim id As Byte = 1
        Do
            Dim n = Math.Min(max, payload.Length - off)
            Dim last = off + n >= payload.Length
            Dim pkt(n + 7) As Byte
            pkt(0) = type : pkt(1) = If(last, CByte(1), CByte(0))
            pkt(2) = CByte((n + 8) >> 8) : pkt(3) = CByte((n + 8) And &HFF)
            pkt(6) = id : id = CByte((id + 1) Mod 256)
            Buffer.BlockCopy(payload, off, pkt, 8, n)
            Stream.Write(pkt, 0, pkt.Length)
            off += n
            If last Then Exit Do
        Loop
        Stream.Flush()
    End Sub

    Private Sub PreLogin()
        ' VERSION, ENCRYPTION (2 = not supported), INSTOPT, THREADID, MARS
        Dim opts = {New Byte() {0, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim ms As New MemoryStream
        Dim offset = opts.Length * 5 + 1
        For i = 0 To opts.Length - 1
            ms.WriteByte(CByte(i))
            ms.WriteByte(CByte(offset >> 8)) : ms.WriteByte(CByte(offset And &HFF))
            ms.WriteByte(0) : ms.WriteByte(CByte(opts(i).Length))
            offset += opts(i).Length
        Next
        ms.WriteByte(&HFF)
        opts(0)(0) = 15
        For Each o In opts : ms.Write(o, 0, o.Length) : Next
        Send(ms.ToArray())
    End Sub

    ''' <summary>
    ''' The LOGIN7 body is ignored, so no credentials or database name are checked and the session
    ''' always reports master; SQL Server authenticates the login and honours the requested
    ''' database.
    ''' </summary>
    Private Sub Login()
        Dim w As New TokenWriter
        w.EnvChange(1, Ucs2Bytes("master"), Ucs2Bytes("master"), True)
        w.EnvChange(7, Collation, Array.Empty(Of Byte)(), False)
        w.EnvChange(4, Ucs2Bytes(PacketSize.ToString()), Ucs2Bytes("4096"), True)
        ' LOGINACK: interface, TDS 7.4, program name, version
        Dim prog = "Microsoft SQL Server"
        Dim body As New MemoryStream
        body.WriteByte(1)
        body.Write({&H74, 0, 0, 4}, 0, 4)
        body.WriteByte(CByte(prog.Length))
        Dim pb = Ucs2.GetBytes(prog)
        body.Write(pb, 0, pb.Length)
        body.Write({15, 0, 0, 0}, 0, 4)
        w.B(&HAD) : w.U16(CInt(body.Length)) : w.Bytes(body.ToArray())
        w.Bytes(Done(0, 0))
        Send(w.ToArray())
    End Sub

    Private Shared Function Ucs2Bytes(s As String) As Byte()
        Return Ucs2.GetBytes(s)
    End Function

    Private Shared Function SkipHeaders(msg As Byte()) As Integer
        Return BitConverter.ToInt32(msg, 0)
    End Function

    Private Sub Batch(msg As Byte())
        Dim off = SkipHeaders(msg)
        Dim sql = Ucs2.GetString(msg, off, msg.Length - off)
        Respond(Db.Execute(sql, Nothing), False)
    End Sub

    ''' <summary>
    ''' Only sp_executesql is served: the procedure name or ID is skipped, the first parameter is
    ''' taken as the SQL text and the second (the declarations) is dropped. Each parameter's status
    ''' byte is discarded, so output parameters never get values back, unlike in SQL Server.
    ''' </summary>
    Private Sub Rpc(msg As Byte())
        Dim r As New TdsReader(msg, SkipHeaders(msg))
        Dim nameLen = r.U16()
        If nameLen = &HFFFF Then
            r.U16()
        Else
            r.Pos += nameLen * 2
        End If
        r.U16()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While r.Pos < msg.Length
            Dim pname = r.BVarChar()
            r.B()
            values.Add(New KeyValuePair(Of String, Object)(pname, r.TypedValue()))
        End While
        Dim sql = CStr(values(0).Value)
        Dim params As New Dictionary(Of String, Object)
        For i = 2 To values.Count - 1
            params(values(i).Key.TrimStart("@"c).ToLowerInvariant()) = values(i).Value
        Next
        Respond(Db.Execute(sql, params), True)
    End Sub

    Private Sub TransactionManager(msg As Byte())
        Dim off = SkipHeaders(msg)
        Dim req = BitConverter.ToUInt16(msg, off)
        Dim w As New TokenWriter
        Try
            Select Case req
                Case 5
                    Db.BeginTran()
                    TranId += 1
                    w.EnvChange(8, BitConverter.GetBytes(TranId), Array.Empty(Of Byte)(), False)
                Case 7, 8
                    Db.EndTran(req = 7)
                    w.EnvChange(If(req = 7, CByte(9), CByte(10)), Array.Empty(Of Byte)(), BitConverter.GetBytes(TranId), False)
            End Select
            w.Bytes(Done(0, 0))
        Catch ex As Exception
            w.ErrorToken(ex.Message)
            w.Bytes(Done(2, 0))
        End Try
        Send(w.ToArray())
    End Sub

    Private Sub Respond(results As List(Of Object), isRpc As Boolean)
        Dim w As New TokenWriter
        Dim failed = False
        For Each res In results
            If TypeOf res Is ResultSet Then
                w.ResultSet(DirectCast(res, ResultSet))
                w.Bytes(Done(&H10 Or &H1, DirectCast(res, ResultSet).Rows.Count, isRpc))
            ElseIf TypeOf res Is Long Then
                w.Bytes(Done(&H10 Or &H1, CLng(res), isRpc))
            Else
                failed = True
                Dim ex = DirectCast(res, Exception)
                Console.Error.WriteLine("error: " & ex.Message)
                w.ErrorToken(ex.Message)
            End If
        Next
        If isRpc Then
            w.B(&H79) : w.I32(If(failed, 1, 0))
            w.Bytes(Done(If(failed, 2, 0), 0, False, &HFE))
        Else
            w.Bytes(Done(If(failed, 2, 0), 0))
        End If
        Send(w.ToArray())
    End Sub

    ' DONE (or DONEINPROC inside an RPC): status, current command, row count
    Private Shared Function Done(status As Integer, count As Long, Optional inProc As Boolean = False, Optional token As Byte = &HFD) As Byte()
        Dim b(12) As Byte
        b(0) = If(inProc, CByte(&HFF), token)
        BitConverter.GetBytes(CUShort(status)).CopyTo(b, 1)
        ' The current-command field is always 0xC1 (SELECT), whatever statement ran; SQL Server
        ' reports the command actually executed.
        BitConverter.GetBytes(CUShort(&HC1)).CopyTo(b, 3)
        BitConverter.GetBytes(count).CopyTo(b, 5)
        Return b
    End Function

    Public Shared ReadOnly Property CollationBytes As Byte()
        Get
            Return Collation
        End Get
    End Property
End Class

Public Class TokenWriter
    Private ReadOnly Ms As New MemoryStream
    Public Sub B(v As Integer)
        Ms.WriteByte(CByte(v And &HFF))
    End Sub
    Public Sub U16(v As Integer)
        B(v) : B(v >> 8)
    End Sub
    Public Sub I32(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub Bytes(b As Byte())
        Ms.Write(b, 0, b.Length)
    End Sub
    Public Function ToArray() As Byte()
        Return Ms.ToArray()
    End Function
    Private Sub BVarChar(s As String)
        B(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Private Sub UsVarChar(s As String)
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte(), chars As Boolean)
        Dim div = If(chars, 2, 1)
        B(&HE3) : U16(3 + newValue.Length + oldValue.Length)
        B(type)
        B(newValue.Length \ div) : Bytes(newValue)
        B(oldValue.Length \ div) : Bytes(oldValue)
    End Sub

    Public Sub ErrorToken(message As String)
        Dim body As New TokenWriter
        body.I32(50000) : body.B(1) : body.B(16)
        body.UsVarChar(message)
        body.BVarChar("standin")
        body.BVarChar("")
        body.I32(1)
        Dim data = body.ToArray()
        B(&HAA) : U16(data.Length) : Bytes(data)
    End Sub

    ' column kinds chosen from the values: 0 int, 1 bigint, 2 float, 3 datetime, 4 nvarchar,
    ' 5 nvarchar(max), 6 varbinary
    Public Sub ResultSet(rs As ResultSet)
        Dim n = rs.Names.Count
        Dim kinds(n - 1) As Integer
        For c = 0 To n - 1
            kinds(c) = ColumnKind(rs, c)
        Next
        B(&H81) : U16(n)
        For c = 0 To n - 1
            I32(0) : U16(&H1)
            Select Case kinds(c)
                Case 0 : B(&H26) : B(4)
                Case 1 : B(&H26) : B(8)
                Case 2 : B(&H6D) : B(8)
                Case 3 : B(&H6F) : B(8)
                Case 4 : B(&HE7) : U16(8000) : Bytes(TdsConnection.CollationBytes)
                Case 5 : B(&HE7) : U16(&HFFFF) : Bytes(TdsConnection.CollationBytes)
                Case 6 : B(&HA5) : U16(8000)
            End Select
            BVarChar(If(rs.Names(c), ""))
        Next
        For Each row In rs.Rows
            B(&HD1)
            For c = 0 To n - 1
                Value(row(c), kinds(c))
            Next
        Next
    End Sub

    Private Shared Function IsDateText(s As String) As Boolean
        Return s.Length >= 19 AndAlso s(4) = "-"c AndAlso s(7) = "-"c AndAlso s(10) = " "c AndAlso s(13) = ":"c AndAlso Engine.ToDate(s).HasValue
    End Function

    ''' <summary>
    ''' The wire type comes from the values returned, and declared type names are used only when a
    ''' column has no non-null value, so one query can yield different column types from call to
    ''' call; SQL Server uses the column's declared type.
    ''' </summary>
    Private Shared Function ColumnKind(rs As ResultSet, c As Integer) As Integer
        Dim kind = -1
        Dim allDates = True
        For Each row In rs.Rows
            Dim v = row(c)
            If v Is Nothing OrElse TypeOf v Is DBNull Then Continue For
            Dim k As Integer
            If TypeOf v Is Long Then
                Dim l = CLng(v)
                k = If(l >= Integer.MinValue AndAlso l <= Integer.MaxValue, 0, 1)
            ElseIf TypeOf v Is Double Then
                k = 2
            ElseIf TypeOf v Is Byte() Then
                k = 6
            Else
                Dim s = CStr(v)
                If Not IsDateText(s) Then allDates = False
                k = If(s.Length > 4000, 5, 4)
            End If
            If kind = -1 Then
                kind = k
            ElseIf kind <> k Then
                If kind <= 2 AndAlso k <= 2 Then
                    kind = Math.Max(kind, k)
                Else
                    kind = Math.Max(Math.Max(kind, k), 4)
                    allDates = False
                End If
            End If
        Next
        If kind = -1 Then
            Dim t = If(rs.DeclaredTypes(c), "").ToUpperInvariant()
            If t.Contains("INT") Then Return 0
            If t.Contains("NUM") OrElse t.Contains("DEC") OrElse t.Contains("MONEY") OrElse t.Contains("FLOAT") OrElse t.Contains("REAL") Then Return 2
            If t.Contains("DATE") Then Return 3
            Return 4
        End If
        If kind = 4 AndAlso allDates Then Return 3
        Return kind
    End Function

    Private Sub Value(v As Object, kind As Integer)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case kind
            Case 0
                If isNull Then B(0) Else B(4) : I32(CInt(CLng(v)))
            Case 1
                If isNull Then B(0) Else B(8) : Bytes(BitConverter.GetBytes(CLng(v)))
            Case 2
                If isNull Then B(0) Else B(8) : Bytes(BitConverter.GetBytes(CDbl(v)))
            Case 3
                If isNull Then
                    B(0)
                Else
                    Dim d = Engine.ToDate(v).Value
                    Dim days = CInt((d.Date - New Date(1900, 1, 1)).TotalDays)
                    Dim ticks = CInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                    B(8) : I32(days) : I32(ticks)
                End If
            Case 4
                If isNull Then
                    U16(&HFFFF)
                Else
                    Dim b = Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                    U16(b.Length) : Bytes(b)
                End If
            Case 5
                If isNull Then
                    Bytes(BitConverter.GetBytes(-1L))
                Else
                    Dim b = Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                    Bytes(BitConverter.GetBytes(CLng(b.Length)))
                    If b.Length > 0 Then I32(b.Length) : Bytes(b)
                    I32(0)
                End If
            Case 6
                If isNull Then U16(&HFFFF) Else U16(DirectCast(v, Byte()).Length) : Bytes(DirectCast(v, Byte()))
        End Select
    End Sub
End Class

' Reads the typed parameter values of an RPC request.
Public Class TdsReader
    Private ReadOnly Buf As Byte()
    Public Pos As Integer
    Public Sub New(b As Byte(), start As Integer)
        Buf = b : Pos = start
    End Sub
    Public Function B() As Integer
        Pos += 1 : Return Buf(Pos - 1)
    End Function
    Public Function U16() As Integer
        Pos += 2 : Return BitConverter.ToUInt16(Buf, Pos - 2)
    End Function
    Public Function I32() As Integer
        Pos += 4 : Return BitConverter.ToInt32(Buf, Pos - 4)
    End Function
    Public Function Take(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Buffer.BlockCopy(Buf, Pos, r, 0, n)
        Pos += n
        Return r
    End Function
    Public Function BVarChar() As String
        Dim n = B()
        Return Encoding.Unicode.GetString(Take(n * 2))
    End Function

    Private Shared Function CodePage(coll As Byte()) As Encoding
        Dim lcid = coll(0) Or (CInt(coll(1)) << 8) Or ((CInt(coll(2)) And &HF) << 16)
        Dim cp = 1252
        Select Case lcid
            Case &H404, &HC04, &H1404 : cp = 950
            Case &H804, &H1004 : cp = 936
            Case &H411 : cp = 932
            Case &H412 : cp = 949
        End Select
        Return Encoding.GetEncoding(cp)
    End Function

    ' PLP value (a MAX type): total length, then chunks until a zero-length one
    Private Function Plp() As Byte()
        Dim total = BitConverter.ToInt64(Buf, Pos) : Pos += 8
        If total = -1 Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = I32()
            If n = 0 Then Exit Do
            ms.Write(Buf, Pos, n) : Pos += n
        Loop
        Return ms.ToArray()
    End Function

    Public Function TypedValue() As Object
        Dim t = B()
        Select Case t
            Case &H26, &H68 ' INTN, BITN
                B()
                Dim n = B()
                If n = 0 Then Return DBNull.Value
                Dim d = Take(n)
                Select Case n
                    Case 1 : Return CLng(d(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(d, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(d, 0))
                    Case Else : Return BitConverter.ToInt64(d, 0)
                End Select
            Case &H6D ' FLTN
                B()
                Dim n = B()
                If n = 0 Then Return DBNull.Value
                Dim d = Take(n)
                Return If(n = 4, CDbl(BitConverter.ToSingle(d, 0)), BitConverter.ToDouble(d, 0))
            Case &H6E ' MONEYN
                B()
                Dim n = B()
                If n = 0 Then Return DBNull.Value
                Dim d = Take(n)
                If n = 4 Then Return BitConverter.ToInt32(d, 0) / 10000.0
                Dim v = (CLng(BitConverter.ToInt32(d, 0)) << 32) Or BitConverter.ToUInt32(d, 4)
                Return v / 10000.0
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                B() : B()
                Dim scale = B()
                Dim n = B()
                If n = 0 Then Return DBNull.Value
                Dim sign = B()
                Dim mag = Take(n - 1)
                ' Decimal and numeric parameters become Double, so digits beyond Double precision
                ' are lost; SQL Server keeps them exact.
                Dim big = New Numerics.BigInteger(mag.Concat(New Byte() {0}).ToArray())
                Dim v = CDbl(big) / Math.Pow(10, scale)
                Return If(sign = 0, -v, v)
            Case &H6F ' DATETIMEN
                B()
                Dim n = B()
                If n = 0 Then Return DBNull.Value
                Dim d As Date
                If n = 8 Then
                    d = New Date(1900, 1, 1).AddDays(I32()).AddMilliseconds(I32() / 0.3)
                Else
                    d = New Date(1900, 1, 1).AddDays(U16()).AddMinutes(U16())
                End If
                Return d.ToString("yyyy-MM-dd HH:mm:ss")
            Case &H28 ' DATEN
                Dim n = B()
                If n = 0 Then Return DBNull.Value
                Dim d = Take(3)
                Return New Date(1, 1, 1).AddDays(d(0) Or (CInt(d(1)) << 8) Or (CInt(d(2)) << 16)).ToString("yyyy-MM-dd HH:mm:ss")
            Case &H2A ' DATETIME2N
                Dim scale = B()
                Dim n = B()
                If n = 0 Then Return DBNull.Value
                Dim tb = Take(n - 3).Concat(New Byte(7 - (n - 3)) {}).ToArray()
                Dim units = BitConverter.ToInt64(tb, 0)
                Dim d = Take(3)
                Dim day = New Date(1, 1, 1).AddDays(d(0) Or (CInt(d(1)) << 8) Or (CInt(d(2)) << 16))
                Return day.AddTicks(CLng(units * Math.Pow(10, 7 - scale))).ToString("yyyy-MM-dd HH:mm:ss")
            Case &HA7, &HAF, &HE7, &HEF ' VARCHAR, CHAR, NVARCHAR, NCHAR
                Dim max = U16()
                Dim coll = Take(5)
                Dim bytes As Byte()
                If max = &HFFFF Then
                    bytes = Plp()
                Else
                    Dim n = U16()
                    bytes = If(n = &HFFFF, Nothing, Take(n))
                End If
                If bytes Is Nothing Then Return DBNull.Value
                If t = &HE7 OrElse t = &HEF Then Return Encoding.Unicode.GetString(bytes)
                Return CodePage(coll).GetString(bytes)
            Case &H23, &H63, &H22 ' TEXT, NTEXT, IMAGE: long max length, collation (not IMAGE), long length
                I32()
                Dim coll = If(t = &H22, Nothing, Take(5))
                Dim n = I32()
                If n = -1 Then Return DBNull.Value
                Dim bytes = Take(n)
                If t = &H63 Then Return Encoding.Unicode.GetString(bytes)
                Return If(t = &H23, CObj(CodePage(coll).GetString(bytes)), bytes)
            Case &HA5, &HAD ' VARBINARY, BINARY
                Dim max = U16()
                If max = &HFFFF Then Return If(Plp(), CObj(DBNull.Value))
                Dim n = U16()
                Return If(n = &HFFFF, CObj(DBNull.Value), Take(n))
            Case &H24 ' GUID
                B()
                Dim n = B()
                Return If(n = 0, CObj(DBNull.Value), New Guid(Take(n)).ToString())
            Case &H30 : Return CLng(B())
            Case &H34 : Return CLng(CShort(U16()))
            Case &H38 : Return CLng(I32())
            Case &H7F : Return BitConverter.ToInt64(Take(8), 0)
            Case &H3E : Return BitConverter.ToDouble(Take(8), 0)
            Case Else
                Throw New TSqlException("Unsupported parameter type 0x" & t.ToString("X2"))
        End Select
    End Function
End Class
