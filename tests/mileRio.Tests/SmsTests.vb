''' <summary>Interim-bill SMS (MHMidSunapSMSsend) through the click port.</summary>
<Collection("Program")>
Public Class SmsTests

    Public Sub New()
        ' Each test starts from a reloaded database, so SMS rows and flags from another test do
        ' not carry over.
        Db.Reload()
    End Sub

    Public Shared Function BillMessage(auto As String, chart As String, name As String, amount As String, period As String, phone As String) As Object
        ' The bill's snb_auto goes out both as LinkArgs and as Auto. SunapGubun 3 and the clinic
        ' number are fixed.
        Return New With {.TITLE = "MHMidSunapSMSsend", .Chart = chart, .Suname = name, .YoyangNo = "12345678", .LinkArgs = auto, .SunapGubun = "3",
                         .DeptCode = "내과", .DrName = "이내과", .MisuGigan = period, .SunapKumak = amount, .QRurl = "", .HPnums = phone, .Auto = auto}
    End Function

    ''' <summary>Where the SMS agent's SQL Server stand-in logs each statement, one JSON line each.</summary>
    Private Shared ReadOnly AgentLog As String = Path.Combine(ProgramFixture.Root, "stubs", "SmsAgentSql", "bin", "Debug", "net48", "statements.log")

    Private Shared Sub SendBill(auto As String, chart As String, name As String, amount As String, period As String, phone As String)
        ' Waits at most 3 s for a desk reply, then polls up to 100 times, 200 ms apart, until the
        ' chart's brsmslist row has sms_center Y. If that never happens, the loop ends quietly and
        ' the asserts fail.
        ProgramFixture.Desk(BillMessage(auto, chart, name, amount, period, phone), 3000)
        For i = 1 To 100
            If Db.Scalar("SELECT sms_center FROM brsmslist WHERE sms_chart = @p0", chart) = "Y" Then Exit For
            Threading.Thread.Sleep(200)
        Next
    End Sub

    ''' <summary>The agent's statements that start with the given text, by their @phone.</summary>
    Private Shared Function AgentStatements(start As String) As ILookup(Of String, JObject)
        ' Parses each log line as JSON, keeps statements whose trimmed text starts with start, and
        ' groups them by the @phone parameter, which holds the number without dashes.
        Return File.ReadAllLines(AgentLog).Select(Function(l) JObject.Parse(l)).
            Where(Function(e) CStr(e("statement")).Trim().StartsWith(start)).ToLookup(Function(e) CStr(e("parameters")("@phone")))
    End Function

    <Fact>
    Public Sub BillMessagesGoToTheSmsTablesWithTheClinicsDataAndCount()
        ' The log is removed first so only this test's statements are read.
        File.Delete(AgentLog)
        ' A short message already waiting (reserved: sms_reserve 2) goes out in the pass of the first bill.
        Db.Exec("INSERT INTO brsmslist (sms_saup, sms_sendymd, sms_reserve, sms_chart, sms_name, sms_hptel, sms_dup, sms_msg, sms_sender, sms_sendtel, sms_click, sms_center)
                 VALUES ('01', '20261216093000', '2', '00000001', '홍길동', '010-1111-2222', 1, '내일 오전 9시 30분 예약입니다.', '샘플내과의원', '02-123-4567', 'N', 'N')")
        SendBill("1", "00000003", "박철수", "150000", "261201~261210", "010-5555-6666")
        ' The waiting row is marked as clicked and sent to the center by the pass of the first
        ' bill.
        Assert.Equal({"Y", "Y"}, Db.Values("SELECT sms_click, sms_center FROM brsmslist WHERE sms_chart = '00000001'"))
        ' The reserved short message goes to SC_TRAN under its dashless phone number. Its 14-digit
        ' sms_sendymd comes out as a date-time with separators, its callback loses its dashes,
        ' etc1 is Y and etc2 is the recipient's name.
        Dim waiting = AgentStatements("INSERT INTO SC_TRAN")("01011112222").Single()("parameters")
        Assert.Equal({"2026-12-16 09:30:00", "MHKEY", "021234567", "내일 오전 9시 30분 예약입니다.", "Y", "홍길동"},
                     {"@senddate", "@id", "@callback", "@msg", "@etc1", "@etc2"}.Select(Function(k) CStr(waiting(k))))
        SendBill("2", "00000004", "최민수", "80000", "261101~261120", "010-7777-8888")

        ' Bill messages go to MMS_MSG rather than SC_TRAN.
        Dim mms = AgentStatements("INSERT INTO MMS_MSG")
        ' Each entry gives snb_auto, chart, amount as formatted in the message, period, phone and
        ' name, in that order.
        For Each bill In New String()() {New String() {"1", "00000003", "150,000", "261201~261210", "010-5555-6666", "박철수"}, New String() {"2", "00000004", "80,000", "261101~261120", "010-7777-8888", "최민수"}}
            Dim local = Db.Values("SELECT sms_hptel, sms_click, sms_center, sms_msg FROM brsmslist WHERE sms_chart = @p0", bill(1))
            Assert.Equal({bill(4), "Y", "Y"}, local.Take(3))
            Assert.Contains("건강하세요~ 샘플내과의원입니다.", local(3))
            Assert.Contains($"▶정산금액 : {bill(2)} 원", local(3))
            Assert.Contains($"▶정산기간 : {bill(3)}", local(3))
            Assert.Contains("▶진료과 및 의사 : 내과 이내과", local(3))
            ' Only the form of the payment link is checked: a path under /m/ ending in word
            ' characters.
            Assert.Matches("▶온라인 결제 바로가기 : http://127.0.0.1:18080/m/\w+", local(3))
            Dim central = Db.Values("SELECT sms_saupno, sms_daepyo, sms_sangho, sms_yoyangno, sms_sender, sms_sendtel, sms_hptel, sms_msg FROM cpm.smslist WHERE sms_chart = @p0", bill(1))
            ' The central copy adds the clinic's business number, representative and name, and
            ' holds the same text as the local row.
            Assert.Equal({"1234567890", "김원장", "샘플내과의원", "12345678", "샘플내과의원", "02-123-4567", bill(4), local(3)}, central)
            ' A bill's snb_etc3 becomes 1 once its message is sent.
            Assert.Equal("1", CStr(Db.Scalar("SELECT snb_etc3 FROM snbatch WHERE snb_auto = @p0", bill(0))))
            Dim agent = mms(Replace(bill(4), "-", "")).Single()("parameters")
            ' Bill messages carry etc1 N, while the reserved short message above carries Y.
            Assert.Equal({"021234567", local(3), "MHKEY", "N", bill(5)}, {"@callback", "@msg", "@id", "@etc1", "@etc2"}.Select(Function(k) CStr(agent(k))))
        Next
    End Sub

    <Fact>
    Public Sub ARowTheCentralServerRefusesIsSentWithTheNextSms()
        ' With the central table renamed away, the central write for the first bill cannot
        ' succeed.
        Db.Exec("RENAME TABLE cpm.smslist TO cpm.smslist_away")
        ProgramFixture.Desk(BillMessage("1", "00000003", "박철수", "150000", "261201~261210", "010-5555-6666"), 3000)
        ' Waits until bill 1 is marked (snb_etc3 1), which happens even though the central write
        ' failed.
        For i = 1 To 100
            If CStr(Db.Scalar("SELECT snb_etc3 FROM snbatch WHERE snb_auto = 1")) = "1" Then Exit For
            Threading.Thread.Sleep(200)
        Next
        ' The local row stays unclicked and unsent to the center.
        Assert.Equal({"N", "N"}, Db.Values("SELECT sms_click, sms_center FROM brsmslist WHERE sms_chart = '00000003'"))

        Db.Exec("RENAME TABLE cpm.smslist_away TO cpm.smslist")
        SendBill("2", "00000004", "최민수", "80000", "261101~261120", "010-7777-8888")
        ' After the table is restored, the next bill's pass also carries the earlier row: it turns
        ' Y Y, and exactly one central row exists for its chart.
        Assert.Equal({"Y", "Y"}, Db.Values("SELECT sms_click, sms_center FROM brsmslist WHERE sms_chart = '00000003'"))
        Assert.Equal("1", CStr(Db.Scalar("SELECT COUNT(*) FROM cpm.smslist WHERE sms_chart = '00000003'")))
    End Sub

End Class

''' <summary>The program started with an SMS account setting (Setup222) that has no comma.</summary>
Public Class NoSmsAccountFixture
    Inherits ProgramFixture

    Protected Overrides Sub Prepare()
        ' Prepare runs after the reload and before the program starts, so the program reads this
        ' value at its start.
        Db.Exec("UPDATE wssetup SET ws_value = 'smsid' WHERE ws_key = 'Setup222'")
    End Sub
End Class

<CollectionDefinition("No SMS account")>
Public Class NoSmsAccountCollection
    Implements ICollectionFixture(Of NoSmsAccountFixture)
End Class

<Collection("No SMS account")>
Public Class NoSmsAccountTests

    <Fact>
    Public Sub SmsAccountWithoutCommaStopsWithTheCodesMessageAndSendsNothing()
        ' Desk runs on a worker thread because the program shows a message box that must be closed
        ' here. Wait then returns after the reply or the 3 s timeout.
        Dim send = Threading.Tasks.Task.Run(Sub() ProgramFixture.Desk(SmsTests.BillMessage("1", "00000003", "박철수", "150000", "261201~261210", "010-5555-6666"), 3000))
        Assert.True(ProgramFixture.CloseMessageBox())
        send.Wait()
        ' The bill's local row stays N N, and nothing reaches the central table.
        Assert.Equal({"N", "N"}, Db.Values("SELECT sms_click, sms_center FROM brsmslist WHERE sms_chart = '00000003'"))
        Assert.Equal("0", CStr(Db.Scalar("SELECT COUNT(*) FROM cpm.smslist")))
    End Sub

End Class
