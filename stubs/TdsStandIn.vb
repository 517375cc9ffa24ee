' Stand-in for Microsoft SQL Server, which can't be had on this machine. It is not part of the
' product: it listens on 127.0.0.1, speaks the part of TDS 7.4 that Mono's System.Data.SqlClient
' uses (PRELOGIN without encryption, LOGIN7, SQL batches, RPC sp_executesql, transaction-manager
' requests, the reset-connection flag; smallint, int, varchar and nvarchar parameters; smallint, int, bigint,
' numeric, varchar and nvarchar results) and hands every statement to PostgreSQL through Npgsql, one
' PostgreSQL connection a TDS connection. On the way it turns the T-SQL forms of the project's SQL
' into PostgreSQL: ISNULL, STR, CONVERT(type, x), @names matched without case; string + string is
' served by a text + operator that it creates in the database when it starts.
' Usage: TdsStandIn <port> <Npgsql connection string>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Npgsql
Imports NpgsqlTypes

Module TdsStandIn
    Private PgConnStr As String
    Private ReadOnly Big5 As Encoding = GetBig5()
    ' Chinese_Taiwan_Stroke_CI_AS: LCID 0x0404, case, kana and width insensitive (code page 950).
    Private ReadOnly Collation As Byte() = {&H4, &H4, &HD0, &H0, &H0}

    Private Function GetBig5() As Encoding
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Return Encoding.GetEncoding(950)
    End Function

    Sub Main(args As String())
        PgConnStr = args(1)
        Using cn As New NpgsqlConnection(PgConnStr)
            cn.Open()
            Using cm As New NpgsqlCommand("DO $$ BEGIN CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat); " &
                                          "EXCEPTION WHEN duplicate_function THEN NULL; END $$", cn)
                cm.ExecuteNonQuery()
            End Using
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("TDS stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Private Class Session
        Public Net As NetworkStream
        Public Pg As NpgsqlConnection
        Public PacketSize As Integer = 4096
        Public InTran As Boolean
    End Class

    Private Sub Serve(client As TcpClient)
        Dim s As New Session With {.Net = client.GetStream()}
        Try
            Do
                Dim type As Byte, status As Byte
                Dim msg = ReadMessage(s.Net, type, status)
                If msg Is Nothing Then Exit Do
                ' On the reset-connection flag, this only rolls back an open transaction; SQL
                ' Server's reset also clears temporary tables, SET options and other session
                ' state.
                If (status And &H18) <> 0 AndAlso s.InTran Then Exec(s, "ROLLBACK", Nothing) : s.InTran = False
                Dim w As New BinaryWriter(New MemoryStream())
                Select Case type
                    Case &H12 : Send(s, PreLoginReply()) : Continue Do
                    Case &H10 : Login(s, msg, w)
                    Case &H1 : Batch(s, msg, w)
                    Case &H3 : Rpc(s, msg, w)
                    Case &HE : TranRequest(s, msg, w)
                    Case Else : Throw New InvalidDataException("TDS packet type " & type & " is not served")
                End Select
                Send(s, CType(w.BaseStream, MemoryStream).ToArray())
            Loop
        Catch ex As Exception
            Console.Error.WriteLine("TDS stand-in: " & ex.Message)
        Finally
            If s.Pg IsNot Nothing Then s.Pg.Dispose()
            client.Close()
        End Try
    End Sub

#Region "Packets"
    Private Function ReadMessage(net As Stream, ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim body As New MemoryStream()
        Dim hdr(7) As Byte
        Dim first = True
        Do
            If Not ReadFull(net, hdr) Then Return Nothing
            If first Then type = hdr(0) : status = hdr(1) : first = False
            Dim data(hdr(2) * 256 + hdr(3) - 9) As Byte
            If Not ReadFull(net, data) Then Return Nothing
            body.Write(data, 0, data.Length)
            If (hdr(1) And 1) = 1 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadFull(net As Stream, buf As Byte()) As Boolean
        Dim got = 0
        While got < buf.Length
            Dim n = net.Read(buf, got, buf.Length - got)
            If n = 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ' Sends a reply (packet type 4) cut into packets of the negotiated size.
    Private Sub Send(s As Session, data As Byte())
        Dim room = s.PacketSize - 8, pos = 0, id = 1
        Do
            Dim n = Math.Min(room, data.Length - pos)
            Dim len = n + 8
            Dim hdr As Byte() = {4, CByte(If(pos + n >= data.Length, 1, 0)), CByte(len >> 8), CByte(len And 255), 0, 0, CByte(id And 255), 0}
            s.Net.Write(hdr, 0, 8)
            s.Net.Write(data, pos, n)
            pos += n : id += 1
        Loop While pos < data.Length
    End Sub
#End Region

#Region "Login and transactions"
    Private Function PreLoginReply() As Byte()
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS (off), terminator.
        Dim opts As Byte()() = {New Byte() {15, 0, 7, 208, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim m As New MemoryStream()
        Dim offset = opts.Length * 5 + 1
        For i = 0 To opts.Length - 1
            m.Write(New Byte() {CByte(i), CByte(offset >> 8), CByte(offset And 255), 0, CByte(opts(i).Length)}, 0, 5)
            offset += opts(i).Length
        Next
        m.WriteByte(&HFF)
        For Each o In opts : m.Write(o, 0, o.Length) : Next
        Return m.ToArray()
    End Function

    ''' <summary>
    ''' Only the requested packet size is read from LOGIN7: the user name, password and database are
    ''' ignored and master is always reported, whereas SQL Server checks the login and switches to
    ''' the requested database.
    ''' </summary>
    Private Sub Login(s As Session, msg As Byte(), w As BinaryWriter)
        Dim size = BitConverter.ToInt32(msg, 8)
        If size >= 512 Then s.PacketSize = Math.Min(size, 32767)
        s.Pg = New NpgsqlConnection(PgConnStr)
        s.Pg.Open()
        EnvChange(w, 1, Ucs("master"), Ucs("master"), True)
        EnvChange(w, 7, Collation, {}, False)
        EnvChange(w, 4, Ucs(s.PacketSize.ToString()), Ucs("4096"), True)
        Dim name = Ucs("Microsoft SQL Server")
        w.Write(CByte(&HAD)) : w.Write(CUShort(1 + 4 + 1 + name.Length + 4))
        w.Write(CByte(1)) : w.Write(New Byte() {&H74, 0, 0, 4})
        w.Write(CByte(name.Length \ 2)) : w.Write(name)
        w.Write(New Byte() {15, 0, 7, 208})
        Done(w, &HFD, 0, 0)
    End Sub

    ' ENVCHANGE: text values go as B_VARCHAR (length in characters), binary ones as B_VARBYTE.
    Private Sub EnvChange(w As BinaryWriter, kind As Byte, newVal As Byte(), oldVal As Byte(), isText As Boolean)
        Dim d = If(isText, 2, 1)
        w.Write(CByte(&HE3)) : w.Write(CUShort(3 + newVal.Length + oldVal.Length))
        w.Write(kind)
        w.Write(CByte(newVal.Length \ d)) : w.Write(newVal)
        w.Write(CByte(oldVal.Length \ d)) : w.Write(oldVal)
    End Sub

    Private Sub TranRequest(s As Session, msg As Byte(), w As BinaryWriter)
        Dim pos = BitConverter.ToInt32(msg, 0)
        Dim request = BitConverter.ToUInt16(msg, pos)
        Dim descriptor = BitConverter.GetBytes(CLng(s.GetHashCode()))
        ' Only begin, commit and rollback are served, and the isolation level and name in the
        ' begin request are ignored; SQL Server honours the isolation level and also serves save
        ' and promote requests.
        Select Case request
            Case 5 ' begin
                Exec(s, "BEGIN", Nothing) : s.InTran = True
                EnvChange(w, 8, descriptor, {}, False)
            Case 7, 8 ' commit, rollback
                Exec(s, If(request = 7, "COMMIT", "ROLLBACK"), Nothing) : s.InTran = False
                EnvChange(w, CByte(If(request = 7, 9, 10)), {}, descriptor, False)
            Case Else
                Throw New InvalidDataException("transaction request " & request & " is not served")
        End Select
        Done(w, &HFD, 0, 0)
    End Sub
#End Region

#Region "Requests"
    Private Sub Batch(s As Session, msg As Byte(), w As BinaryWriter)
        Dim start = BitConverter.ToInt32(msg, 0)
        Dim sql = Encoding.Unicode.GetString(msg, start, msg.Length - start)
        Run(s, sql, New List(Of KeyValuePair(Of String, NpgsqlParameter)), w, False)
    End Sub

    Private Sub Rpc(s As Session, msg As Byte(), w As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(msg))
        r.BaseStream.Position = r.ReadInt32()
        Dim nameLen = r.ReadUInt16()
        Dim proc As String = If(nameLen = &HFFFF, r.ReadUInt16().ToString(), Encoding.Unicode.GetString(r.ReadBytes(nameLen * 2)))
        r.ReadUInt16()
        Dim args As New List(Of KeyValuePair(Of String, NpgsqlParameter))
        While r.BaseStream.Position < msg.Length
            Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            args.Add(New KeyValuePair(Of String, NpgsqlParameter)(name, ReadParam(r)))
        End While
        If proc <> "10" AndAlso proc.ToLower() <> "sp_executesql" Then
            Throw New InvalidDataException("procedure " & proc & " is not served")
        End If
        ' The @params declaration in the second argument is skipped, and parameters are typed only
        ' by their own TYPE_INFO, whereas SQL Server binds them by that declaration.
        Run(s, CStr(args(0).Value.Value), args.Skip(2).ToList(), w, True)
    End Sub

    ' Reads a parameter's TYPE_INFO and value into a typed PostgreSQL parameter.
    Private Function ReadParam(r As BinaryReader) As NpgsqlParameter
        Dim p As New NpgsqlParameter()
        Dim type = r.ReadByte()
        Select Case type
            Case &H26 ' INTN
                r.ReadByte()
                Dim len = r.ReadByte()
                Dim b = r.ReadBytes(len)
                Select Case len
                    Case 4 : p.NpgsqlDbType = NpgsqlDbType.Integer : p.Value = BitConverter.ToInt32(b, 0)
                    Case 2 : p.NpgsqlDbType = NpgsqlDbType.Smallint : p.Value = BitConverter.ToInt16(b, 0)
                    Case 0 : p.NpgsqlDbType = NpgsqlDbType.Integer : p.Value = DBNull.Value
                End Select
            Case &HA7, &HE7 ' varchar, nvarchar
                If r.ReadUInt16() = &HFFFF Then Throw New InvalidDataException("(n)varchar(max) parameters are not served")
                r.ReadBytes(5)
                Dim len = r.ReadUInt16()
                p.NpgsqlDbType = NpgsqlDbType.Varchar
                p.Value = If(len = &HFFFF, DBNull.Value, If(type = &HE7, Encoding.Unicode, Big5).GetString(r.ReadBytes(len)))
            Case Else
                Throw New InvalidDataException("parameter type 0x" & type.ToString("X2") & " is not served")
        End Select
        Return p
    End Function

    ' Runs one statement on PostgreSQL and writes its results, or an ERROR token with the server's
    ' text when it fails.
    Private Sub Run(s As Session, sql As String, args As List(Of KeyValuePair(Of String, NpgsqlParameter)), w As BinaryWriter, isRpc As Boolean)
        Dim doneTok As Byte = If(isRpc, &HFF, &HFD)
        Try
            Dim results = Exec(s, sql, args)
            For i = 0 To results.Count - 1
                WriteResult(w, results(i))
                Dim more = If(Not isRpc AndAlso i < results.Count - 1, 1, 0)
                Done(w, doneTok, CUShort(more Or If(results(i).Count >= 0, &H10, 0)), Math.Max(results(i).Count, 0))
            Next
            If isRpc Then
                w.Write(CByte(&H79)) : w.Write(0)
                Done(w, &HFE, 0, 0)
            ElseIf results.Count = 0 Then
                Done(w, &HFD, 0, 0)
            End If
        Catch ex As Exception
            Dim text = Ucs(If(TypeOf ex Is PostgresException, CType(ex, PostgresException).MessageText, ex.Message))
            Dim server = Ucs("standin")
            w.Write(CByte(&HAA)) : w.Write(CUShort(4 + 1 + 1 + 2 + text.Length + 1 + server.Length + 1 + 4))
            w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
            w.Write(CUShort(text.Length \ 2)) : w.Write(text)
            w.Write(CByte(server.Length \ 2)) : w.Write(server)
            w.Write(CByte(0)) : w.Write(1)
            Done(w, If(isRpc, CByte(&HFE), CByte(&HFD)), 2, 0)
        End Try
    End Sub

    Private Class Result
        Public Names As New List(Of String)
        Public Types As New List(Of Type)
        Public Rows As New List(Of Object())
        Public Count As Long
    End Class

    Private Function Exec(s As Session, sql As String, args As List(Of KeyValuePair(Of String, NpgsqlParameter))) As List(Of Result)
        Dim results As New List(Of Result)
        Dim ordered As New List(Of NpgsqlParameter)
        Using cmd As New NpgsqlCommand(SqlText.ToPostgres(sql, args, ordered), s.Pg)
            cmd.Parameters.AddRange(ordered.ToArray())
            Using rd = cmd.ExecuteReader()
                Do
                    Dim res As New Result With {.Count = -1}
                    If rd.FieldCount > 0 Then
                        For i = 0 To rd.FieldCount - 1
                            res.Names.Add(rd.GetName(i)) : res.Types.Add(rd.GetFieldType(i))
                        Next
                        While rd.Read()
                            Dim v(rd.FieldCount - 1) As Object
                            rd.GetValues(v)
                            res.Rows.Add(v)
                        End While
                        res.Count = res.Rows.Count
                    ElseIf rd.RecordsAffected >= 0 Then
                        res.Count = rd.RecordsAffected
                    End If
                    results.Add(res)
                Loop While rd.NextResult()
            End Using
        End Using
        Return results
    End Function
#End Region

#Region "Result tokens"
    Private Sub WriteResult(w As BinaryWriter, res As Result)
        If res.Names.Count = 0 Then Exit Sub
        Dim scales(res.Names.Count - 1) As Byte
        w.Write(CByte(&H81)) : w.Write(CUShort(res.Names.Count))
        For i = 0 To res.Names.Count - 1
            w.Write(0) : w.Write(CUShort(1))
            Select Case res.Types(i)
                Case GetType(Short) : w.Write(New Byte() {&H26, 2})
                Case GetType(Integer) : w.Write(New Byte() {&H26, 4})
                Case GetType(Long) : w.Write(New Byte() {&H26, 8})
                Case GetType(Decimal)
                    For Each row In res.Rows
                        If TypeOf row(i) Is Decimal Then scales(i) = Math.Max(scales(i), CByte((Decimal.GetBits(CDec(row(i)))(3) >> 16) And 255))
                    Next
                    ' Numeric columns always get precision 38 and the largest scale seen in the
                    ' rows (0 with no rows), not the declared precision and scale that SQL Server
                    ' sends.
                    w.Write(New Byte() {&H6C, 17, 38, scales(i)})
                ' Every other column type goes out as nvarchar(8000) text in the invariant
                ' culture, cut to 4000 characters, so dates or bits reach a DataTable as strings;
                ' SQL Server sends their native types.
                Case Else : w.Write(CByte(&HE7)) : w.Write(CUShort(8000)) : w.Write(Collation)
            End Select
            Dim name = Ucs(res.Names(i))
            w.Write(CByte(name.Length \ 2)) : w.Write(name)
        Next
        For Each row In res.Rows
            w.Write(CByte(&HD1))
            For i = 0 To row.Length - 1
                WriteValue(w, res.Types(i), row(i), scales(i))
            Next
        Next
    End Sub

    Private Sub WriteValue(w As BinaryWriter, t As Type, v As Object, scale As Byte)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case t
            Case GetType(Short), GetType(Integer), GetType(Long)
                If isNull Then w.Write(CByte(0)) : Exit Sub
                Select Case t
                    Case GetType(Short) : w.Write(CByte(2)) : w.Write(CShort(v))
                    Case GetType(Integer) : w.Write(CByte(4)) : w.Write(CInt(v))
                    Case Else : w.Write(CByte(8)) : w.Write(CLng(v))
                End Select
            Case GetType(Decimal)
                If isNull Then w.Write(CByte(0)) : Exit Sub
                Dim d = CDec(v)
                Dim whole = Decimal.Truncate(Math.Abs(d) * CDec(Math.Pow(10, scale)))
                Dim bits = Decimal.GetBits(whole)
                w.Write(CByte(17)) : w.Write(CByte(If(d < 0, 0, 1)))
                w.Write(bits(0)) : w.Write(bits(1)) : w.Write(bits(2)) : w.Write(0)
            Case Else
                If isNull Then w.Write(CUShort(&HFFFF)) : Exit Sub
                Dim b = Ucs(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                w.Write(CUShort(Math.Min(b.Length, 8000))) : w.Write(b, 0, Math.Min(b.Length, 8000))
        End Select
    End Sub

    Private Sub Done(w As BinaryWriter, token As Byte, status As UShort, count As Long)
        w.Write(token) : w.Write(status) : w.Write(CUShort(0)) : w.Write(count)
    End Sub

    Private Function Ucs(text As String) As Byte()
        Return Encoding.Unicode.GetBytes(text)
    End Function
#End Region
End Module
