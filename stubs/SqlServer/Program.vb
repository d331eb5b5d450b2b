' Stands in for Microsoft SQL Server: listens on 127.0.0.1 and speaks enough TDS 7.4 for Mono's
' System.Data.SqlClient (pre-login, login, SQL batches, sp_executesql RPCs, result sets, errors).
' The data lives in SQLite through SqlEngine. Usage: mono SqlServer.exe [port] [dbfile]

Module Program
    Public Engine As SqlEngine

    Sub Main(args As String())
        Dim port = If(args.Length > 0, CInt(args(0)), 1433)
        Dim dbFile = If(args.Length > 1, args(1), "HyperVThis.db")
        Engine = New SqlEngine(dbFile, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HyperVThis.sql"))
        Dim listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine($"SQL Server stand-in on 127.0.0.1:{port}, data in {Path.GetFullPath(dbFile)}")
        Do
            Dim client = listener.AcceptTcpClient()
            Dim th = New Thread(Sub() Call New Session(client).Run()) With {.IsBackground = True}
            th.Start()
        Loop
    End Sub
End Module

Public Class Session
    Private ReadOnly client As TcpClient, s As NetworkStream
    Private packetSize As Integer = 4096, user As String = "", reset As Boolean

    Public Sub New(c As TcpClient)
        client = c : s = c.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte, msg = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : Send(PreLogin())
                    Case &H10 : Send(Login(msg))
                    Case &H1 : Send(Batch(msg))
                    Case &H3 : Send(Rpc(msg))
                    Case &H6 : Send(New TdsWriter().Done(&HFD, &H20, 0, 0).ToArray())
                End Select
            Loop
        Catch ex As Exception
        End Try
        client.Close()
    End Sub

    Private Function ReadFully(n As Integer) As Byte()
        Dim b(n - 1) As Byte, got = 0
        While got < n
            Dim k = s.Read(b, got, n - got)
            If k <= 0 Then Return Nothing
            got += k
        End While
        Return b
    End Function

    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim ms As New MemoryStream, first = True
        Do
            Dim h = ReadFully(8)
            If h Is Nothing Then Return Nothing
            type = h(0)
            If first Then reset = (h(1) And &H18) <> 0 : first = False
            Dim body = ReadFully((h(2) * 256 + h(3)) - 8)
            If body Is Nothing Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    ' Replies go back as type 4 packets split at the negotiated packet size.
    Private Sub Send(data As Byte())
        Dim pos = 0, id = 1, chunk = packetSize - 8
        Do
            Dim n = Math.Min(chunk, data.Length - pos), last = pos + n >= data.Length
            Dim h As Byte() = {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, CByte(id And &HFF), 0}
            s.Write(h, 0, 8) : s.Write(data, pos, n)
            pos += n : id += 1
            If last Then Exit Do
        Loop
    End Sub

    Private Function PreLogin() As Byte()
        ' VERSION, ENCRYPTION = 2 (not supported), INSTOPT, THREADID, MARS, terminator.
        Dim opts = {New Byte() {0, 16, 0, 7, 208, 0, 0}, New Byte() {1, 2}, New Byte() {2, 0}, New Byte() {3}, New Byte() {4, 0}}
        Dim ms As New MemoryStream, off = opts.Length * 5 + 1
        For Each o In opts
            ms.Write({o(0), CByte(off >> 8), CByte(off And &HFF), 0, CByte(o.Length - 1)}, 0, 5)
            off += o.Length - 1
        Next
        ms.WriteByte(&HFF)
        For Each o In opts : ms.Write(o, 1, o.Length - 1) : Next
        Return ms.ToArray()
    End Function

    Private Function Login(m As Byte()) As Byte()
        Dim str = Function(at As Integer) Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, at), BitConverter.ToUInt16(m, at + 2) * 2)
        ' Login accepts any user, password and database name. A real SQL Server rejects bad
        ' credentials with error 18456 and an unknown database with error 4060.
        user = str(40)
        Dim db = str(68)
        packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(m, 8)))
        Dim w As New TdsWriter
        w.EnvChange(1, If(db = "", "HyperVThis", db), "master")
        w.B(&HE3).U16(8).B(7).B(5).Bytes({9, 4, &HD0, 0, &H34}).B(0)
        w.EnvChange(4, packetSize.ToString(), "4096")
        Dim prog = "Microsoft SQL Server"
        w.B(&HAD).U16(1 + 4 + 1 + prog.Length * 2 + 4).B(1).Bytes({&H74, 0, 0, 4}).BVar(prog).Bytes({16, 0, 7, 208})
        Return w.Done(&HFD, 0, 0, 0).ToArray()
    End Function

    Private Function Batch(m As Byte()) As Byte()
        Dim hdr = BitConverter.ToInt32(m, 0)
        Return Results(Encoding.Unicode.GetString(m, hdr, m.Length - hdr), New Dictionary(Of String, Object), False)
    End Function

    Private Function Rpc(m As Byte()) As Byte()
        Dim r As New TdsReader(m, BitConverter.ToInt32(m, 0))
        Dim nameLen = r.U16()
        Dim proc = If(nameLen = &HFFFF, CStr(r.U16()), r.Str(nameLen))
        r.U16()
        Dim vals As New List(Of Object), names As New List(Of String)
        Try
            While r.Pos < m.Length
                ' The parameter status byte is skipped, so OUTPUT parameters are never sent back.
                ' A real server returns their values in RETURNVALUE tokens.
                names.Add(r.Str(r.B())) : r.B()
                vals.Add(r.Value())
            End While
        Catch ex As SqlFailure
            Return Results(Nothing, Nothing, True, ex)
        End Try
        ' Only sp_executesql runs, matched by name or by proc id 10. Any other procedure gets
        ' error 2812, which a real server gives only when the procedure does not exist.
        If proc <> "10" AndAlso Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Return Results(Nothing, Nothing, True, New SqlFailure(2812, $"Could not find stored procedure '{proc}'."))
        End If
        Dim p As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For k = 2 To vals.Count - 1 : p(names(k)) = vals(k) : Next
        Return Results(CStr(vals(0)), p, True)
    End Function

    Private Function Results(sql As String, p As Dictionary(Of String, Object), isRpc As Boolean, Optional err As SqlFailure = Nothing) As Byte()
        Dim w As New TdsWriter
        If reset Then w.B(&HE3).U16(3).B(18).B(0).B(0)
        Dim res = If(sql Is Nothing, New List(Of StmtResult), Engine.Execute(sql, p, user, err))
        For k = 0 To res.Count - 1
            Dim r = res(k)
            If r.Names IsNot Nothing Then w.ResultSet(r)
            Dim last = k = res.Count - 1 AndAlso err Is Nothing AndAlso Not isRpc
            w.Done(If(isRpc, &HFF, &HFD), &H10 Or If(last, 0, 1), r.CurCmd, r.Count)
        Next
        If err IsNot Nothing Then
            Console.WriteLine($"error {err.Number}: {err.Message} in: {sql}")
            Dim srv = "HYPERVTHIS"
            w.B(&HAA).U16(4 + 1 + 1 + 2 + err.Message.Length * 2 + 1 + srv.Length * 2 + 1 + 4)
            w.I32(err.Number).B(1).B(16).U16(err.Message.Length).Bytes(Encoding.Unicode.GetBytes(err.Message)).BVar(srv).B(0).I32(1)
            w.Done(If(isRpc, &HFE, &HFD), 2, 0, 0)
        ElseIf isRpc Then
            w.B(&H79).I32(0).Done(&HFE, 0, 0, 0)
        ElseIf res.Count = 0 Then
            w.Done(&HFD, 0, 0, 0)
        End If
        Return w.ToArray()
    End Function
