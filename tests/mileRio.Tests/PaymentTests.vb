''' <summary>Card payments of interim bills made in the app (paymentChartAdd), through the gateway.</summary>
<Collection("Program")>
Public Class PaymentTests

    ''' <summary>
    ''' Year is the first four characters of Today's yyyyMMdd text, and the sn, st and sl tables
    ''' read here carry it as their suffix.
    ''' </summary>
    Private Shared ReadOnly Year As String = Left(ProgramFixture.Today, 4)

    Public Sub New()
        Db.Reload()
        For Each t In {"sn", "st", "sl"}
            ' Creates the current year's tables from the cstmpl templates when the reload did not
            ' bring them. Without them the payment would have nowhere to write its receipt.
            Db.Exec($"CREATE TABLE IF NOT EXISTS {t}{Year} LIKE cstmpl.{t}")
        Next
    End Sub

    ''' <summary>
    ''' Runs on a worker thread so a caller can close a message box while the request still waits
    ''' for its reply. The approval fields derive from snbAuto, so bill 1 gets approval number A1
    ''' and PayID 12345678/1/chart, and the approved amount always equals the paid one.
    ''' </summary>
    Private Shared Function Pay(snbAuto As String, amount As String) As Threading.Tasks.Task(Of JToken)
        Return Threading.Tasks.Task.Run(Function() ProgramFixture.Data(New With {.CMD = "paymentChartAdd", .halbu = "00", .snbAuto = snbAuto, .sunapkumak = amount,
            .Retcd = "0000", .AprvNo = "A" & snbAuto, .AprvYmd = ProgramFixture.Today, .AprvTime = "101010", .AprvAmt = amount, .AcquireCD = "01",
            .Vanretmsg = "승인: 정상, 일시불", .DcAmt = "0", .PayID = "12345678/" & snbAuto & "/chart"}))
    End Function

    Private Shared Function Written() As String()
        ' Returns one row of text: the row count of each table a payment writes, and the sum of
        ' all batches' rests. Comparing it before and after a refused payment shows nothing was
        ' written or changed.
        Return Db.Values($"SELECT (SELECT COUNT(*) FROM sn{Year}), (SELECT COUNT(*) FROM st{Year}), (SELECT COUNT(*) FROM sl{Year}), (SELECT COUNT(*) FROM medisunap),
                          (SELECT COUNT(*) FROM snbatchlist), (SELECT COUNT(*) FROM snbatchmoney), (SELECT SUM(snb_restkumak) FROM snbatch)")
    End Function

    <Fact>
    Public Sub PayingABillIssuesItsReceiptAndClosesTheBill()
        ' Bill 1 is paid in full by card, and the DATA of an accepted payment converts to True.
        Assert.True(CBool(Pay("1", "150000").Result))

        ' Single fails the test unless the payment wrote exactly one receipt row for chart
        ' 00000003.
        Dim sn = Db.Table($"SELECT * FROM sn{Year} WHERE sn_chart = '00000003'").Rows.Cast(Of DataRow).Single()
        ' The two lists pair up by position, so the receipt column named at each place in the
        ' second list must hold the value at that place in the first.
        Assert.Equal({"3", "33", "150000", "150000", "20261201", "20261210", "20261201", "05", "1"},
                     {"sn_sunapgu", "sn_etc7", "sn_card", "sn_boninkumak", "sn_fymd", "sn_lymd", "sn_jymd", "sn_yuhyung", "sn_jongbl"}.Select(Function(c) CStr(sn(c))))
        ' The card approval row links to the new receipt through mh_snauto and carries back the
        ' PayID, approval number, amount and message that Pay sent. Its mh_aprvcancel is 0.
        Assert.Equal({"12345678/1/chart", "A1", "150000", "0", CStr(sn("sn_auto")), "승인: 정상, 일시불"},
                     Db.Values("SELECT mh_payid, mh_aprvno, mh_aprvamt, mh_aprvcancel, mh_snauto, mh_vanretmsg FROM medisunap"))
        ' The bill's line for this receipt puts the whole amount on the card, leaves a rest of 0
        ' and gets check 2, the same check value the bill gets next.
        Assert.Equal({CStr(sn("sn_auto")), "150000", "0", "2"}, Db.Values("SELECT snbl_snauto, snbl_cardkumak, snbl_restkumak, snbl_check FROM snbatchlist WHERE snbl_snbauto = 1"))
        ' Once its rest reaches 0, the bill gets snb_check 2 and today as its last date.
        Assert.Equal({"0", "2", ProgramFixture.Today}, Db.Values("SELECT snb_restkumak, snb_check, snb_lastymd FROM snbatch WHERE snb_auto = 1"))
        ' The card pays the whole rest, so the deposits stay as they were.
        Assert.Equal({"2", "80000"}, Db.Values("SELECT COUNT(*), SUM(snbm_depositrest) FROM snbatchmoney WHERE snbm_section = '0'"))

        ' The receipt is found as an interim payment, with its items and lines.
        Dim found = ProgramFixture.Data(New With {.CMD = "SnMidsearch", .Chart = "00000003", .SSymd = "20261201", .EEymd = ProgramFixture.Today}).Single()
        Assert.Equal("150000", CStr(found("snKumak")))
        ' The detail is looked up by the SnAuto that the search returned, so the search and the
        ' detail must name the same receipt.
        Dim receipt = ProgramFixture.Data(New With {.CMD = "ReceiptDetail", .Chart = "00000003", .Ymd = ProgramFixture.Today, .SnAuto = CStr(found("SnAuto"))})
        Assert.Equal({"입원", "급여1종", "150000"}, {CStr(receipt("SN")("RcptGB")), CStr(receipt("SN")("InsureType")), CStr(receipt("SN")("PayAmt"))})
        Assert.NotEmpty(receipt("SN2"))
        ' The receipt's item lines are expected in exactly this order.
        Assert.Equal({"입원료", "검사료"}, receipt("SN3").Select(Function(l) CStr(l("SlCodeNM"))))

        ' The same bill again: refused with the code's message, nothing written.
        Dim before = Written()
        ' The request runs on a worker thread, so this thread can close the message box it raises
        ' before the result is read.
        Dim again = Pay("1", "150000")
        Assert.True(ProgramFixture.CloseMessageBox())
        Assert.False(CBool(again.Result))
        ' Equal compares the counts and the rest sum item by item, so any row written or any rest
        ' changed fails the test.
        Assert.Equal(before, Written())
    End Sub

    <Fact>
    Public Sub DischargePaymentIsRefusedWhenTheRestChangedAndThenIssuedAsSunapgu2()
        Dim before = Written()
        ' Bill 2's rest is 80000, the amount accepted below, so a payment of 79000 no longer
        ' matches it and is refused.
        Dim changed = Pay("2", "79000")
        Assert.True(ProgramFixture.CloseMessageBox())
        Assert.False(CBool(changed.Result))
        Assert.Equal(before, Written())

        Assert.True(CBool(Pay("2", "80000").Result))
        ' Paying bill 2's whole rest issues the receipt with sn_sunapgu 2 instead of the 3 of an
        ' interim payment.
        Assert.Equal({"2", "33", "80000"}, Db.Values($"SELECT sn_sunapgu, sn_etc7, sn_card FROM sn{Year} WHERE sn_chart = '00000004'"))
        ' Such a receipt is not found by the interim search but is found by the search over all
        ' payments, with the paid amount.
        Assert.Empty(ProgramFixture.Data(New With {.CMD = "SnMidsearch", .Chart = "00000004", .SSymd = "20261101", .EEymd = ProgramFixture.Today}))
        Assert.Equal("80000", CStr(ProgramFixture.Data(New With {.CMD = "SNAllsearch", .Chart = "00000004", .SSymd = "20261101", .EEymd = ProgramFixture.Today}).Single()("snKumak")))
    End Sub

End Class
