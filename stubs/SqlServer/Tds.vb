' Stand-in for SQL Server: the TDS 7.x protocol as System.Data.SqlClient speaks it (PRELOGIN
' without encryption, LOGIN7, SQL batches, RPC calls, attention), one thread per connection.
Imports System.Net.Sockets
Imports System.Numerics

' A TDS type: the type byte, its length, precision/scale and collation
Public Class TI
    Public Type As Byte, Len As Integer, Prec As Byte, Scale As Byte, Coll As Byte()
    Public ReadOnly Property Plp As Boolean
        Get
            Return Len = &HFFFF AndAlso (Type = &HE7 OrElse Type = &HA5 OrElse Type = &HA7 OrElse Type = &HEF OrElse Type = &HAD OrElse Type = &HAF)
        End Get
    End Property
End Class

Public Class Reader
    ReadOnly d As Byte()
    Public Pos As Integer
    Public Sub New(data As Byte())
        d = data
    End Sub
    Public ReadOnly Property More As Boolean
        Get
            Return Pos < d.Length
        End Get
    End Property
    Public Function Peek() As Byte
        Return d(Pos)
    End Function
    Public Function Bytes(n As Integer) As Byte()
        Dim r = d.AsSpan(Pos, n).ToArray() : Pos += n : Return r
    End Function
    Public Function U8() As Byte
        Pos += 1 : Return d(Pos - 1)
    End Function
    Public Function U16() As Integer
        Pos += 2 : Return BitConverter.ToUInt16(d, Pos - 2)
    End Function
    Public Function U32() As UInteger
        Pos += 4 : Return BitConverter.ToUInt32(d, Pos - 4)
    End Function
    Public Function U64() As ULong
        Pos += 8 : Return BitConverter.ToUInt64(d, Pos - 8)
    End Function
    Public Function UStr(chars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(chars * 2))
    End Function
    Public Sub SkipHeaders()
        Pos += CInt(BitConverter.ToUInt32(d, Pos))
    End Sub
End Class

