Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class Server

    ''' <summary>
    ''' The fields of each gateway operation, in the order they follow "CMD" on the line.
    ''' </summary>
    Private Shared ReadOnly GatewayFields As New Dictionary(Of String, String()) From {
        {"JupsuRequest", {"Chart", "Jinryo"}},
        {"JupsuCancelRequest", {"Chart", "Jinchal"}},
        {"DoctorJin1search", {"code"}},
        {"JinryoCloseChk", {"code", "Ymd"}},
        {"YkAutoSeek", {"Chart", "Ymd", "Time"}},
        {"SNsearch", {"Chart", "SSymd", "EEymd"}},
        {"SNAllsearch", {"Chart", "SSymd", "EEymd"}},
        {"SnMidsearch", {"Chart", "SSymd", "EEymd"}},
        {"SDsearch", {"Chart", "Symd", "Eymd"}},
        {"SnBsearch", {"Chart", "Symd", "Eymd"}},
        {"snbSearchAll", {"Chart"}},
        {"snbSearchDetail", {"Chart", "snbAuto"}},
        {"SDsearchDetail", {"Chart", "sdYmd", "sdTime", "jinchal", "sunapkumak"}},
        {"PaymentInfoConfirm", {"Chart", "PAY_ID", "TrtYmd", "DeptCD", "PayAmt"}},
        {"PaymentMidSunapConfirm", {"Chart", "PAY_ID", "TrtYmd", "DeptCD", "PayAmt"}},
        {"PaymentMSAllConf", {"Chart", "payAmt"}},
        {"paymentChartAdd", {"halbu", "snbAuto", "sunapkumak", "Retcd", "AprvNo", "AprvYmd", "AprvTime", "AprvAmt", "AcquireCD", "Vanretmsg", "DcAmt", "PayID"}},
        {"ReceiptDetail", {"Chart", "Ymd", "SnAuto"}},
        {"Prescription", {"Saup", "Chart", "Ymd"}},
        {"Certificate", {"Chart"}}}

    ''' <summary>
    ''' Answers one request line of the Medihome gateway: {"RESULT":"OK","CMD":…,"DATA":…} and the
    ''' end marker, or the ErrorData reply for an unknown operation or a failure.
    ''' </summary>
    Friend Function Handler_ReadData_MH(listenData As String) As String
        ' reply stays empty until the success line is built, so on any failure it is still empty
        ' when it reaches ErrorData.
        Dim reply As String = ""
        Try
            ' The line is parsed here only to read CMD, which chooses the field list below. A line
            ' with no CMD property throws on ToString and goes to the Catch.
            Dim cmd As String = JObject.Parse(listenData)("CMD").ToString()
            ' The fields are CMD followed by that operation's names from GatewayFields. A CMD that
            ' is not a key there throws KeyNotFoundException, so an unknown operation never
            ' reaches the Select. Only the first row of the result is used.
            Dim r As DataRow = JsonLineRead(listenData, {"CMD"}.Concat(GatewayFields(cmd)).ToArray(), 1).Rows(0)
            Dim data As Object
            Dim n As Integer
            ' Every key of GatewayFields has a Case here, so data is always assigned before
            ' serialization.
            Select Case cmd
                Case "JupsuRequest"
                    data = JupsuRequest(r("Chart"), r("Jinryo"))
                Case "JupsuCancelRequest"
                    data = JupsuCancelRequest(r("Chart"), r("Jinchal"))
                Case "DoctorJin1search"
                    Dim DrNM() As String = {}, DrCode() As String = {}
                    DoctorJin1search(r("code"), DrNM, DrCode)
                    ' The two arrays are paired by index into {DrNM, DrCode} objects, so DrCode
                    ' needs at least as many entries as DrNM. The Select is lazy and runs when the
                    ' reply is serialized.
                    data = DrNM.Select(Function(nm, i) New With {.DrNM = nm, .DrCode = DrCode(i)})
                Case "JinryoCloseChk"
                    data = JinryoCloseChk(r("code"), r("Ymd"))
                Case "YkAutoSeek"
                    data = YkAutoSeek(r("Chart"), r("Ymd"), r("Time"))
                Case "SNsearch", "SNAllsearch", "SnMidsearch"
                    ' The method of the same name as cmd is called by late binding with the three
                    ' values. Its Integer result is the number of leading SnRecords entries to
                    ' send; for example, 3 sends entries 0 to 2.
                    n = CallByName(Me, cmd, CallType.Method, r("Chart"), r("SSymd"), r("EEymd"))
                    data = If(n = 0, New Object() {}, CObj(SnRecords.Take(n)))
                Case "SDsearch", "SnBsearch"
                    ' This works the same way as the SN group, but it uses SdRecords and the
                    ' Symd/Eymd fields.
                    n = CallByName(Me, cmd, CallType.Method, r("Chart"), r("Symd"), r("Eymd"))
                    data = If(n = 0, New Object() {}, CObj(SdRecords.Take(n)))
                Case "snbSearchAll"
                    ' DATA is the SnbRecord when the search returns True, and the JSON value false
                    ' otherwise.
                    data = If(snbSearchAll(r("Chart")), CObj(SnbRecord), False)
                Case "snbSearchDetail"
                    data = If(snbSearchDetail(r("Chart"), r("snbAuto")), CObj(SnbRecord), False)
                Case "SDsearchDetail"
                    ' Only the first SdRecords entry is sent.
                    data = If(SDsearchDetail(r("Chart"), r("sdYmd"), r("sdTime"), r("jinchal"), r("sunapkumak")), CObj(SdRecords(0)), False)
                Case "PaymentInfoConfirm", "PaymentMidSunapConfirm"
                    ' Whatever value the confirm method returns is sent as DATA as it is.
                    data = CallByName(Me, cmd, CallType.Method, r("Chart"), r("PAY_ID"), r("TrtYmd"), r("DeptCD"), r("PayAmt"))
                Case "PaymentMSAllConf"
                    data = PaymentMSAllConf(r("Chart"), r("payAmt"))
                Case "paymentChartAdd"
                    ' AndAlso means paymentChartAdd runs only after scRInput accepts the batch
                    ' key. Otherwise DATA is false and nothing is paid.
                    data = scRInput(r("snbAuto")) AndAlso paymentChartAdd(r("halbu"), r("snbAuto"), r("sunapkumak"), r("Retcd"), r("AprvNo"), r("AprvYmd"), r("AprvTime"),
                                                                           r("AprvAmt"), r("AcquireCD"), r("Vanretmsg"), r("DcAmt"), r("PayID"))
                Case "ReceiptDetail"
                    data = ReceiptDetail(r("Chart"), r("Ymd"), r("SnAuto"))
                Case "Prescription"
                    ' The table is jr followed by the numeric value of Ymd's first six characters.
                    ' Val stops at the first non-digit, so a blank Ymd gives jr0. The database is
                    ' JinryoDir joined with Saup, and the row filters go as @p0 to @p2.
                    Dim jr = ParamSelect(WSREC.JinryoDir & r("Saup"), $" SELECT * FROM jr{CInt(Val(Strings.Left(r("Ymd"), 6)))} WHERE jr_saup = @p0 AND jr_chart = @p1 AND jr_ymd = @p2 ORDER BY jr_auto ", r("Saup"), r("Chart"), r("Ymd"))
                    ' ToList runs the lambda now, so the shared SnHistory4 field is rewritten for
                    ' each row and ends holding the last one.
                    data = jr.Rows.Cast(Of DataRow).Select(Function(row)
                                                               SnHistory4 = Hsn4ReadFromDR(row)
                                                               Return SnHistory4
                                                           End Function).ToList()
                Case "Certificate"
                    ' The three cl columns also appear under the aliases dxCD, dxNM and Opinion.
                    ' Rows come out by cl_balhang, then cl_auto.
                    Dim cl = ParamSelect(WSREC.DBDir, " SELECT cl.*, cl_dxcd AS dxCD, cl_dxnm AS dxNM, cl_opinion AS Opinion FROM cl WHERE cl_chart = @p0 ORDER BY cl_balhang, cl_auto ", r("Chart"))
                    data = cl.Rows.Cast(Of DataRow).Select(Function(row)
                                                               SnHistory5 = Hsn5ReadFromDr(row)
                                                               Return SnHistory5
                                                           End Function).ToList()
            End Select
            ' Any lazy Take or Select in data is enumerated here. The end marker follows the JSON
            ' with no separator.
            reply = JsonConvert.SerializeObject(New With {.RESULT = "OK", .CMD = cmd, .DATA = data}) & "<_HWN_HWA_DATA_EOF_>"
        Catch ex As Exception
            ' Every exception type lands here, including a bad CMD and database errors.
            ErrorData(reply)
        End Try
        Return reply
    End Function

    ''' <summary>
    ''' One receipt of its year table (Ymd's year): the receipt, its amounts by marked item and its
    ''' lines; False when there is no such receipt.
    ''' </summary>
    Private Function ReceiptDetail(Chart As String, Ymd As String, SnAuto As String) As Object
        ' Ymd's first four characters pick the year of the sn, st and sl tables. A blank Ymd gives
        ' 0.
        Dim year = CInt(Val(Strings.Left(Ymd, 4)))
        ' Both the receipt key and the chart must match, so a key that belongs to another chart
        ' finds no row.
        Dim sn = ParamSelect(WSREC.DBDir, $" SELECT * FROM sn{year} a, st{year} b WHERE b.st_snauto = a.sn_auto AND a.sn_auto = @p0 AND a.sn_chart = @p1 ", SnAuto, Chart)
        ' The boxed Boolean serializes as the JSON value false.
        If sn.Rows.Count = 0 Then Return False
        SnHistory1 = HsnReadFromDR(sn.Rows(0), 1)
        Dim marked As String = "", count As Integer
        SnHistory2 = Hsn2ReadFromDR(sn.Rows(0), marked, count)
        Dim items As New List(Of Object)
        ' Empty pieces are dropped because runs of spaces would otherwise yield blank codes. For
        ' example, "a  b " gives a and b.
        For Each code In Split(Trim(marked), " ").Where(Function(c) c <> "")
            Dim CodeNM = "", OwnAmt = "", InsurerAmt = "", AllOwnAmt = "", SpcAmt = "", SpcExAmt = ""
            ' The value returned, not the raw code, becomes Code.
            Dim itemCode = Hsn2HangmokChg(code, CodeNM, OwnAmt, InsurerAmt, AllOwnAmt, SpcAmt, SpcExAmt)
            items.Add(New With {.Code = itemCode, CodeNM, OwnAmt, InsurerAmt, AllOwnAmt, SpcAmt, SpcExAmt})
        Next
        Dim lines As New List(Of HistorySN3)
        ' Lines come out in sl_seq order, which youngsuCall numbers from 1.
        For Each row As DataRow In ParamSelect(WSREC.DBDir, $" SELECT * FROM sl{year} WHERE sl_snauto = @p0 ORDER BY sl_seq ", SnAuto).Rows
            SnHistory3 = Hsn3ReadFromDR(row)
            lines.Add(SnHistory3)
        Next
        Return New With {.SN = SnHistory1, .SN2 = items, .SN3 = lines}
    End Function

    Private Sub OnReceiveMessageWithSocket(client As Net.Sockets.Socket, message As String)
        ClientReceive(client, message)
    End Sub

    ''' <summary>A SELECT on db whose values @p0, @p1, … are passed as parameters.</summary>
    Private Function ParamSelect(db As String, sql As String, ParamArray values() As Object) As DataTable
        ' ChangeDatabase changes the default database of the shared connection, and it stays
        ' changed for any later command on myCon.
        myCon.ChangeDatabase(db)
        Dim dt As New DataTable
        Using da As New MySqlDataAdapter(ParamCommand(Nothing, sql, values))
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Private Function ParamCommand(tr As MySqlTransaction, sql As String, values() As Object) As MySqlCommand
        Dim cmd As New MySqlCommand(sql, myCon, tr)
        ' Parameters are named by position, @p0, @p1 and so on, so the SQL must use these names in
        ' the order of values. A Nothing value is sent as an empty string.
        For i = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, If(values(i), ""))
        Next
        Return cmd
    End Function

End Class
