' Stand-in for the SMS agent's SQL Server that mileRio's MHSMSSend_Center (src/Server.Gateway.vb) writes to through
' System.Data.SqlClient. SQL Server is a host program and is not rebuilt: this speaks just enough TDS for that
' client under Mono (PRELOGIN without encryption, LOGIN7, RPC and SQL batch requests), interprets no SQL and
' keeps no tables. Each statement is answered as done with one row and appended, with its parameters, to
' statements.log beside the exe: one JSON line {"time", "statement", "parameters": {name: value}} each.
Module Program

    Private ReadOnly LogFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "statements.log")
    Private ReadOnly LogLock As New Object

    Sub Main(args() As String)
        Dim port = If(args.Length > 0, CInt(args(0)), 1433)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}, logging to {LogFile}")
        Do
            Dim client = listener.AcceptTcpClient()
            Call New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}.Start()
        Loop
    End Sub

    ' Answers one connection's requests until the client closes it.
    Private Sub Serve(client As TcpClient)
        Using client
            Dim s = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message = ReadMessage(s, type)
                    If message Is Nothing Then Exit Do
                    Select Case type
                        Case &H12 ' PRELOGIN
                            Send(s, PreloginReply())
                        Case &H10 ' LOGIN7
                            Send(s, LoginReply())
                        Case &H3 ' RPC: sp_executesql, a command with parameters; RETURNSTATUS 0, DONEPROC
                            LogRpc(message)
                            Send(s, New Byte() {&H79, 0, 0, 0, 0}.Concat(Done(&HFE, 1)).ToArray())
                        Case &H1 ' SQL batch
                            Using r = Reader(message)
                                Write(Encoding.Unicode.GetString(r.ReadBytes(message.Length)), New JObject)
                            End Using
                            Send(s, Done(&HFD, 1))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' One request: its packets' data up to the one marked end of message; Nothing when the client has closed.
    Private Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim data As New MemoryStream
        Do
            Dim header = ReadExactly(s, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            data.Write(ReadExactly(s, header(2) * 256 + header(3) - 8), 0, header(2) * 256 + header(3) - 8)
            If (header(1) And 1) = 1 Then Return data.ToArray()
        Loop
    End Function

    Private Function ReadExactly(s As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done = 0
        Do While done < count
            Dim n = s.Read(buffer, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        Loop
        Return buffer
    End Function

    ' A reply: one tabular-result packet, marked end of message.
    Private Sub Send(s As Stream, data() As Byte)
        Dim length = data.Length + 8
        s.Write({4, 1, CByte(length \ 256), CByte(length Mod 256), 0, 0, 1, 0}, 0, 8)
        s.Write(data, 0, data.Length)
    End Sub

    ' VERSION 15.0.2000 and ENCRYPTION "not supported", so that the client stays in plain text.
    Private Function PreloginReply() As Byte()
        Return {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2}
    End Function

    ' ENVCHANGE packet size 4096 and default collation (SQL_Latin1_General_CP1_CI_AS), LOGINACK for TDS 7.4, DONE.
    Private Function LoginReply() As Byte()
        Dim m As New MemoryStream
        Using w As New BinaryWriter(m)
            w.Write(Token(&HE3, New Byte() {4}.Concat(BVarchar("4096")).Concat(BVarchar("4096")).ToArray()))
            w.Write(Token(&HE3, {7, 5, 9, 4, &HD0, 0, &H34, 0}))
            w.Write(Token(&HAD, New Byte() {1, &H74, 0, 0, 4}.Concat(BVarchar("Microsoft SQL Server")).Concat(New Byte() {15, 0, 7, &HD0}).ToArray()))
            w.Write(Done(&HFD, 0))
        End Using
        Return m.ToArray()
    End Function

    Private Function Token(type As Byte, body() As Byte) As Byte()
        Return {type, CByte(body.Length Mod 256), CByte(body.Length \ 256)}.Concat(body).ToArray()
    End Function

    Private Function BVarchar(text As String) As Byte()
        Return {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
    End Function

    ' DONE or DONEPROC, with the DONE_COUNT status when count is given.
    Private Function Done(type As Byte, count As Long) As Byte()
        Return New Byte() {type, If(count > 0, &H10, 0), 0, 0, 0}.Concat(BitConverter.GetBytes(count)).ToArray()
    End Function

    ' A request's reader, past its ALL_HEADERS.
    Private Function Reader(message() As Byte) As BinaryReader
        Dim r As New BinaryReader(New MemoryStream(message))
        r.ReadBytes(r.ReadInt32() - 4)
        Return r
    End Function

    ' sp_executesql's parameters: the statement, the declarations, then the values (NVARCHAR, as the program sends them).
    Private Sub LogRpc(message() As Byte)
        Using r = Reader(message)
            Dim nameLength = r.ReadUInt16()
            If nameLength = &HFFFF Then r.ReadUInt16() Else r.ReadBytes(nameLength * 2)
            r.ReadUInt16()
            Dim values As New List(Of KeyValuePair(Of String, String))
            Do While r.BaseStream.Position < r.BaseStream.Length
                Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                r.ReadByte()
                If r.ReadByte() <> &HE7 Then Exit Do
                Dim maxLength = r.ReadUInt16()
                r.ReadBytes(5)
                values.Add(New KeyValuePair(Of String, String)(name, If(maxLength = &HFFFF, ReadPlp(r), ReadNVarchar(r))))
            Loop
            Dim parameters As New JObject
            For Each p In values.Skip(2)
                parameters(p.Key) = p.Value
            Next
            Write(values(0).Value, parameters)
        End Using
    End Sub

    Private Function ReadNVarchar(r As BinaryReader) As String
        Dim length = r.ReadUInt16()
        Return If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(length)))
    End Function

    ' nvarchar(max): a total length (all ones for NULL), then chunks up to one of length 0.
    Private Function ReadPlp(r As BinaryReader) As String
        If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim data As New MemoryStream
        Do
            Dim chunk = r.ReadUInt32()
            If chunk = 0 Then Return Encoding.Unicode.GetString(data.ToArray())
            data.Write(r.ReadBytes(CInt(chunk)), 0, CInt(chunk))
        Loop
    End Function

    Private Sub Write(statement As String, parameters As JObject)
        Dim entry As New JObject From {{"time", Now.ToString("yyyy-MM-dd HH:mm:ss")}, {"statement", statement}, {"parameters", parameters}}
        SyncLock LogLock
            File.AppendAllText(LogFile, entry.ToString(Newtonsoft.Json.Formatting.None) & vbLf)
        End SyncLock
        Console.WriteLine(entry.ToString(Newtonsoft.Json.Formatting.None))
    End Sub

End Module