End Class

Public Class TdsWriter
    Private ReadOnly ms As New MemoryStream
    Public Function B(v As Integer) As TdsWriter
        ms.WriteByte(CByte(v And &HFF)) : Return Me
    End Function
    Public Function Bytes(v As Byte()) As TdsWriter
        ms.Write(v, 0, v.Length) : Return Me
    End Function
    Public Function U16(v As Integer) As TdsWriter
        Return Bytes(BitConverter.GetBytes(CUShort(v And &HFFFF)))
    End Function
    Public Function I32(v As Integer) As TdsWriter
        Return Bytes(BitConverter.GetBytes(v))
    End Function
    Public Function BVar(v As String) As TdsWriter
        Return B(v.Length).Bytes(Encoding.Unicode.GetBytes(v))
    End Function
    Public Function ToArray() As Byte()
        Return ms.ToArray()
    End Function
    Public Sub EnvChange(type As Integer, nw As String, old As String)
        B(&HE3).U16(3 + (nw.Length + old.Length) * 2).B(type).BVar(nw).BVar(old)
    End Sub
    Public Function Done(token As Integer, status As Integer, cmd As Integer, count As Long) As TdsWriter
        Return B(token).U16(status).U16(cmd).Bytes(BitConverter.GetBytes(count))
    End Function

    ' COLMETADATA then one ROW per row: INTN, BITN, DECIMALN, FLTN, DATETIMN, NVARCHAR(MAX).
    Public Sub ResultSet(r As StmtResult)
        B(&H81).U16(r.Names.Count)
        For c = 0 To r.Names.Count - 1
            I32(0).U16(1)
            Select Case r.Types(c).Kind
                Case SqlKind.Int : B(&H26).B(4)
                Case SqlKind.BigInt : B(&H26).B(8)
                Case SqlKind.Bit : B(&H68).B(1)
                Case SqlKind.Decimal : B(&H6A).B(17).B(38).B(r.Types(c).Scale)
                Case SqlKind.Float : B(&H6D).B(8)
                Case SqlKind.DateTime : B(&H6F).B(8)
                Case Else : B(&HE7).U16(&HFFFF).Bytes({9, 4, &HD0, 0, &H34})
            End Select
            BVar(r.Names(c))
        Next
        For Each row In r.Rows
            B(&HD1)
            For c = 0 To row.Length - 1
                Dim v = row(c), kind = r.Types(c).Kind
                If IsDBNull(v) Then
                    If kind = SqlKind.NVarChar Then Bytes(BitConverter.GetBytes(ULong.MaxValue)) Else B(0)
                    Continue For
                End If
                Select Case kind
                    Case SqlKind.Int : B(4).I32(CInt(v))
                    Case SqlKind.BigInt : B(8).Bytes(BitConverter.GetBytes(CLng(v)))
                    Case SqlKind.Bit : B(1).B(If(CBool(v), 1, 0))
                    Case SqlKind.Float : B(8).Bytes(BitConverter.GetBytes(CDbl(v)))
                    Case SqlKind.Decimal
                        Dim d = CDec(v), scaled = Decimal.Truncate(Math.Abs(d) * CDec(Math.Pow(10, r.Types(c).Scale)))
                        Dim bits = Decimal.GetBits(scaled)
                        B(17).B(If(d < 0, 0, 1)).I32(bits(0)).I32(bits(1)).I32(bits(2)).I32(0)
                    Case SqlKind.DateTime
                        Dim dt = CDate(v), days = (dt.Date - New Date(1900, 1, 1)).Days
                        B(8).I32(days).I32(CInt(Math.Round(dt.TimeOfDay.TotalMilliseconds * 0.3)))
                    Case Else
                        Dim data = Encoding.Unicode.GetBytes(CStr(v))
                        Bytes(BitConverter.GetBytes(CLng(data.Length)))
                        If data.Length > 0 Then I32(data.Length).Bytes(data)
                        I32(0)
                End Select
            Next
        Next
    End Sub
