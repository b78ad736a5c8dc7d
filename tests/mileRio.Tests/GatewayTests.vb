Imports System.Net.Sockets
Imports System.Text

''' <summary>The gateway's operations through its TCP port, each on the fresh sample.</summary>
<Collection("Program")>
Public Class GatewayTests
    Private ReadOnly Today As String = ProgramFixture.Today

    ''' <summary>
    ''' xUnit constructs one instance per Fact, so rows inserted by one test never reach another.
    ''' </summary>
    Public Sub New()
        Db.Reload()
    End Sub

    ''' <summary>
    ''' The reply is a JToken, so tests cast it with CInt, CBool or CStr to match whether an
    ''' operation answers a code, a flag or a value, or read it as rows.
    ''' </summary>
    Private Shared Function Data(request As Object) As JToken
        Return ProgramFixture.Data(request)
    End Function

    <Fact>
    Public Sub ReceptionRegistersRefusesAndCancels()
        ' Code 1 means the visit was registered.
        Assert.Equal(1, CInt(Data(New With {.CMD = "JupsuRequest", .Chart = "00000002", .Jinryo = "01"})))
        Dim born As New Date(1992, 3, 15)
        ' This is age in whole years. For example, on 2026-02-01: 2026 − 1992 = 34, and 2026-02-01
        ' < 2026-03-15 (the birthday not yet reached), so the age is 33.
        Dim age = Date.Today.Year - born.Year - If(Date.Today < born.AddYears(Date.Today.Year - born.Year), 1, 0)
        Assert.Equal({Today, "01", "01", "0", "F", CStr(age), "04", "Y"},
                     Db.Values("SELECT jd_ymd, jd_jinchal, jd_saup, jd_check, jd_sex, jd_nai, jd_yuhyung, jd_qualify FROM jd WHERE jd_chart = '00000002'"))
        ' The same chart and department registered again answers 4.
        Assert.Equal(4, CInt(Data(New With {.CMD = "JupsuRequest", .Chart = "00000002", .Jinryo = "01"})))
        ' The chart unknown to the sample answers 3, and chart 00000003 answers 2; each case has
        ' its own code.
        Assert.Equal(3, CInt(Data(New With {.CMD = "JupsuRequest", .Chart = "99999999", .Jinryo = "01"})))
        Assert.Equal(2, CInt(Data(New With {.CMD = "JupsuRequest", .Chart = "00000003", .Jinryo = "01"})))

        ' After the cancel, jd_check becomes "4" and jd_dcuser holds "김영희", the name the sample
        ' gives chart 00000002. A second cancel of the same visit answers False.
        Assert.True(CBool(Data(New With {.CMD = "JupsuCancelRequest", .Chart = "00000002", .Jinchal = "01"})))
        Assert.Equal({"4", "김영희"}, Db.Values("SELECT jd_check, jd_dcuser FROM jd WHERE jd_chart = '00000002'"))
        Assert.False(CBool(Data(New With {.CMD = "JupsuCancelRequest", .Chart = "00000002", .Jinchal = "01"})))
    End Sub

    <Fact>
    Public Sub PublicServantInjuryAtTheEligibilityServiceMakesTheVisitPending()
        ' 최민수 has a 공상 code at the eligibility service: registered, with qualification 'P'.
        Assert.Equal(1, CInt(Data(New With {.CMD = "JupsuRequest", .Chart = "00000004", .Jinryo = "01"})))
        ' The qualification is "P", where chart 00000002 got "Y".
        Assert.Equal("P", Db.Scalar("SELECT jd_qualify FROM jd WHERE jd_chart = '00000004'"))
    End Sub

    <Fact>
    Public Sub ReservationIsClosedAndMovesTheVisitToItsDepartmentOfTheSameSpecialty()
        ' Same department: the reservation is closed and the visit keeps its department.
        Assert.Equal(1, CInt(Data(New With {.CMD = "JupsuRequest", .Chart = "00000001", .Jinryo = "01"})))
        ' The reservation is marked done (yk_check) and closed (yk_dc).
        Assert.Equal({"1", "1"}, Db.Values("SELECT yk_check, yk_dc FROM yk WHERE yk_chart = '00000001'"))
        Assert.Equal("01", Db.Scalar("SELECT jd_jinchal FROM jd WHERE jd_chart = '00000001'"))

        ' A reservation in department 03, of the same specialty as 01: the visit moves to 03.
        Db.Exec("INSERT INTO doctor (doctor_code, doctor_kwamok, doctor_name, doctor_myung, doctor_meonheo, doctor_saup, doctor_ymd) VALUES ('03', '01', '최내과', '내과2', '10003', '01', '20200101')")
        ' The jumin is stored through MySQL's AES_ENCRYPT and then HEX.
        Db.Exec("INSERT INTO wj (wj_chart, wj_suname, wj_jumin) VALUES ('00000011', '정하나', HEX(AES_ENCRYPT('0101013123456', 'AES_KEY_PLACEHOLDER')))")
        Db.Exec("INSERT INTO bh (bh_chart, bh_yuhyung) VALUES ('00000011', '04')")
        ' The reservation is for today at 0900 in department 03, while the request asks for
        ' department 01.
        Db.Exec("INSERT INTO yk (yk_chart, yk_ykymd, yk_yktime, yk_jinchal, yk_dc, yk_check) VALUES ('00000011', @p0, '0900', '03', '0', '0')", Today)
        Assert.Equal(1, CInt(Data(New With {.CMD = "JupsuRequest", .Chart = "00000011", .Jinryo = "01"})))
        Assert.Equal("03", Db.Scalar("SELECT jd_jinchal FROM jd WHERE jd_chart = '00000011'"))
        Assert.Equal("1", Db.Scalar("SELECT yk_dc FROM yk WHERE yk_chart = '00000011'"))
    End Sub

    <Fact>
    Public Sub DoctorsClosedDepartmentsAndReservationKey()
        ' Department 01 has exactly one doctor. An unknown code gives an empty array, not an
        ' error.
        Assert.Equal("[{""DrNM"":""이내과"",""DrCode"":""10001""}]", Data(New With {.CMD = "DoctorJin1search", .code = "01"}).ToString(Newtonsoft.Json.Formatting.None))
        Assert.Empty(Data(New With {.CMD = "DoctorJin1search", .code = "99"}))
        ' The sample closes department 02 today but not department 01.
        Assert.True(CBool(Data(New With {.CMD = "JinryoCloseChk", .code = "02", .Ymd = Today})))
        Assert.False(CBool(Data(New With {.CMD = "JinryoCloseChk", .code = "01", .Ymd = Today})))
        ' Chart 00000001 has a reservation today that is found at time 1000 and not at 1100.
        Assert.Equal("1", CStr(Data(New With {.CMD = "YkAutoSeek", .Chart = "00000001", .Ymd = Today, .Time = "1000"})))
        Assert.Equal("0", CStr(Data(New With {.CMD = "YkAutoSeek", .Chart = "00000001", .Ymd = Today, .Time = "1100"})))
    End Sub

    <Fact>
    Public Sub ReceiptSearchesChooseByPaymentKind()
        Dim receipts = Data(New With {.CMD = "SNsearch", .Chart = "00000001", .SSymd = "20260101", .EEymd = "20261231"})
        Assert.Equal({"13500", "18000"}, receipts.Select(Function(r) CStr(r("snKumak"))))
        Assert.Equal({"이내과", "박정형"}, receipts.Select(Function(r) CStr(r("dRNm"))))
        ' The sample holds no interim payments, so SnMidsearch starts out empty.
        Assert.Empty(Data(New With {.CMD = "SnMidsearch", .Chart = "00000001", .SSymd = "20260101", .EEymd = "20261231"}))

        ' An interim payment (sunapgu 3, etc7 33) is found by SnMidsearch and SNAllsearch only.
        Db.Exec("INSERT INTO sn2026 (sn_auto, sn_chart, sn_jinchal, sn_ymd, sn_jymd, sn_sunapgu, sn_etc7, sn_boninkumak) VALUES (9, '00000001', '01', '20261201', '20261201', '3', '33', 7000)")
        ' The interim payment of 7000 appears here. SNAllsearch then counts 3 (the two ordinary
        ' receipts plus the interim one), while SNsearch still counts 2.
        Assert.Equal("7000", CStr(Data(New With {.CMD = "SnMidsearch", .Chart = "00000001", .SSymd = "20260101", .EEymd = "20261231"}).Single()("snKumak")))
        Assert.Equal(3, Data(New With {.CMD = "SNAllsearch", .Chart = "00000001", .SSymd = "20260101", .EEymd = "20261231"}).Count())
        Assert.Equal(2, Data(New With {.CMD = "SNsearch", .Chart = "00000001", .SSymd = "20260101", .EEymd = "20261231"}).Count())

        ' A receipt with an outstanding amount that no misu row points back to is left out.
        Db.Exec("INSERT INTO sn2026 (sn_auto, sn_chart, sn_jinchal, sn_ymd, sn_jymd, sn_sunapgu, sn_boninkumak, sn_misukumak) VALUES (10, '00000001', '01', '20261202', '20261202', '1', 5000, 5000)")
        ' Receipt 10, with 5000 outstanding, is left out; the list is unchanged.
        Assert.Equal({"13500", "18000"}, Data(New With {.CMD = "SNsearch", .Chart = "00000001", .SSymd = "20260101", .EEymd = "20261231"}).Select(Function(r) CStr(r("snKumak"))))
        ' An empty end date reads the start's year alone.
        Assert.Equal(2, Data(New With {.CMD = "SNsearch", .Chart = "00000001", .SSymd = "20260101", .EEymd = ""}).Count())
    End Sub

    <Fact>
    Public Sub VisitAndBillSearches()
        ' The two visits come back in this order, with amounts 35000 and 12000.
        Assert.Equal({"35000", "12000"}, Data(New With {.CMD = "SDsearch", .Chart = "00000001", .Symd = "20261101", .Eymd = "20261231"}).Select(Function(r) CStr(r("sunapKumak"))))
        Dim bills = Data(New With {.CMD = "SnBsearch", .Chart = "00000003", .Symd = "20261201", .Eymd = "20261231"})
        Assert.Equal({"150000", "1"}, {CStr(bills.Single()("sunapKumak")), CStr(bills.Single()("snbAuto"))})
        Assert.Equal({"150000", "20261201", "20261210"}, {"sunapKumak", "fymd", "lymd"}.Select(Function(f) CStr(Data(New With {.CMD = "snbSearchAll", .Chart = "00000003"})(f))))
        ' Bill 2 belongs to chart 00000004. Asked for under chart 00000003 it answers False, and
        ' so does a chart with no bills at all.
        Assert.Equal("80000", CStr(Data(New With {.CMD = "snbSearchDetail", .Chart = "00000004", .snbAuto = "2"})("sunapKumak")))
        Assert.False(CBool(Data(New With {.CMD = "snbSearchDetail", .Chart = "00000003", .snbAuto = "2"})))
        Assert.False(CBool(Data(New With {.CMD = "snbSearchAll", .Chart = "00000002"})))
        ' The detail is found only when the amount also matches: 35000 is found, 30000 is not.
        Assert.Equal("박정형", CStr(Data(New With {.CMD = "SDsearchDetail", .Chart = "00000001", .sdYmd = "20261205", .sdTime = "1100", .jinchal = "02", .sunapkumak = "35000"})("DRname")))
        Assert.False(CBool(Data(New With {.CMD = "SDsearchDetail", .Chart = "00000001", .sdYmd = "20261205", .sdTime = "1100", .jinchal = "02", .sunapkumak = "30000"})))
    End Sub

    <Fact>
    Public Sub PaymentConfirmationsCompareTheWholeAmount()
        ' PaymentInfoConfirm is checked on chart 00000001, and the mid-payment confirmations on
        ' chart 00000003.
        Dim confirm = Function(cmd As String, payId As String, ymd As String, amount As String) CBool(Data(New With {.CMD = cmd, .Chart = If(cmd = "PaymentInfoConfirm", "00000001", "00000003"), .PAY_ID = payId, .TrtYmd = ymd, .DeptCD = "02", .PayAmt = amount}))
        ' The whole amount must match: 35000 is confirmed, while 30000 is not.
        Assert.True(confirm("PaymentInfoConfirm", "a/b/c/d/e", "20261205", "35000"))
        Assert.False(confirm("PaymentInfoConfirm", "a/b/c/d/e", "20261205", "30000"))
        ' Here the PayID has three parts and no treatment date. Only the full 150000 confirms.
        Assert.True(confirm("PaymentMidSunapConfirm", "12345678/1/00000003", "", "150000"))
        Assert.False(confirm("PaymentMidSunapConfirm", "12345678/1/00000003", "", "100000"))
        ' PaymentMSAllConf also compares the whole outstanding amount. A chart without bills
        ' answers False even for 0.
        Assert.True(CBool(Data(New With {.CMD = "PaymentMSAllConf", .Chart = "00000003", .payAmt = "150000"})))
        Assert.False(CBool(Data(New With {.CMD = "PaymentMSAllConf", .Chart = "00000003", .payAmt = "1"})))
        Assert.False(CBool(Data(New With {.CMD = "PaymentMSAllConf", .Chart = "00000002", .payAmt = "0"})))
    End Sub

    <Fact>
    Public Sub ReceiptDetailGivesInsuranceItemsAndLines()
        Dim receipt = Data(New With {.CMD = "ReceiptDetail", .Chart = "00000001", .Ymd = "20260315", .SnAuto = "1"})
        ' The SN part carries the insurance type and the total to pay.
        Assert.Equal({"건강보험", "P01", "D01", "13500"}, {"InsureType", "InsureTypeCD", "DeptCD", "AmtToPay"}.Select(Function(f) CStr(receipt("SN")(f))))
        ' The own shares add up to the total: 5100 + 8400 = 13500, the AmtToPay above.
        Assert.Equal({"C01 5100 11900", "C10 8400 19600"}, receipt("SN2").Select(Function(i) $"{i("Code")} {i("OwnAmt")} {i("InsurerAmt")}"))
        Assert.Equal({"C01", "C10"}, receipt("SN3").Select(Function(l) CStr(l("SlCode"))))

        ' The visit of the second receipt is marked 공상 in its month's treatment table.
        receipt = Data(New With {.CMD = "ReceiptDetail", .Chart = "00000001", .Ymd = "20260820", .SnAuto = "2"})
        Assert.Equal({"공상", "P04"}, {CStr(receipt("SN")("InsureType")), CStr(receipt("SN")("InsureTypeCD"))})
        Assert.Equal({"C01", "C11"}, receipt("SN2").Select(Function(i) CStr(i("Code"))))
        ' Chart 00000002 has no such receipt, so the answer is False.
        Assert.False(CBool(Data(New With {.CMD = "ReceiptDetail", .Chart = "00000002", .Ymd = "20260315", .SnAuto = "1"})))
    End Sub

    <Fact>
    Public Sub ReceiptLinesAreSortedIntoTheirItemCategories()
        Db.Exec("INSERT INTO sn2026 (sn_auto, sn_chart, sn_weibgu, sn_yuhyung, sn_jinchal, sn_jymd, sn_lymd, sn_sunapgu) VALUES (9, '00000001', '2', '06', '01', '20260315', '20260315', '1')")
        Db.Exec("INSERT INTO st2026 (st_snauto) VALUES (9)")
        ' Each entry is hcode|omcode|yakgu, and an empty part is stored as an empty string.
        Dim lines = {"01|00|", "01|32|", "03||3", "03||1", "04||5", "08|25|", "08|30|", "08|40|", "09|30|", "09|10|", "10|14|", "10|21|", "15|40|", "15|41|", "16||", "02|01|", "02|14|", "02|16|"}
        For i = 0 To lines.Length - 1
            Dim p = Split(lines(i), "|")
            ' sl_seq keeps the input order, and the expected codes follow that order. The hcode
            ' chooses the category, sometimes refined by another part: for example, hcode 03 gives
            ' C05 with yakgu 3 and C04 with yakgu 1, and hcode 02 gives C02, C022 or C021 for
            ' omcode 01, 14 or 16.
            Db.Exec("INSERT INTO sl2026 (sl_snauto, sl_seq, sl_hcode, sl_omcode, sl_yakgu) VALUES (9, @p0, @p1, @p2, @p3)", i, p(0), p(1), p(2))
        Next
        Dim receipt = Data(New With {.CMD = "ReceiptDetail", .Chart = "00000001", .Ymd = "20260315", .SnAuto = "9"})
        Assert.Equal({"C01", "S06", "C05", "C04", "C07", "C09", "C16", "C09", "S04", "C10", "C11", "C12", "S05", "S06", "C03", "C02", "C022", "C021"},
                     receipt("SN3").Select(Function(l) CStr(l("SlCode"))))
        Assert.Equal({"일반", "P05"}, {CStr(receipt("SN")("InsureType")), CStr(receipt("SN")("InsureTypeCD"))})
        ' No insurance items are reported for this receipt.
        Assert.Empty(receipt("SN2"))
    End Sub

    <Fact>
    Public Sub PrescriptionAndCertificates()
        Dim rows = Data(New With {.CMD = "Prescription", .Saup = "01", .Chart = "00000001", .Ymd = "20261205"})
        ' The diagnoses come back in this order, and each row repeats the patient, doctor and
        ' clinic fields.
        Assert.Equal({"M545", "M2556"}, rows.Select(Function(r) CStr(r("DiagCD"))))
        ' Dates come back as yyyy-MM-dd, although the request gives 20261205.
        Assert.Equal({"건강보험", "P01", "1980-01-01", "남성", "2026-12-05", "박정형", "10002", "샘플내과의원", "12345678"},
                     {"InSureTypeNM", "InSureTypeCD", "BirthYmd", "PatSex", "TrtYmd", "DoctorNM", "DoctorNo", "HospNM", "HospCD"}.Select(Function(f) CStr(rows(0)(f))))
        Dim certificates = Data(New With {.CMD = "Certificate", .Chart = "00000001"})
        ' The certificates are listed by date, and the second one lists the same two diagnoses.
        Assert.Equal({"2026-11-10", "2026-12-05"}, certificates.Select(Function(c) CStr(c("clYmd"))))
        Assert.Equal({"M545", "M2556"}, certificates(1)("cldxCD").Select(Function(c) CStr(c)))
    End Sub

    <Fact>
    Public Sub UnknownOperationFailureAndEmptyConnectionGetTheErrorReplyAndAResetIsSurvived()
        ' Both an unknown CMD and an SNsearch without dates get the error reply.
        For Each request In {"{""CMD"":""Nope"",""Chart"":""00000001""}", "{""CMD"":""SNsearch"",""Chart"":""00000001""}"}
            Assert.StartsWith("{ ""RESULT"":""ERROR""", ProgramFixture.Gateway(request))
        Next
        Using c As New TcpClient("127.0.0.1", 18001)
            ' The client sends nothing and closes its sending side. It still gets the error reply,
            ' ended by the EOF marker.
            c.Client.Shutdown(SocketShutdown.Send)
            Dim reply = New StreamReader(c.GetStream(), Encoding.UTF8).ReadToEnd()
            Assert.StartsWith("{ ""RESULT"":""ERROR""", reply)
            Assert.EndsWith("<_HWN_HWA_DATA_EOF_>", reply)
        End Using
        ' A client that resets the connection before it sends anything.
        Using s As New Socket(SocketType.Stream, ProtocolType.Tcp) With {.LingerState = New LingerOption(True, 0)}
            s.Connect("127.0.0.1", 18001)
        End Using
        ' After a pause, an ordinary request still gets its usual answer, so the gateway kept
        ' serving after the reset.
        Threading.Thread.Sleep(1000)
        Assert.True(CBool(Data(New With {.CMD = "JinryoCloseChk", .code = "02", .Ymd = Today})))
    End Sub

End Class
