''' <summary>Interim-bill SMS (MHMidSunapSMSsend) through the click port.</summary>
<Collection("Program")>
Public Class SmsTests

    Public Sub New()
        Db.Reload()
    End Sub

    Public Shared Function BillMessage(auto As String, chart As String, name As String, amount As String, period As String, phone As String) As Object
        Return New With {.TITLE = "MHMidSunapSMSsend", .Chart = chart, .Suname = name, .YoyangNo = "12345678", .LinkArgs = auto, .SunapGubun = "3",
                         .DeptCode = "내과", .DrName = "이내과", .MisuGigan = period, .SunapKumak = amount, .QRurl = "", .HPnums = phone, .Auto = auto}
    End Function

    Private Shared Sub SendBill(auto As String, chart As String, name As String, amount As String, period As String, phone As String)
        ProgramFixture.Desk(BillMessage(auto, chart, name, amount, period, phone), 3000)
        For i = 1 To 100
            If Db.Scalar("SELECT sms_click FROM brsmslist WHERE sms_chart = @p0", chart) = "Y" Then Exit For
            Threading.Thread.Sleep(200)
        Next
    End Sub

    <Fact>
    Public Sub BillMessagesGoToTheSmsTablesWithTheClinicsDataAndCount()
        SendBill("1", "00000003", "박철수", "150000", "261201~261210", "010-5555-6666")
        SendBill("2", "00000004", "최민수", "80000", "261101~261120", "010-7777-8888")

        For Each bill In New String()() {New String() {"1", "00000003", "150,000", "261201~261210", "010-5555-6666"}, New String() {"2", "00000004", "80,000", "261101~261120", "010-7777-8888"}}
            Dim local = Db.Values("SELECT sms_hptel, sms_click, sms_center, sms_msg FROM brsmslist WHERE sms_chart = @p0", bill(1))
            Assert.Equal({bill(4), "Y", "N"}, local.Take(3))
            Assert.Contains("건강하세요~ 샘플내과의원입니다.", local(3))
            Assert.Contains($"▶정산금액 : {bill(2)} 원", local(3))
            Assert.Contains($"▶정산기간 : {bill(3)}", local(3))
            Assert.Contains("▶진료과 및 의사 : 내과 이내과", local(3))
            Assert.Matches("▶온라인 결제 바로가기 : http://127.0.0.1:18080/m/\w+", local(3))
            Dim central = Db.Values("SELECT sms_saupno, sms_daepyo, sms_sangho, sms_yoyangno, sms_sender, sms_sendtel, sms_hptel, sms_msg FROM cpm.smslist WHERE sms_chart = @p0", bill(1))
            Assert.Equal({"1234567890", "김원장", "샘플내과의원", "12345678", "샘플내과의원", "02-123-4567", bill(4), local(3)}, central)
            Assert.Equal("1", CStr(Db.Scalar("SELECT snb_etc3 FROM snbatch WHERE snb_auto = @p0", bill(0))))
        Next
    End Sub

End Class

''' <summary>The program started with an SMS account setting (Setup222) that has no comma.</summary>
Public Class NoSmsAccountFixture
    Inherits ProgramFixture

    Protected Overrides Sub Prepare()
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
        Dim send = Threading.Tasks.Task.Run(Sub() ProgramFixture.Desk(SmsTests.BillMessage("1", "00000003", "박철수", "150000", "261201~261210", "010-5555-6666"), 3000))
        Assert.True(ProgramFixture.CloseMessageBox())
        send.Wait()
        Assert.Equal({"N", "N"}, Db.Values("SELECT sms_click, sms_center FROM brsmslist WHERE sms_chart = '00000003'"))
        Assert.Equal("0", CStr(Db.Scalar("SELECT COUNT(*) FROM cpm.smslist")))
    End Sub

End Class
