' Stand-in for the Medihome mobile service that mileRio's client class clsMedihome (src/clsMedihome.vb) calls:
' POST <path> with a JSON body, answered with a JSON object. State lives in memory; GET /state shows it all.
Module Program

    Private Port As Integer = 18080
    Private TrNo As Integer = 0

    ' join: YOYANGNO -> {YN, RY}; agree: YOYANGNO -> CHART -> {AGREE_YN, AGREE_DT};
    ' url: token -> what it was issued for; notify: every notice with its SEND_YN; cancel: PayID -> request and answer.
    Private ReadOnly State As New JObject From {
        {"join", New JObject}, {"agree", New JObject}, {"url", New JObject}, {"notify", New JArray}, {"cancel", New JObject}}

    Sub Main(args() As String)
        If args.Length > 0 Then Port = CInt(args(0))
        Dim listener As New HttpListener
        listener.Prefixes.Add($"http://127.0.0.1:{Port}/")
        listener.Start()
        Console.WriteLine($"Medihome stand-in listening on http://127.0.0.1:{Port}/")
        Do
            Dim ctx = listener.GetContext()
            Dim method = ctx.Request.HttpMethod
            Dim path = ctx.Request.Url.AbsolutePath
            Dim body As String
            Using r As New StreamReader(ctx.Request.InputStream, New UTF8Encoding(False))
                body = r.ReadToEnd()
            End Using
            Dim status = 200
            Dim contentType = "application/json; charset=utf-8"
            Dim answer As String
            Try
                answer = Handle(method, path, body, status, contentType)
            Catch ex As Exception
                status = 500
                answer = New JObject From {{"RESULT", "FAIL"}, {"RESULT_MSG", ex.Message}}.ToString(Newtonsoft.Json.Formatting.None)
            End Try
            Console.WriteLine($"{Now:yyyy-MM-dd HH:mm:ss} {method} {path} {body.Replace(vbCr, "").Replace(vbLf, "")} -> {status}")
            Dim bytes = New UTF8Encoding(False).GetBytes(answer)
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = contentType
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Function Handle(method As String, path As String, body As String, ByRef status As Integer, ByRef contentType As String) As String
        If method = "GET" AndAlso path = "/state" Then Return State.ToString()

        If method = "GET" AndAlso path.StartsWith("/m/") Then
            contentType = "text/plain; charset=utf-8"
            Dim issued = State("url")(path.Substring(3))
            If issued Is Nothing Then
                status = 404
                Return "Unknown link." & vbLf
            End If
            Return $"Medihome (stand-in){vbLf}Clinic: {S(issued, "YOYANGNO")}{vbLf}Chart: {S(issued, "CHART")}{vbLf}" &
                   $"Link arguments: {S(issued, "LINK_ARGS")}{vbLf}Payment kind: {S(issued, "SUNAP_GUBUN")}{vbLf}Issued: {S(issued, "ISSUED")}{vbLf}"
        End If

        Dim known = {"/join", "/join/set", "/agree/get", "/agree/set", "/url", "/notify", "/card/cancel"}
        If method <> "POST" OrElse Array.IndexOf(known, path) < 0 Then
            status = 404
            Return Fail("")
        End If

        Dim req As JObject
        Try
            req = JObject.Parse(If(body.Trim() = "", "{}", body))
        Catch ex As Newtonsoft.Json.JsonException
            status = 400
            Return Fail("The body is not a JSON object.")
        End Try

        Dim yoyangNo = S(req, "YOYANGNO"), chart = S(req, "CHART")
        Select Case path
            Case "/join"
                Dim j = State("join")(yoyangNo)
                Return New JObject From {{"YN", If(j Is Nothing, "N", j("YN"))}, {"RY", If(j Is Nothing, "N", j("RY"))}}.ToString()

            Case "/join/set"
                State("join")(yoyangNo) = New JObject From {{"YN", YesNo(S(req, "YN"))}, {"RY", YesNo(S(req, "RY"))}}
                Return Ok()

            Case "/agree/get"
                Dim a = Consent(yoyangNo, chart)
                If a Is Nothing Then Return New JObject From {{"AGREE_YN", "N"}, {"AGREE_DT", ""}}.ToString()
                Return a.ToString()

            Case "/agree/set"
                If State("agree")(yoyangNo) Is Nothing Then State("agree")(yoyangNo) = New JObject
                State("agree")(yoyangNo)(chart) = New JObject From {{"AGREE_YN", YesNo(S(req, "AGREE_YN"))}, {"AGREE_DT", Stamp("yyyyMMdd")}}
                Return Ok()

            Case "/url"
                Dim token = Guid.NewGuid().ToString("N").Substring(0, 16)
                Dim url = $"http://127.0.0.1:{Port}/m/{token}"
                Dim issued = CType(req.DeepClone(), JObject)
                issued("ISSUED") = Stamp("yyyyMMddHHmmss")
                issued("URL") = url
                State("url")(token) = issued
                Return New JObject From {{"URL", url}}.ToString()

            Case "/notify"
                Dim a = Consent(yoyangNo, chart)
                Dim sendYN = If(a IsNot Nothing AndAlso S(a, "AGREE_YN") = "Y", "Y", "N")
                Dim notice = CType(req.DeepClone(), JObject)
                notice("SEND_YN") = sendYN
                notice("RECEIVED") = Stamp("yyyyMMddHHmmss")
                CType(State("notify"), JArray).Add(notice)
                Return New JObject From {{"RESULT", "OK"}, {"SEND_YN", sendYN}}.ToString()

            Case "/card/cancel"
                Dim payId = S(req, "PayID")
                Dim parts = payId.Split("/"c)
                If parts.Length <> 3 OrElse Array.IndexOf(parts, "") >= 0 Then Return Fail($"PayID '{payId}' is not chart/ymd/customer.")
                If State("cancel")(payId) IsNot Nothing Then Return Fail($"PayID '{payId}' is already cancelled.")
                TrNo += 1
                Dim answer As New JObject From {
                    {"RESULT", "OK"}, {"CANCEL_DT", Stamp("yyyyMMdd")}, {"TR_NO", TrNo}, {"PLAN", "00"},
                    {"CHART", parts(0)}, {"YMD", parts(1)}, {"CUSTOMER", parts(2)}, {"RESULT_MSG", "정상취소"},
                    {"SN_CODE", S(req, "snAuto")}, {"TIME", Stamp("HHmmss")}}
                State("cancel")(payId) = New JObject From {{"REQUEST", req}, {"ANSWER", answer}}
                Return answer.ToString()
        End Select
        Return Fail("")
    End Function

    ' The text of a field; "" when it is missing or null.
    Private Function S(o As JToken, name As String) As String
        Dim v = o(name)
        If v Is Nothing OrElse v.Type = JTokenType.Null Then Return ""
        Return v.ToString()
    End Function

    Private Function Consent(yoyangNo As String, chart As String) As JToken
        Dim clinic = State("agree")(yoyangNo)
        Return If(clinic Is Nothing, Nothing, clinic(chart))
    End Function

    Private Function YesNo(value As String) As String
        Return If(value.Trim().ToUpperInvariant() = "Y", "Y", "N")
    End Function

    Private Function Stamp(format As String) As String
        Return Now.ToString(format, Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function Ok() As String
        Return New JObject From {{"RESULT", "OK"}}.ToString()
    End Function

    Private Function Fail(message As String) As String
        Dim o As New JObject From {{"RESULT", "FAIL"}}
        If message <> "" Then o("RESULT_MSG") = message
        Return o.ToString()
    End Function

End Module
