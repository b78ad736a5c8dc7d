' Stand-in for the national health-insurance eligibility service that mileRio's library asks
' (lib/pelnodexModCommon/modCommon.vb: AskNhis for QualifySeek, GongsangSeek and JagyokSeek).
' GET /qualify, /gongsang, /jagyok with jumin and name; plain-text answers from people.txt beside the exe.
Module Program

    Sub Main(args() As String)
        Dim port = If(args.Length > 0, CInt(args(0)), 18090)
        Dim listener As New HttpListener
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"NHIS stand-in listening on http://127.0.0.1:{port}/ with {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "people.txt")}")
        Do
            Dim ctx = listener.GetContext()
            Dim raw = ctx.Request.RawUrl
            Dim q = ParseQuery(If(raw.Contains("?"), raw.Substring(raw.IndexOf("?"c) + 1), ""))
            Dim status = 200
            Dim answer = ""
            ' people.txt is read again on every request, so it can be edited while the service runs.
            Dim person = FindPerson(Replace(Arg(q, "jumin"), "-", ""), Arg(q, "name").Trim())
            Select Case If(ctx.Request.HttpMethod = "GET", ctx.Request.Url.AbsolutePath, "")
                Case "/qualify"
                    answer = If(person Is Nothing, "0", person(2))
                Case "/gongsang"
                    answer = If(person Is Nothing, "", person(3))
                Case "/jagyok"
                    answer = If(person Is Nothing, "", $"{person(4)}/{person(5)}/{person(6)}/{person(7)}")
                Case Else
                    status = 404
            End Select
            Console.WriteLine($"{Now:yyyy-MM-dd HH:mm:ss} {ctx.Request.HttpMethod} {ctx.Request.Url.AbsolutePath} " &
                              $"jumin={Arg(q, "jumin")} name={Arg(q, "name")} -> {status} ""{answer}""")
            Dim bytes = New UTF8Encoding(False).GetBytes(answer)
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "text/plain; charset=utf-8"
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub

    ' The row (jumin|name|qualify|gongsang|yuhyung|saupkiho|sisulkiho|jongbl) whose jumin and name both match, or Nothing.
    Private Function FindPerson(jumin As String, name As String) As String()
        For Each line In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "people.txt"), Encoding.UTF8)
            If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
            Dim f = line.TrimEnd(vbCr).Split("|"c)
            If f.Length >= 8 AndAlso f(0) = jumin AndAlso f(1) = name AndAlso jumin <> "" Then Return f
        Next
        Return Nothing
    End Function

    ' "a=1&b=%ED%99%8D" -> {a: "1", b: "홍"} (UTF-8, URL-escaped).
    Private Function ParseQuery(query As String) As Dictionary(Of String, String)
        Dim q As New Dictionary(Of String, String)
        For Each pair In query.Split("&"c)
            If pair = "" Then Continue For
            Dim i = pair.IndexOf("="c)
            Dim key = If(i < 0, pair, pair.Substring(0, i))
            Dim value = If(i < 0, "", pair.Substring(i + 1))
            q(Uri.UnescapeDataString(key.Replace("+", " "))) = Uri.UnescapeDataString(value.Replace("+", " "))
        Next
        Return q
    End Function

    Private Function Arg(q As Dictionary(Of String, String), key As String) As String
        Return If(q.ContainsKey(key), q(key), "")
    End Function

End Module
