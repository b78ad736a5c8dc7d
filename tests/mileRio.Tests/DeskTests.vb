''' <summary>The reception desks' messages through the click port, and the URL queue.</summary>
<Collection("Program")>
Public Class DeskTests

    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so every test starts from the reloaded sample and
    ''' these two consents. The stub's /agree/set overwrites the chart's entry, which resets a
    ''' consent another test changed. The stub's url and notify state are never cleared, though, so
    ''' tests compare counts before and after.
    ''' </summary>
    Public Sub New()
        Db.Reload()
        Consent("00000001", "Y")
        Consent("00000002", "N")
    End Sub

    ''' <summary>
    ''' The stub stores AGREE_YN as "Y" only for "Y" (after trimming and upper-casing); any other
    ''' value becomes "N".
    ''' </summary>
    Private Shared Sub Consent(chart As String, yn As String)
        ProgramFixture.Service("agree/set", New With {.YOYANGNO = "12345678", .CHART = chart, .AGREE_YN = yn})
    End Sub

    ''' <summary>
    ''' Counts the stub's issued tokens whose request carried this CHART, across the whole run of
    ''' the stub process.
    ''' </summary>
    Private Shared Function UrlsIssuedFor(chart As String) As Integer
        Return ProgramFixture.Service("state")("url").Values().Count(Function(u) CStr(u("CHART")) = chart)
    End Function

    ''' <summary>
    ''' Every notice the stub has received, in order of arrival, each carrying the SEND_YN it
    ''' answered.
    ''' </summary>
    Private Shared Function Notices() As JArray
        Return ProgramFixture.Service("state")("notify")
    End Function

    <Fact>
    Public Sub SendSMSDataAnswersWithTheUrlForConsentingPatientsOnly()
        Dim answer = JObject.Parse(ProgramFixture.Desk(New With {.TITLE = "SendSMSData", .Yoyangno = "12345678", .Chart = "00000001", .Jinchal = "01", .HPNcustom = "c"}))
        ' The clinic joined the billing-notice service only (Y/N): link HPN_0006, kind 6.
        Assert.Equal({"Y", "HPN_0006", "6", "00000001"}, {"Result", "HPNnum", "SMSgubun", "Chart"}.Select(Function(f) CStr(answer(f))))
        ' The stub names each link /m/<token> and keys its url state by that token, so the URL's
        ' last segment finds the issued request.
        Dim url = CStr(answer("URL"))
        Assert.Equal("00000001", CStr(ProgramFixture.Service("state")("url")(url.Substring(url.LastIndexOf("/") + 1))("CHART")))

        ' Chart 00000002 was set to "N" in the constructor: the desk gets an empty answer and no
        ' new link is issued.
        Dim issued = UrlsIssuedFor("00000002")
        Assert.Equal("", ProgramFixture.Desk(New With {.TITLE = "SendSMSData", .Yoyangno = "12345678", .Chart = "00000002", .Jinchal = "01", .HPNcustom = "c"}, 3000))
        Assert.Equal(issued, UrlsIssuedFor("00000002"))
    End Sub

    <Fact>
    Public Sub RequestSetSvcYNChangesTheConsentAtTheService()
        ' The constructor left this chart at "N", so reading "Y" back from the stub shows that the
        ' desk message reached /agree/set.
        ProgramFixture.Desk(New With {.TITLE = "RequestSetSvcYN", .Yoyangno = "12345678", .Chart = "00000002", .Request = "Y"}, 2000)
        Assert.Equal("Y", CStr(ProgramFixture.Service("agree/get", New With {.YOYANGNO = "12345678", .CHART = "00000002"})("AGREE_YN")))
    End Sub

    <Fact>
    Public Sub NoticesReachTheServiceOnceAndTheirAnswerIsRecorded()
        ' This is the baseline, because earlier tests' notices stay in the stub.
        Dim sent = Notices().Count
        Dim notification = New With {.TITLE = "SendNotification", .Gubun = "1", .Chart = "00000001", .Yoyangkiho = "12345678", .LinkCode = "HPN_0001", .LinkArgs = "", .Jinchal = "01", .HPNCustom = ""}
        ProgramFixture.Desk(notification, 2000)
        ProgramFixture.Desk(notification, 2000)
        ' The same notice sent twice reaches the service only once.
        Assert.Equal(sent + 1, Notices().Count)
        ' The row records the "Y" that the stub answered, because chart 00000001 consents.
        Assert.Equal({"1", "00000001", "홍길동", "010-1111-2222", "01", "Y"}, Db.Values("SELECT mr_gubun, mr_chart, mr_suname, mr_hp, mr_jinchal, mr_sendyn FROM mhalimresult"))

        ' The requested kind 0 is replaced: the answer and the notice both carry kind 6 with link
        ' HPN_0006.
        Dim kakao = JObject.Parse(ProgramFixture.Desk(New With {.TITLE = "SendKakao", .Yoyangno = "12345678", .Chart = "00000001", .Jinchal = "02", .SMSgubun = "0", .HPNcustom = ""}))
        Assert.Equal("6", CStr(kakao("SMSgubun")))
        Assert.Equal({"6", "HPN_0006", "Y"}, {"GUBUN", "LINK_CODE", "SEND_YN"}.Select(Function(f) CStr(Notices().Last()(f))))
        Assert.Equal("1", CStr(Db.Scalar("SELECT COUNT(*) FROM mhalimresult WHERE mr_gubun = '6' AND mr_jinchal = '02'")))
    End Sub

    <Fact>
    Public Sub NewLoadAnswersTheClinicsJoinStatus()
        Assert.Equal("Y/N", CStr(JObject.Parse(ProgramFixture.Desk(New With {.TITLE = "NewLoad"}))("Result")))
    End Sub

    <Fact>
    Public Sub MediCardCancelMarksTheApprovalCancelledOnce()
        ' The stub splits a PayID on "/" into exactly three non-empty parts (chart/ymd/customer).
        ' The GUID makes the last part fresh, because the stub refuses a PayID it cancelled in an
        ' earlier test.
        Dim payId = $"12345678/1/{Guid.NewGuid():N}"
        Db.Exec("INSERT INTO medisunap (mh_payid, mh_chart, mh_aprvamt) VALUES (@p0, '00000003', 150000)", payId)
        Dim cancel = New With {.TITLE = "MediCardCancelRequest", .Saup = "01", .Chart = "00000003", .PayID = payId, .Kumak = "150000", .AprvNo = "A1", .Number = "1", .snAuto = "3", .AprvYmd = ProgramFixture.Today, .Ymd = ProgramFixture.Today}
        Assert.Equal("True", CStr(JObject.Parse(ProgramFixture.Desk(cancel))("RESULT")))
        Assert.Equal({"1", ProgramFixture.Today}, Db.Values("SELECT mh_aprvcancel, mh_aprvccymd FROM medisunap"))
        ' Repeating the same cancel answers "False"; the stub would also refuse the repeated
        ' PayID.
        Assert.Equal("False", CStr(JObject.Parse(ProgramFixture.Desk(cancel))("RESULT")))
    End Sub

    <Fact>
    Public Sub TodaysUrlRequestsBecomeSmsRows()
        ' One request is dated today and one is dated 20200101; only today's request should be
        ' turned into an SMS.
        Db.Exec("INSERT INTO MedihomeURL (mdh_yoyangkiho, mdh_chart, mdh_ymd) VALUES ('12345678', '00000002', @p0), ('12345678', '00000004', '20200101')", ProgramFixture.Today)
        ' The rows are picked up in the background, so this polls up to 50 × 200 ms = 10 s and
        ' stops as soon as mdh_send becomes "1".
        For i = 1 To 50
            If CStr(Db.Scalar("SELECT mdh_send FROM MedihomeURL WHERE mdh_chart = '00000002'")) = "1" Then Exit For
            Threading.Thread.Sleep(200)
        Next
        Dim sms = Db.Values("SELECT sms_name, sms_hptel, sms_msg FROM brsmslist WHERE sms_chart = '00000002'")
        Assert.Equal({"김영희", "010-3333-4444"}, sms.Take(2))
        ' The link comes from the stub on its default port 18080, at the end of the message.
        Assert.Matches("URL : http://127.0.0.1:18080/m/\w+$", sms(2))
        Assert.Equal("0", CStr(Db.Scalar("SELECT mdh_send FROM MedihomeURL WHERE mdh_chart = '00000004'")))
    End Sub

End Class