Public Class TdsConn
    Implements IOut
    Shared ReadOnly ServerColl As Byte() = {&H9, &H4, &HD0, &H0, &H34}  ' SQL_Latin1_General_CP1_CI_AS
    ReadOnly ns As NetworkStream
    ReadOnly buf As New MemoryStream()
    Dim packetSize As Integer = 4096, packetId As Byte, lastDone As Long = -1
    Dim ses As Session

    Public Sub New(s As Socket)
        ns = New NetworkStream(s, True)
        s.NoDelay = True
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte, status As Byte
                Dim msg = ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : PreLogin()
                    Case &H10 : Login(msg)
                    Case &H1, &H3, &HE
                        If ses Is Nothing Then Exit Do
                        If (status And &H18) <> 0 Then ses.Reset()
                        If type = &H1 Then Batch(msg) Else If type = &H3 Then Rpc(msg) Else Unsupported("transaction manager requests")
                    ' Attention only gets a DONE with the attention bit set. Each request is
                    ' answered in full before the next message is read, so nothing is cancelled,
                    ' unlike SQL Server, which stops the running request.
                    Case &H6 : Token(&HFD, &H20, 0, 0) ' attention: everything was already answered
                    ' Any other message type, bulk load included, ends the connection with no
                    ' reply, where SQL Server would handle it.
                    Case Else : Exit Do
                End Select
                Flush()
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine("connection failed: " & ex.ToString())
        Finally
            ses?.Dispose()
            ns.Dispose()
        End Try
    End Sub

    ' ---- packets ----
    Function ReadExact(n As Integer) As Byte()
        Dim b(n - 1) As Byte, got = 0
        While got < n
            Dim k = ns.Read(b, got, n - got)
            If k = 0 Then Return Nothing
            got += k
        End While
        Return b
    End Function

    Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim all As New MemoryStream(), first = True
        Do
            Dim h = ReadExact(8)
            If h Is Nothing Then Return Nothing
            If first Then type = h(0) : status = h(1) : first = False
            Dim len = h(2) * 256 + h(3)
            Dim body = ReadExact(len - 8)
            If body Is Nothing Then Return Nothing
            all.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Exit Do
        Loop
        Return all.ToArray()
    End Function

    Sub Flush()
        If buf.Length = 0 Then Return
        Dim data = buf.ToArray(), pos = 0, room = packetSize - 8
        Do
            Dim n = Math.Min(room, data.Length - pos)
            Dim last = pos + n >= data.Length
            ' The SPID field of every packet header is fixed at 51 for all connections, unlike SQL
            ' Server, which puts each session's own id there.
            Dim h As Byte() = {4, If(last, 1, 0), (n + 8) >> 8, (n + 8) And &HFF, 0, 51, packetId, 0}
            packetId = CByte((packetId + 1) And &HFF)
            ns.Write(h, 0, 8)
            ns.Write(data, pos, n)
            pos += n
            If last Then Exit Do
        Loop
        ns.Flush()
        buf.SetLength(0) : lastDone = -1
    End Sub

    ' ---- writing ----
    Sub W8(v As Integer)
        buf.WriteByte(CByte(v And &HFF))
    End Sub
    Sub W16(v As Integer)
        W8(v) : W8(v >> 8)
    End Sub
    Sub W32(v As Long)
        buf.Write(BitConverter.GetBytes(CUInt(v And &HFFFFFFFFL)), 0, 4)
    End Sub
    Sub W64(v As Long)
        buf.Write(BitConverter.GetBytes(v), 0, 8)
    End Sub
    Sub WB(b As Byte())
        buf.Write(b, 0, b.Length)
    End Sub
    Sub WBStr(s As String)
        W8(s.Length) : WB(Encoding.Unicode.GetBytes(s))
    End Sub
    Sub WUsStr(s As String)
        W16(s.Length) : WB(Encoding.Unicode.GetBytes(s))
    End Sub

    Sub Token(tok As Integer, status As Integer, cmd As Integer, count As Long)
        lastDone = buf.Length + 1
        W8(tok) : W16(status) : W16(cmd) : W64(count)
    End Sub

    ' The last DONE closes the response: it must not say that more follows.
    Sub Finish(tok As Integer, status As Integer)
        If lastDone >= 0 AndAlso lastDone + 12 = buf.Length AndAlso status = 0 AndAlso buf.GetBuffer()(lastDone - 1) = tok Then
            buf.GetBuffer()(lastDone) = CByte(buf.GetBuffer()(lastDone) And &HFE)
        Else
            Token(tok, status, 0, 0)
        End If
    End Sub

    Sub EnvChange(type As Integer, nv As String, ov As String)
        W8(&HE3) : W16(3 + 2 * (nv.Length + ov.Length)) : W8(type) : WBStr(nv) : WBStr(ov)
    End Sub

    Sub Message(tok As Integer, number As Integer, level As Integer, msg As String)
        If msg.Length > 4000 Then msg = msg.Substring(0, 4000)
        Dim server = "localhost"
        W8(tok) : W16(4 + 1 + 1 + 2 + msg.Length * 2 + 1 + server.Length * 2 + 1 + 4)
        W32(number) : W8(1) : W8(level) : WUsStr(msg) : WBStr(server) : WBStr("") : W32(1)
    End Sub

    ' Sends the error to the client and logs it with the start of the request
    Sub ErrorOut(ex As Exception, request As String)
        Dim e = Session.ToError(ex)
        If request.Length > 300 Then request = request.Substring(0, 300) & "..."
        Console.Error.WriteLine("error " & e.Number & ": " & e.Message & " <- " & request.Replace(vbCr, " ").Replace(vbLf, " "))
        If e.Number = 50000 AndAlso Not TypeOf ex Is TSqlError Then Console.Error.WriteLine(ex.ToString())
        Message(&HAA, e.Number, e.Level, e.Message)
    End Sub

    Sub Unsupported(what As String)
        ' Transaction manager requests end here with error 40000, where SQL Server would begin,
        ' commit or roll back the transaction the client asked for.
        Message(&HAA, 40000, 16, "The SQL Server stand-in does not support " & what & ".")
        Token(&HFD, 2, 0, 0)
    End Sub

    ' ---- login ----
    Sub PreLogin()
        Dim opts As (Byte, Byte())() = {(0, New Byte() {11, 0, &HF, &HA0, 0, 0}), (1, New Byte() {2}), (2, New Byte() {0}), (4, New Byte() {0})}
        Dim off = opts.Length * 5 + 1
        For Each o In opts
            W8(o.Item1) : W8(off >> 8) : W8(off And &HFF) : W8(0) : W8(o.Item2.Length)
            off += o.Item2.Length
        Next
        W8(&HFF)
        For Each o In opts
            WB(o.Item2)
        Next
    End Sub

    Sub Login(d As Byte())
        Dim r As New Reader(d)
        Dim ver = d.AsSpan(4, 4).ToArray()
        Dim size = BitConverter.ToInt32(d, 8)
        ' Only the TDS version, the packet size and the database name are taken from LOGIN7. User
        ' name and password are never checked, unlike SQL Server, which rejects a failed login
        ' with error 18456.
        r.Pos = 68
        Dim dbOff = r.U16(), dbLen = r.U16()
        Dim db = If(dbLen > 0, Encoding.Unicode.GetString(d, dbOff, dbLen * 2), Settings.DefaultDb)
        Try
            ses = New Session(Databases.PathFor(db), db) With {.Out = Me}
        Catch ex As Exception
            Console.Error.WriteLine("cannot open database " & db & ": " & ex.Message)
            Message(&HAA, 4060, 11, "Cannot open database """ & db & """ requested by the login. The login failed. " & ex.Message)
            Token(&HFD, 2, 0, 0)
            Return
        End Try
        EnvChange(1, db, "master")
        Message(&HAB, 5701, 0, "Changed database context to '" & db & "'.")
        ' Collation and language are the same fixed values for every database, where SQL Server
        ' reports the database's own collation and the login's language.
        W8(&HE3) : W16(8) : W8(7) : W8(5) : WB(ServerColl) : W8(0)
        EnvChange(2, "us_english", "")
        Dim prog = "Microsoft SQL Server"
        W8(&HAD) : W16(1 + 4 + 1 + prog.Length * 2 + 4) : W8(1)
        Array.Reverse(ver) : WB(ver)
        WBStr(prog) : WB({11, 0, &HF, &HA0})
        Dim ps = If(size >= 512 AndAlso size <= 32767, size, 4096)
        EnvChange(4, ps.ToString(), "4096")
        Token(&HFD, 0, 0, 0)
        Flush()
        packetSize = ps
    End Sub

    ' ---- requests ----
    Sub Batch(d As Byte())
        Dim r As New Reader(d)
        r.SkipHeaders()
        Dim sql = Encoding.Unicode.GetString(d, r.Pos, d.Length - r.Pos)
        Try
            ses.RunText(sql, New Scope())
            Finish(&HFD, 0)
        Catch ex As Exception
            ErrorOut(ex, sql)
            Token(&HFD, 2, 0, 0)
        End Try
    End Sub

    Sub Rpc(d As Byte())
        Dim r As New Reader(d)
        r.SkipHeaders()
        While r.More
            Dim nameLen = r.U16(), name As String, procId = 0
            If nameLen = &HFFFF Then procId = r.U16() : name = "" Else name = r.UStr(nameLen)
            r.U16()
            Dim args As New List(Of Arg)
            While r.More AndAlso r.Peek() <> &H80 AndAlso r.Peek() <> &HFF
                Dim pn = r.UStr(r.U8()), st = r.U8(), ti = ReadTI(r)
                args.Add(New Arg With {.Name = If(pn = "", Nothing, pn), .Value = ReadVal(r, ti), .Type = TypeName(ti), .IsOut = (st And 1) <> 0, .Tag = ti})
            End While
            If r.More Then r.U8()
            Try
                Dim ret = 0
                name = name.Split("."c).Last().Trim("["c, "]"c)
                ' sp_executesql, by id 10 or by name, is the only system procedure run. Any other
                ' id fails with 40000, unlike SQL Server, which also serves sp_prepare, sp_execute
                ' and the others.
                If procId = 10 OrElse name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                    ses.ExecSql(Funcs.Str(args(0).Value), If(args.Count > 1, Funcs.Str(args(1).Value), ""), args.Skip(2).ToList())
                ElseIf procId <> 0 Then
                    Throw New TSqlError(40000, "The SQL Server stand-in does not support system procedure " & procId & ".")
                Else
                    ret = ses.CallProc(name, args)
                End If
                Dim outs = args.Where(Function(a) a.IsOut).Select(Function(a) (a, ToWire(a.Tag, a.Value))).ToList()
                W8(&H79) : W32(ret)
                For Each o In outs
                    W8(&HAC) : W16(args.IndexOf(o.a)) : WBStr(If(o.a.Name, "")) : W8(1) : W32(0) : W16(1)
                    WTypeInfo(o.a.Tag) : WValue(o.a.Tag, o.Item2)
                Next
                Finish(&HFE, 0)
            Catch ex As Exception
                ErrorOut(ex, If(procId = 10 AndAlso args.Count > 0, Funcs.Str(args(0).Value), "EXEC " & name))
                Token(&HFE, 2, 0, 0)
            End Try
        End While
    End Sub

    ' ---- results (IOut) ----
    Public Sub Rows(cols As List(Of OC), data As List(Of Object())) Implements IOut.Rows
        Dim tis = cols.Select(Function(c, i) TIFor(c.Type, data, i)).ToList()
        Dim vals = data.Select(Function(row) row.Select(Function(v, i) ToWire(tis(i), v)).ToArray()).ToList()
        W8(&H81) : W16(cols.Count)
        For i = 0 To cols.Count - 1
            W32(0) : W16(1) : WTypeInfo(tis(i)) : WBStr(cols(i).Name)
        Next
        For Each row In vals
            W8(&HD1)
            For i = 0 To row.Length - 1
                WValue(tis(i), row(i))
            Next
        Next
    End Sub

    Public Sub Done(cmd As Integer, count As Long, hasCount As Boolean, inProc As Boolean) Implements IOut.Done
        Token(If(inProc, &HFF, &HFD), 1 Or If(hasCount, &H10, 0), cmd, count)
    End Sub

    Public Sub Info(msg As String) Implements IOut.Info
        Message(&HAB, 0, 0, msg)
    End Sub

    ' ---- types ----
    Shared Function TIFor(t As String, data As List(Of Object()), i As Integer) As TI
        Dim r As New TI
        Dim a = TypeArgs(t)
        Select Case Cat(t)
            Case "i"
                r.Type = &H26
                Select Case BaseType(t)
                    Case "tinyint" : r.Len = 1
                    Case "smallint" : r.Len = 2
                    Case "bigint" : r.Len = 8
                    Case Else : r.Len = 4
                End Select
                ' Column types follow the rows rather than a definition: an integer column widens
                ' to eight bytes when a value does not fit in four, where SQL Server sends each
                ' column's declared type.
                If r.Len < 8 AndAlso data.Any(Function(row) TypeOf row(i) Is Long AndAlso (CLng(row(i)) > Integer.MaxValue OrElse CLng(row(i)) < Integer.MinValue)) Then r.Len = 8
            Case "b" : r.Type = &H68 : r.Len = 1
            Case "f" : r.Type = &H6D : r.Len = 8
            Case "m"
                If BaseType(t).EndsWith("money") Then
                    r.Type = &H6E : r.Len = 8
                Else
                    r.Type = &H6A : r.Len = 17 : r.Prec = If(a.Length > 0, a(0), 18) : r.Scale = If(a.Length > 1, a(1), 0)
                End If
            Case "d" : r.Type = &H6F : r.Len = 8
            Case "g" : r.Type = &H24 : r.Len = 16
            Case "x" : r.Type = &HA5 : r.Len = &HFFFF
            ' Every type outside the cases above, varchar and text included, goes out as nvarchar
            ' with the fixed collation, and its length follows the data, unlike SQL Server, which
            ' sends the declared type and length.
            Case Else
                r.Type = &HE7 : r.Coll = ServerColl
                Dim n = If(a.Length > 0, a(0), -1)
                Dim longest = data.Select(Function(row) If(IsNull(row(i)), 0, Funcs.Str(row(i)).Length)).DefaultIfEmpty(0).Max()
                If BaseType(t).EndsWith("text") OrElse BaseType(t) = "xml" OrElse longest > 4000 Then n = -1 Else If n < longest Then n = 4000
                r.Len = If(n = -1, &HFFFF, Math.Max(1, n) * 2)
        End Select
        Return r
    End Function

    ' The value as .NET type for the column's TDS type
    Function ToWire(ti As TI, v As Object) As Object
        If IsNull(v) Then Return Nothing
        Select Case ti.Type
            Case &H26, &H30, &H34, &H38, &H7F : Return ToLong(v)
            Case &H68, &H32 : Return ToBit(v)
            Case &H6D, &H3E, &H3B : Return ToDbl(v)
            ' Money and decimal values pass through Double here, so only Double's precision is
            ' kept. SQL Server sends them exactly.
            Case &H6E, &H3C, &H7A, &H6A, &H6C : Return CDec(ToDbl(v))
            Case &H6F, &H3D, &H3A, &H28, &H2A : Return ToDate(v, ses.Dmy)
            Case &H24 : Return Guid.Parse(ToGuid(v))
            Case &HA5, &HAD, &H22 : Return If(TypeOf v Is Byte(), v, Encoding.Unicode.GetBytes(Funcs.Str(v)))
        End Select
        Return If(TypeOf v Is Byte(), Encoding.Unicode.GetString(DirectCast(v, Byte())), Funcs.Str(v))
    End Function

    Sub WTypeInfo(ti As TI)
        W8(ti.Type)
        Select Case ti.Type
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F : W8(ti.Len)
            Case &H6A, &H6C : W8(ti.Len) : W8(ti.Prec) : W8(ti.Scale)
            Case &H29, &H2A, &H2B : W8(ti.Scale)
            Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF
                W16(ti.Len)
                If ti.Coll IsNot Nothing Then WB(ti.Coll)
            Case &H22, &H23, &H63
                W32(ti.Len)
                If ti.Coll IsNot Nothing Then WB(ti.Coll)
        End Select
    End Sub

    Sub WValue(ti As TI, v0 As Object)
        Dim v = ToWire(ti, v0)
        Select Case ti.Type
            Case &H26, &H68
                If v Is Nothing Then W8(0) : Return
                W8(ti.Len)
                Dim n = CLng(v)
                For k = 0 To ti.Len - 1
                    W8(CInt((n >> (8 * k)) And &HFF))
                Next
            Case &H6D
                If v Is Nothing Then W8(0) : Return
                If ti.Len = 4 Then W8(4) : WB(BitConverter.GetBytes(CSng(v))) Else W8(8) : WB(BitConverter.GetBytes(CDbl(v)))
            Case &H6E
                If v Is Nothing Then W8(0) : Return
                Dim m = CLng(Math.Round(CDec(v) * 10000D))
                If ti.Len = 4 Then W8(4) : W32(m) Else W8(8) : W32(m >> 32) : W32(m And &HFFFFFFFFL)
            Case &H6A, &H6C
                If v Is Nothing Then W8(0) : Return
                Dim dv = Math.Round(CDec(v), Math.Min(CInt(ti.Scale), 28), MidpointRounding.AwayFromZero)
                Dim big = BigInteger.Abs(New BigInteger(dv * CDec(Math.Pow(10, ti.Scale))))
                Dim mag = big.ToByteArray(isUnsigned:=True)
                Dim size = If(ti.Prec <= 9, 4, If(ti.Prec <= 19, 8, If(ti.Prec <= 28, 12, 16)))
                W8(size + 1) : W8(If(dv < 0, 0, 1))
                For k = 0 To size - 1
                    W8(If(k < mag.Length, mag(k), 0))
                Next
            Case &H6F
                If v Is Nothing Then W8(0) : Return
                Dim dt = CDate(v)
                Dim days = (dt.Date - New DateTime(1900, 1, 1)).Days
                Dim ticks = CLng(Math.Round(dt.TimeOfDay.TotalMilliseconds * 0.3))
                If ticks >= 25920000 Then days += 1 : ticks = 0
                If ti.Len = 4 Then W8(4) : W16(days) : W16(CInt(dt.TimeOfDay.TotalMinutes)) Else W8(8) : W32(days) : W32(ticks)
            Case &H24
                If v Is Nothing Then W8(0) : Return
                W8(16) : WB(CType(v, Guid).ToByteArray())
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                Dim bytes As Byte() = Nothing
                If v IsNot Nothing Then
                    If ti.Type = &HA5 OrElse ti.Type = &HAD Then
                        bytes = v
                    Else
                        Dim s = CStr(v)
                        Dim maxChars = If(ti.Plp, Integer.MaxValue, If(ti.Type = &HE7 OrElse ti.Type = &HEF, ti.Len \ 2, ti.Len))
                        If s.Length > maxChars Then s = s.Substring(0, maxChars)
                        bytes = If(ti.Type = &HE7 OrElse ti.Type = &HEF, Encoding.Unicode.GetBytes(s), Encoding.Latin1.GetBytes(s))
                    End If
                End If
                If ti.Plp Then
                    If bytes Is Nothing Then W64(-1) : Return
                    W64(bytes.Length)
                    If bytes.Length > 0 Then W32(bytes.Length) : WB(bytes)
                    W32(0)
                Else
                    If bytes Is Nothing Then W16(&HFFFF) : Return
                    W16(bytes.Length) : WB(bytes)
                End If
            Case Else
                Throw New TSqlError(40000, "The SQL Server stand-in cannot return TDS type " & ti.Type & ".")
        End Select
    End Sub

    Shared Function ReadTI(r As Reader) As TI
        Dim ti As New TI With {.Type = r.U8()}
        Select Case ti.Type
            Case &H1F : ti.Len = 0
            Case &H30, &H32 : ti.Len = 1
            Case &H34 : ti.Len = 2
            Case &H38, &H3B, &H7A, &H3A : ti.Len = 4
            Case &H7F, &H3E, &H3C, &H3D : ti.Len = 8
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F : ti.Len = r.U8()
            Case &H6A, &H6C : ti.Len = r.U8() : ti.Prec = r.U8() : ti.Scale = r.U8()
            Case &H28 : ti.Len = 3
            Case &H29, &H2A, &H2B : ti.Scale = r.U8()
            Case &HA5, &HAD : ti.Len = r.U16()
            Case &HA7, &HAF, &HE7, &HEF : ti.Len = r.U16() : ti.Coll = r.Bytes(5)
            Case &H22 : ti.Len = r.U32()
            Case &H23, &H63 : ti.Len = r.U32() : ti.Coll = r.Bytes(5)
            Case Else : Throw New TSqlError(40000, "The SQL Server stand-in does not take parameters of TDS type " & ti.Type & ".")
        End Select
        Return ti
    End Function

    Shared Function ReadVal(r As Reader, ti As TI) As Object
        Dim b As Byte()
        Select Case ti.Type
            Case &H1F : Return DBNull.Value
            Case &H30, &H32, &H34, &H38, &H7F, &H3B, &H3E, &H3C, &H7A, &H3D, &H3A : b = r.Bytes(ti.Len)
            Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF
                If ti.Plp Then
                    If r.U64() = ULong.MaxValue Then Return DBNull.Value
                    Dim ms As New MemoryStream()
                    Do
                        Dim n = CInt(r.U32())
                        If n = 0 Then Exit Do
                        ms.Write(r.Bytes(n), 0, n)
                    Loop
                    b = ms.ToArray()
                Else
                    Dim n = r.U16()
                    If n = &HFFFF Then Return DBNull.Value
                    b = r.Bytes(n)
                End If
            Case &H22, &H23, &H63
                Dim n = r.U32()
                If n = UInteger.MaxValue Then Return DBNull.Value
                b = r.Bytes(CInt(n))
            Case Else
                Dim n = r.U8()
                If n = 0 Then Return DBNull.Value
                b = r.Bytes(n)
        End Select
        Select Case ti.Type
            Case &H26, &H30, &H34, &H38, &H7F
                Dim v As Long = 0
                For k = b.Length - 1 To 0 Step -1
                    v = (v << 8) Or b(k)
                Next
                If b.Length < 8 AndAlso b.Length > 1 AndAlso (b(b.Length - 1) And &H80) <> 0 Then v -= 1L << (8 * b.Length)
                Return v
            Case &H68, &H32 : Return CLng(If(b(0) <> 0, 1, 0))
            Case &H6D, &H3B, &H3E : Return If(b.Length = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case &H6E, &H3C, &H7A
                Dim m = If(b.Length = 4, CLng(BitConverter.ToInt32(b, 0)), (CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4))
                Return CDbl(m / 10000D)
            Case &H6A, &H6C
                Dim mag = New BigInteger(b.AsSpan(1), isUnsigned:=True)
                Return CDbl(mag) / Math.Pow(10, ti.Scale) * If(b(0) = 0, -1, 1)
            Case &H6F, &H3D, &H3A
                If b.Length = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3))
            Case &H28 : Return New DateTime(1, 1, 1).AddDays(b(0) Or (CInt(b(1)) << 8) Or (CInt(b(2)) << 16))
            Case &H2A, &H29, &H2B
                Dim tl = If(ti.Type = &H29, b.Length, b.Length - 3 - If(ti.Type = &H2B, 2, 0))
                Dim units As Long = 0
                For k = tl - 1 To 0 Step -1
                    units = (units << 8) Or b(k)
                Next
                Dim tm = TimeSpan.FromTicks(CLng(units * Math.Pow(10, 7 - ti.Scale)))
                If ti.Type = &H29 Then Return New DateTime(1900, 1, 1).Add(tm)
                Return New DateTime(1, 1, 1).AddDays(b(tl) Or (CInt(b(tl + 1)) << 8) Or (CInt(b(tl + 2)) << 16)).Add(tm)
            Case &H24 : Return New Guid(b)
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetString(b)
            Case &HA7, &HAF, &H23 : Return Encoding.Latin1.GetString(b)
        End Select
        Return b
    End Function

    Shared Function TypeName(ti As TI) As String
        Select Case ti.Type
            Case &H26, &H30, &H34, &H38, &H7F : Return Select1(ti.Len, "tinyint", "smallint", "int", "bigint")
            Case &H68, &H32 : Return "bit"
            Case &H6D, &H3E, &H3B : Return If(ti.Len = 4, "real", "float")
            Case &H6E, &H3C, &H7A : Return "money"
            Case &H6A, &H6C : Return "decimal(" & ti.Prec & "," & ti.Scale & ")"
            ' Date-only, time-only, offset and wider date-time parameters, as decoded in ReadVal,
            ' all reach the session named datetime, unlike SQL Server, which keeps each declared
            ' type.
            Case &H6F, &H3D, &H3A, &H28, &H2A, &H2B, &H29 : Return "datetime"
            Case &H24 : Return "uniqueidentifier"
            Case &HE7, &HEF : Return If(ti.Type = &HE7, "nvarchar(", "nchar(") & If(ti.Plp, "max", CStr(Math.Max(1, ti.Len \ 2))) & ")"
            Case &HA7, &HAF : Return If(ti.Type = &HA7, "varchar(", "char(") & If(ti.Plp, "max", CStr(Math.Max(1, ti.Len))) & ")"
            Case &H63 : Return "ntext"
            Case &H23 : Return "text"
            Case &H22 : Return "image"
        End Select
        Return "varbinary(max)"
    End Function

    Shared Function Select1(len As Integer, a As String, b As String, c As String, d As String) As String
        Return If(len = 1, a, If(len = 2, b, If(len = 4, c, d)))
    End Function
End Class