End Class

Public Class TdsReader
    Private ReadOnly m As Byte()
    Public Pos As Integer
    Public Sub New(data As Byte(), start As Integer)
        m = data : Pos = start
    End Sub
    Public Function B() As Integer
        Pos += 1 : Return m(Pos - 1)
    End Function
    Public Function U16() As Integer
        Pos += 2 : Return BitConverter.ToUInt16(m, Pos - 2)
    End Function
    Public Function I32() As Integer
        Pos += 4 : Return BitConverter.ToInt32(m, Pos - 4)
    End Function
    Public Function Str(chars As Integer) As String
        Pos += chars * 2 : Return Encoding.Unicode.GetString(m, Pos - chars * 2, chars * 2)
    End Function
    Private Function Raw(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Array.Copy(m, Pos, r, 0, n) : Pos += n
        Return r
    End Function

    ' One RPC parameter: TYPE_INFO then its value.
    Public Function Value() As Object
        Dim t = B()
        Select Case t
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                B()
                Dim n = B()
                If n = 0 Then Return DBNull.Value
                Dim d = Raw(n)
                Select Case t
                    Case &H26 : Return If(n = 1, CInt(d(0)), If(n = 2, CInt(BitConverter.ToInt16(d, 0)), If(n = 4, BitConverter.ToInt32(d, 0), CObj(BitConverter.ToInt64(d, 0)))))
                    Case &H68 : Return d(0) <> 0
                    Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(d, 0)), BitConverter.ToDouble(d, 0))
                    Case Else
                        If n = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(d, 0)).AddMinutes(BitConverter.ToUInt16(d, 2))
                        Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(d, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(d, 4) / 0.3))
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                B() : B()
                Dim scale = B(), n = B()
                If n = 0 Then Return DBNull.Value
                Dim sign = B(), d = Raw(n - 1), ints(3) As Integer
                Buffer.BlockCopy(d, 0, ints, 0, Math.Min(12, d.Length))
                Return New Decimal(ints(0), ints(1), ints(2), sign = 0, CByte(scale))
            Case &HE7, &HA7, &HEF, &HAF ' NVARCHAR, VARCHAR, NCHAR, CHAR
                Dim max = U16() : Raw(5)
                Dim enc = If(t = &HE7 OrElse t = &HEF, Encoding.Unicode, Encoding.UTF8)
                If max <> &HFFFF Then
                    Dim n = U16()
                    Return If(n = &HFFFF, DBNull.Value, CObj(enc.GetString(Raw(n))))
                End If
                Dim total = BitConverter.ToUInt64(Raw(8), 0)
                If total = ULong.MaxValue Then Return DBNull.Value
                Dim ms As New MemoryStream
                Do
                    Dim n = I32()
                    If n = 0 Then Exit Do
                    ms.Write(Raw(n), 0, n)
                Loop
                Return enc.GetString(ms.ToArray())
            Case &H63, &H23 ' NTEXT, TEXT
                I32() : Raw(5)
                Dim n = I32()
                Return If(n = -1, DBNull.Value, CObj(If(t = &H63, Encoding.Unicode, Encoding.UTF8).GetString(Raw(n))))
            Case Else
                ' Parameter types outside this list, such as varbinary, uniqueidentifier, date or
                ' datetime2, fail here with error 8009, while a real server accepts them.
                Throw New SqlFailure(8009, $"Parameter type 0x{t:X2} is not supported.")
        End Select
    End Function
End Class
