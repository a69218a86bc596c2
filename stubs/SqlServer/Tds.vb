' SQL Server stand-in: one client connection speaking TDS 7.4 as System.Data.SqlClient does (PRELOGIN without TLS,
' LOGIN7 with a SQL login or Integrated Security, whose SSPI token is accepted unchecked), then SQL batches,
' RPC sp_executesql and transaction requests, in MARS (SMUX) framing after the login when the client asks for it.
Public Class TdsConnection

    Private Class Session
        Public Buf As New MemoryStream, Type As Byte, Reset As Boolean, Seq As Integer, Received As Integer
    End Class

    Private ReadOnly client As TcpClient
    Private ns As NetworkStream
    Private db As Engine
    Private packetSize As Integer = 4096, marsAsked As Boolean, mars As Boolean, tran As Long
    Private ReadOnly sessions As New Dictionary(Of Integer, Session)

    Public Sub New(c As TcpClient)
        client = c
    End Sub

    Public Sub Run()
        Try
            client.NoDelay = True
            ns = client.GetStream()
            Do
                If mars Then
                    Dim h = ReadExact(16), sid = BitConverter.ToUInt16(h, 2)
                    Dim data = ReadExact(BitConverter.ToInt32(h, 4) - 16)
                    If Not sessions.ContainsKey(sid) Then sessions(sid) = New Session
                    If h(1) = 4 Then sessions.Remove(sid)
                    If h(1) = 8 Then
                        sessions(sid).Received += 1
                        Packet(sessions(sid), sid, data)
                    End If
                Else
                    Dim h = ReadExact(8)
                    Dim data = ReadExact(h(2) * 256 + h(3) - 8)
                    If Not sessions.ContainsKey(0) Then sessions(0) = New Session
                    Packet(sessions(0), 0, h.Concat(data).ToArray())
                End If
            Loop
        Catch ex As Exception
        Finally
            client.Close()
            If db IsNot Nothing Then db.Dispose()
        End Try
    End Sub

    Private Function ReadExact(n As Integer) As Byte()
        Dim b(n - 1) As Byte, got = 0
        Do While got < n
            Dim k = ns.Read(b, got, n - got)
            If k <= 0 Then Throw New EndOfStreamException()
            got += k
        Loop
        Return b
    End Function

    ''' <summary>One TDS packet (header included) of session s; a whole message is answered at once.</summary>
    Private Sub Packet(s As Session, sid As Integer, p As Byte())
        If s.Buf.Length = 0 Then
            s.Type = p(0)
            s.Reset = (p(1) And 8) <> 0
        End If
        s.Buf.Write(p, 8, p.Length - 8)
        If (p(1) And 1) = 0 Then
            If mars Then Smux(2, sid, s, Nothing)
            Return
        End If
        Dim msg = s.Buf.ToArray()
        s.Buf.SetLength(0)
        ' On a reset request only an open transaction is rolled back here, while SQL Server also
        ' resets the rest of the session, such as SET options and temporary tables.
        If s.Reset AndAlso tran <> 0 Then
            db.Tx("ROLLBACK")
            tran = 0
        End If
        Dim w As New Buf
        Select Case s.Type
            Case &H12 : Prelogin(msg, w)
            Case &H10 : Login(msg, w)
            Case &H1 : w.Results(db.Run(Encoding.Unicode.GetString(msg, BitConverter.ToInt32(msg, 0), msg.Length - BitConverter.ToInt32(msg, 0)), Nothing), &HFD)
            Case &H3 : Rpc(msg, w)
            Case &HE : Tm(msg, w)
            Case &H6 : w.Done(&HFD, &H20, 0, 0)
            Case Else : Return
        End Select
        Send(sid, s, w.ToArray())
        If s.Type = &H10 AndAlso marsAsked AndAlso db IsNot Nothing Then mars = True
    End Sub

    ''' <summary>The reply as TDS packets of the negotiated size, each in an SMUX DATA frame under MARS.</summary>
    Private Sub Send(sid As Integer, s As Session, data As Byte())
        Dim pos = 0, id = 1
        Dim o As New MemoryStream
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - pos), last = pos + n >= data.Length
            Dim p(n + 7) As Byte
            p(0) = 4 : p(1) = If(last, 1, 0) : p(2) = (n + 8) >> 8 : p(3) = (n + 8) And 255 : p(5) = 51 : p(6) = id And 255
            Array.Copy(data, pos, p, 8, n)
            If mars Then Smux(8, sid, s, o, p.Length)
            o.Write(p, 0, p.Length)
            pos += n
            id += 1
            If last Then Exit Do
        Loop
        Dim b = o.ToArray()
        ns.Write(b, 0, b.Length)
    End Sub

    ''' <summary>SMUX header: flags 8 = DATA (into o, before a packet of n bytes), 2 = ACK (sent at once).</summary>
    Private Sub Smux(flags As Byte, sid As Integer, s As Session, o As MemoryStream, Optional n As Integer = 0)
        If flags = 8 Then s.Seq += 1
        Dim h As New Buf
        h.B(&H53, flags)
        h.U16(sid)
        h.I32(16 + n)
        h.I32(s.Seq)
        h.I32(s.Received + 4)
        If o Is Nothing Then
            ns.Write(h.ToArray(), 0, 16)
        Else
            h.WriteTo(o)
        End If
    End Sub

    Private Sub Prelogin(msg As Byte(), w As Buf)
        Dim i = 0
        Do While i < msg.Length AndAlso msg(i) <> &HFF
            If msg(i) = 4 Then marsAsked = msg(msg(i + 1) * 256 + msg(i + 2)) = 1
            i += 5
        Loop
        w.B(0, 0, &H1A, 0, 6, 1, 0, &H20, 0, 1, 2, 0, &H21, 0, 1, 3, 0, &H22, 0, 0, 4, 0, &H22, 0, 1, &HFF)
        w.B(&HF, 0, 7, &HD0, 0, 0, 2, 0, If(marsAsked, 1, 0))
    End Sub

    Private Sub Login(msg As Byte(), w As Buf)
        Dim field = Function(o As Integer) Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, o), BitConverter.ToUInt16(msg, o + 2) * 2)
        packetSize = BitConverter.ToInt32(msg, 8)
        If packetSize < 512 OrElse packetSize > 32767 Then packetSize = 4096
        ' Only the database name and packet size are read from LOGIN7 here, so any login name and
        ' password are accepted, unlike SQL Server, which checks them.
        Dim name = field(68)
        If name = "" Then name = "master"
        ' Only the script mode creates a database: a login naming one that is not there is refused, as SQL Server does.
        If Engine.FileOf(name) Is Nothing Then
            w.ErrorToken("Cannot open database """ & name & """ requested by the login. The login failed.", 4060, 11)
            w.Done(&HFD, 2, 0, 0)
            Return
        End If
        Try
            db = New Engine(name)
        Catch ex As Exception
            w.ErrorToken("Login failed: cannot open database """ & name & """ (" & ex.Message & ")", 18456, 14)
            w.Done(&HFD, 2, 0, 0)
            Return
        End Try
        w.Env(1, name, "master")
        w.B(&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0)
        w.B(&HAD, &H32, 0, 1, &H74, 0, 0, 4)
        w.BVar("Microsoft SQL Server")
        w.B(&HF, 0, 7, &HD0)
        w.Env(4, CStr(packetSize), CStr(packetSize))
        w.Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub Tm(msg As Byte(), w As Buf)
        Dim p = BitConverter.ToInt32(msg, 0)
        Select Case BitConverter.ToUInt16(msg, p)
            Case 5
                ' The isolation level and transaction name sent with the begin request are ignored
                ' here, while SQL Server applies them to the new transaction.
                db.Tx("BEGIN")
                tran = DateTime.Now.Ticks
                w.B(&HE3, 11, 0, 8, 8)
                w.I64(tran)
                w.B(0)
            Case 7, 8
                Dim commit = BitConverter.ToUInt16(msg, p) = 7
                db.Tx(If(commit, "COMMIT", "ROLLBACK"))
                w.B(&HE3, 11, 0, If(commit, 9, 10), 0, 8)
                w.I64(tran)
                tran = 0
        End Select
        w.Done(&HFD, 0, 0, 0)
    End Sub

    ''' <summary>RPC: sp_executesql(statement, declarations, @name values...).</summary>
    Private Sub Rpc(msg As Byte(), w As Buf)
        Dim p = BitConverter.ToInt32(msg, 0), proc As String
        Dim nl = BitConverter.ToUInt16(msg, p)
        p += 2
        If nl = &HFFFF Then
            proc = If(BitConverter.ToUInt16(msg, p) = 10, "sp_executesql", "#" & BitConverter.ToUInt16(msg, p))
            p += 2
        Else
            proc = Encoding.Unicode.GetString(msg, p, nl * 2)
            p += nl * 2
        End If
        p += 2
        Dim vals As New List(Of KeyValuePair(Of String, Object))
        Dim results As List(Of Result)
        Try
            Do While p < msg.Length
                Dim name = Encoding.Unicode.GetString(msg, p + 1, msg(p) * 2)
                p += 2 + msg(p) * 2
                vals.Add(New KeyValuePair(Of String, Object)(name, ReadValue(msg, p)))
            Loop
            ' Only sp_executesql is served here; any other procedure call fails with SQL Server's
            ' not-found message, even one SQL Server would run.
            If Not proc.ToLowerInvariant().EndsWith("sp_executesql") OrElse vals.Count = 0 Then Throw New Exception("Could not find stored procedure '" & proc & "'.")
            Dim ps As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            ' The declarations string, the second value, is never read here, so parameters are
            ' used without the declared types SQL Server would apply to them.
            For Each kv In vals.Skip(2)
                ps(kv.Key) = kv.Value
            Next
            results = db.Run(CStr(vals(0).Value), ps)
        Catch ex As Exception
            results = New List(Of Result) From {New Result With {.Err = ex.Message}}
        End Try
        w.Results(results, &HFF)
        ' The return status is always 0 and no RETURNVALUE tokens are sent here, so output
        ' parameters are not returned as SQL Server would return them.
        w.B(&H79)
        w.I32(0)
        w.Done(&HFE, If(results.Any(Function(r) r.Err IsNot Nothing), 2, 0), &HE0, 0)
    End Sub

    ''' <summary>A parameter value: TYPE_INFO then the value, as SqlClient sends them.</summary>
    Private Function ReadValue(m As Byte(), ByRef p As Integer) As Object
        Dim ty = m(p)
        p += 1
        Select Case ty
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD
                Dim max = BitConverter.ToUInt16(m, p)
                p += If(ty = &HA5 OrElse ty = &HAD, 2, 7)
                Dim data As New MemoryStream
                If max = &HFFFF Then
                    Dim total = BitConverter.ToInt64(m, p)
                    p += 8
                    If total = -1 Then Return Nothing
                    Do
                        Dim n = BitConverter.ToInt32(m, p)
                        p += 4
                        If n = 0 Then Exit Do
                        data.Write(m, p, n)
                        p += n
                    Loop
                Else
                    Dim n = BitConverter.ToUInt16(m, p)
                    p += 2
                    If n = &HFFFF Then Return Nothing
                    data.Write(m, p, n)
                    p += n
                End If
                If ty = &HA5 OrElse ty = &HAD Then Return data.ToArray()
                Return If(ty = &HE7 OrElse ty = &HEF, Encoding.Unicode, Encoding.GetEncoding(1252)).GetString(data.ToArray())
            Case &H6A, &H6C
                Dim scale = m(p + 2), n = m(p + 3)
                p += 4 + n
                If n = 0 Then Return Nothing
                Dim mag(15) As Byte
                Array.Copy(m, p - n + 1, mag, 0, n - 1)
                Return New Decimal(BitConverter.ToInt32(mag, 0), BitConverter.ToInt32(mag, 4), BitConverter.ToInt32(mag, 8), m(p - n) = 0, scale)
            Case &H28, &H2A
                Dim scale = If(ty = &H2A, m(p), 0)
                If ty = &H2A Then p += 1
                Dim n = m(p), tm = 0L
                p += 1 + n
                If n = 0 Then Return Nothing
                For k = p - 4 To p - n Step -1
                    tm = tm * 256 + m(k)
                Next
                Dim day = m(p - 3) + 256 * (m(p - 2) + 256 * CInt(m(p - 1)))
                Return New DateTime(1, 1, 1).AddDays(day).AddTicks(tm * CLng(10 ^ (7 - scale)))
        End Select
        Dim len = m(p + 1)
        p += 2 + len
        If len = 0 Then Return Nothing
        Dim i = p - len
        Select Case ty
            Case &H26 : Return If(len = 1, CLng(m(i)), If(len = 2, CLng(BitConverter.ToInt16(m, i)), If(len = 4, CLng(BitConverter.ToInt32(m, i)), BitConverter.ToInt64(m, i))))
            Case &H68 : Return m(i) <> 0
            Case &H6D : Return If(len = 4, CDbl(BitConverter.ToSingle(m, i)), BitConverter.ToDouble(m, i))
            Case &H6E : Return If(len = 4, BitConverter.ToInt32(m, i), (CLng(BitConverter.ToInt32(m, i)) << 32) Or BitConverter.ToUInt32(m, i + 4)) / 10000D
            Case &H6F
                If len = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(m, i)).AddMinutes(BitConverter.ToUInt16(m, i + 2))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(m, i)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, i + 4) / 0.3))
            Case &H24 : Return New Guid(m.Skip(i).Take(16).ToArray()).ToString()
        End Select
        Throw New NotSupportedException("parameter type 0x" & Hex(ty))
    End Function

End Class

''' <summary>Token writer for the server's replies.</summary>
Public Class Buf
    Inherits MemoryStream

    Public Sub B(ParamArray v As Byte())
        Write(v, 0, v.Length)
    End Sub

    Public Sub U16(v As Integer)
        B(CByte(v And 255), CByte((v >> 8) And 255))
    End Sub

    Public Sub I32(v As Integer)
        B(BitConverter.GetBytes(v))
    End Sub

    Public Sub I64(v As Long)
        B(BitConverter.GetBytes(v))
    End Sub

    Public Sub Chars(s As String)
        B(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub BVar(s As String)
        B(CByte(s.Length))
        Chars(s)
    End Sub

    Public Sub Env(type As Byte, nv As String, ov As String)
        B(&HE3)
        U16(3 + 2 * (nv.Length + ov.Length))
        B(type)
        BVar(nv)
        BVar(ov)
    End Sub

    Public Sub Done(token As Byte, status As Integer, cmd As Integer, count As Long)
        B(token)
        U16(status)
        U16(cmd)
        I64(count)
    End Sub

    Public Sub ErrorToken(msg As String, Optional number As Integer = 50000, Optional cls As Byte = 16)
        If msg.Length > 2000 Then msg = msg.Substring(0, 2000)
        Dim e As New Buf
        e.I32(number)
        e.B(1, cls)
        e.U16(msg.Length)
        e.Chars(msg)
        e.BVar("SqlServer")
        e.BVar("")
        e.I32(1)
        B(&HAA)
        U16(CInt(e.Length))
        e.WriteTo(Me)
    End Sub

    ''' <summary>Each statement's COLMETADATA/ROW/DONE (token FD, or FF inside an RPC); an error ends with DONE status 2.</summary>
    Public Sub Results(rs As List(Of Result), token As Byte)
        If rs.Count = 0 Then Done(token, If(token = &HFF, 1, 0), 0, 0)
        For i = 0 To rs.Count - 1
            Dim r = rs(i), more = If(i < rs.Count - 1 OrElse token = &HFF, 1, 0)
            If r.Err IsNot Nothing Then
                ' Every statement error goes out as number 50000, class 16, with SQLite's message
                ' text, instead of SQL Server's own error number, severity and message.
                ErrorToken(r.Err)
                Done(token, 2 Or more, 0, 0)
            ElseIf r.Cols IsNot Nothing Then
                ColMetadata(r.Cols)
                For Each row In r.Rows
                    WriteRow(r.Cols, row)
                Next
                Done(token, &H10 Or more, &HC1, r.Rows.Count)
            Else
                Done(token, If(r.HasCount, &H10, 0) Or more, r.Cmd, r.Count)
            End If
        Next
    End Sub

    Private Sub ColMetadata(cols As List(Of Column))
        B(&H81)
        U16(cols.Count)
        For Each c In cols
            I32(0)
            U16(9)
            Select Case c.Kind
                Case "i1" : B(&H26, 1)
                Case "i2" : B(&H26, 2)
                Case "i4" : B(&H26, 4)
                Case "i8" : B(&H26, 8)
                Case "bit" : B(&H68, 1)
                Case "f4" : B(&H6D, 4)
                Case "f8" : B(&H6D, 8)
                ' Decimal columns always report precision 38 here, where SQL Server reports the
                ' declared precision.
                Case "dec" : B(&H6A, 17, 38, c.Scale)
                Case "money" : B(&H6E, 8)
                ' All date and time kinds go out as datetime, so WriteRow rounds fractions to
                ' 1/300 second, whereas SQL Server sends date, time and datetime2 with their own
                ' types and precision.
                Case "dt" : B(&H6F, 8)
                Case Else
                    B(&HE7)
                    ' Non-max strings always report 8000 bytes here rather than the declared
                    ' length SQL Server would give.
                    U16(If(c.Max, &HFFFF, 8000))
                    B(9, 4, &HD0, 0, &H34)
            End Select
            BVar(If(c.Name.Length > 128, c.Name.Substring(0, 128), c.Name))
        Next
    End Sub

    Private Sub WriteRow(cols As List(Of Column), v As Object())
        B(&HD1)
        For i = 0 To cols.Count - 1
            Dim c = cols(i), x = v(i)
            If c.Kind = "str" Then
                Dim a = If(x Is Nothing, Nothing, Encoding.Unicode.GetBytes(CStr(x)))
                If Not c.Max Then
                    U16(If(a Is Nothing, &HFFFF, a.Length))
                ElseIf a Is Nothing Then
                    I64(-1)
                Else
                    I64(a.Length)
                    If a.Length > 0 Then I32(a.Length)
                End If
                If a IsNot Nothing Then B(a)
                If c.Max AndAlso a IsNot Nothing Then I32(0)
                Continue For
            End If
            If x Is Nothing Then
                B(0)
                Continue For
            End If
            Select Case c.Kind
                Case "i1" : B(1, CByte(x))
                Case "i2" : B(2) : B(BitConverter.GetBytes(CShort(x)))
                Case "i4" : B(4) : I32(CInt(x))
                Case "i8" : B(8) : I64(CLng(x))
                Case "bit" : B(1, If(CBool(x), 1, 0))
                Case "f4" : B(4) : B(BitConverter.GetBytes(CSng(x)))
                Case "f8" : B(8) : B(BitConverter.GetBytes(CDbl(x)))
                Case "money"
                    Dim m = BitConverter.GetBytes(CLng(Decimal.Round(CDec(x) * 10000D)))
                    B(8, m(4), m(5), m(6), m(7), m(0), m(1), m(2), m(3))
                Case "dec"
                    Dim bits = Decimal.GetBits(Math.Abs(CDec(x)))
                    Dim mag = (New BigInteger(CLng(bits(2)) And &HFFFFFFFFL) << 64) Or (New BigInteger(CLng(bits(1)) And &HFFFFFFFFL) << 32) Or New BigInteger(CLng(bits(0)) And &HFFFFFFFFL)
                    mag *= BigInteger.Pow(10, Math.Max(0, c.Scale - ((bits(3) >> 16) And 255)))
                    Dim a(15) As Byte, mb = mag.ToByteArray()
                    Array.Copy(mb, a, Math.Min(16, mb.Length))
                    B(17, If(CDec(x) < 0, 0, 1))
                    B(a)
                Case "dt"
                    Dim d = CDate(x)
                    B(8)
                    I32(CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays))
                    I32(CInt(Math.Min(25919999, Math.Round(d.TimeOfDay.Ticks / 10000 * 0.3))))
            End Select
        Next
    End Sub

End Class
