' Records a card payment against one existing charge batch (snbatch) for the patient in ChartInfo.
' paymentChartAdd builds a payment record and first checks that the batch balance still matches
' the screen. It then folds in the batch totals (snbToSn), the summary (stbToSt) and the merged
' item lines (slbToSl with slAdd), and builds one list row with ToSnbl. After sorting the lines it
' issues the receipt through youngsuCall, and only then snblAdd writes the list row, updates the
' batch and draws deposits through snbmOutAdd and snbmTableAdd. The methods share ChartInfo,
' BatchInfo, CurrentUser, myCon and WSREC, and BatchInfo is only valid after snbToSn has run.
Option Strict Off
Option Explicit On
Imports pelnodexModCommon.modCommon
Imports MySql.Data.MySqlClient

Partial Public Class Server
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns False with nothing written when the batch balance has moved, the batch cannot be
    ''' read, or youngsuCall fails. It returns True only after the list rows are written. halbu is
    ''' copied into Hbymd only when it is neither blank nor "00".
    ''' </summary>
    Public Function paymentChartAdd(halbu As String, snbAuto As Double, sunapkumak As Double, Retcd As String, AprvNo As String, AprvYmd As String, AprvTime As String, AprvAmt As String, AcquireCD As String, Vanretmsg As String, DcAmt As String, PayID As String) As Boolean
        '결재 처리
        Dim oSNPR As ModMedihome.snBPayRecord
        oSNPR = New ModMedihome.snBPayRecord
        oSNPR.JobGubun = 33
        oSNPR.btnGubun = 3
        oSNPR.Saup = ChartInfo.Saup
        oSNPR.Weibgu = ChartInfo.Weibgu
        oSNPR.Chart = ChartInfo.Chart
        oSNPR.Suname = ChartInfo.Suname

        oSNPR.Yuhyung = ChartInfo.Yuhyung
        oSNPR.Jinchal = ChartInfo.Jinchal
        oSNPR.bsCode = ChartInfo.bsCode
        ' Snymd is today as an eight-digit year-month-day string. It is the receipt date, the
        ' fallback for Symd and Eymd, and the date on the list row.
        oSNPR.Snymd = Date.Now.ToString("yyyyMMdd")
        oSNPR.Gonghyu = ""
        ' The Sunapgu chosen here ("3" when ChartInfo.Teymd is blank, otherwise "2") is later
        ' copied onto the list row by ToSnbl.
        If ChartInfo.Teymd = "" Then
            '수납
            oSNPR.Sunapgu = "3" '먼저 지불처리한다
        Else
            oSNPR.Sunapgu = "2" '먼저 지불처리한다
        End If
        oSNPR.Magamgu = magamGubunSetting(oSNPR.Saup, oSNPR.Snymd)
        oSNPR.Jymd = ChartInfo.Ibymd '접수일자를 변경 하면 안된다(첫번째 접수일자로 한다)
        oSNPR.JAuto = ChartInfo.itAuto '수진자이 Auto key
        oSNPR.Cash = 0
        oSNPR.cashYongKumak = 0
        ' Cash, cash-receipt, VAT and advance fields are zeroed, so the whole amount goes through
        ' as card.
        oSNPR.Card = ChartInfo.Card
        oSNPR.dcKumak = 0
        oSNPR.dcSayu = ""
        oSNPR.GongAmt = 0
        oSNPR.Vat = 0
        oSNPR.advanceMinusKumak = 0
        oSNPR.CashAuth = 0
        If Trim(halbu) <> "00" And halbu <> "" Then
            oSNPR.Hbymd = halbu
        End If
        ' CardAuth becomes True only when Card is positive and the third character of
        ' WSREC.Setup99 is "Y" in either case. When Card is zero or less, CardAuth is left unset.
        If oSNPR.Card > 0 Then
            oSNPR.CardAuth = False
            If UCase(Mid(WSREC.Setup99, 3, 1)) = "Y" Then
                oSNPR.CardAuth = True
            End If
        End If
        oSNPR.User = CurrentUser.ID '사 번
        oSNPR.Chamgo = "" '참고
        oSNPR.ComputerName = COMNAME
        oSNPR.NotNapbu = 0
        ' DcAmt is a String, and under Option Strict Off it is converted to a number for the test
        ' and the sum. Because dcKumak was just zeroed, "1000" makes the discount 1000.
        If DcAmt > 0 Then
            oSNPR.dcKumak = oSNPR.dcKumak + DcAmt
        End If
        ' Deposit balance of kind "1" for this chart. The omitted itAuto (0) and Ymd ("") add no
        ' filter, so every entry and date counts. The value is passed ByRef into ToSnbl as
        ' advanceRest.
        Dim nowDepositRest As Double = depositRestSeek("1", oSNPR.Chart,,, False)

        Dim oSTbR As ModMedihome.stbRecord
        Dim oSLbR() As ModMedihome.slbRecord
        Dim oSNBLR() As ModMedihome.snblRecord = Nothing
        Dim saveBun As Boolean
        Dim snAuto As Double
        Dim snblIndex As Integer
        oSTbR = New ModMedihome.stbRecord
        ' hkR gets slots 0 to 34, and stbToSt only reads and adds slots 1 to 34.
        ReDim oSTbR.hkR(34)

        ' Each array starts with one unused slot 0. slAdd, slSort, ToSnbl's caller and snblAdd all
        ' work from index 1 upward.
        ReDim oSLbR(0)
        ReDim oSNBLR(0)

        ' This runs before any database write, so a stale screen aborts the payment with nothing
        ' changed.
        If minapKumakChanged(sunapkumak, snbAuto) Then
            paymentChartAdd = False
            Exit Function
        End If

        ' snbToSn also sets BatchInfo, and the two tests below read it, so this call must come
        ' first.
        If Not snbToSn(oSNPR, snbAuto) Then
            paymentChartAdd = False
            Exit Function
        End If
        ' Index "2" skips merging both the summary and the lines. Kind "1" skips only the summary.
        If BatchInfo.Index <> "2" Then
            If BatchInfo.Kind <> "1" Then
                stbToSt(oSTbR, snbAuto)
            End If
            slbToSl(oSLbR, snbAuto)
        End If
        ' snblIndex goes from 0 to 1, so the single list row sits at index 1.
        snblIndex += 1
        ReDim Preserve oSNBLR(snblIndex)
        ' saveBun is never assigned and stays False here. As a result ToSnbl skips its deposit
        ' branch and leaves nowDepositRest as it is.
        ToSnbl(oSNBLR(snblIndex), oSNPR, snbAuto, sunapkumak, nowDepositRest, saveBun)
        ' The Ki fields collect what earlier list rows of this batch already paid. ToSnbl reads
        ' these totals before the new row is inserted.
        oSNPR.KiCash = oSNPR.KiCash + oSNBLR(snblIndex).prevCashKumak
        oSNPR.KiCashYong = oSNPR.KiCashYong + oSNBLR(snblIndex).prevCashYongKumak
        oSNPR.KiCard = oSNPR.KiCard + oSNBLR(snblIndex).prevCardKumak
        oSNPR.KiDc = oSNPR.KiDc + oSNBLR(snblIndex).prevDcKumak


        ' snbToSn normally fills Symd and Eymd from the batch dates; today is used only if they
        ' are still blank.
        If Trim(oSNPR.Symd) = "" Then
            oSNPR.Symd = oSNPR.Snymd
        End If
        If Trim(oSNPR.Eymd) = "" Then
            oSNPR.Eymd = oSNPR.Snymd
        End If

        ' The lines are sorted before the receipt call, so youngsuCall receives them in key order.
        slSort(oSLbR)
        ' The receipt is issued before any snbatchlist row is written, so a failed youngsuCall
        ' leaves the batch, its lines and the deposits as they were. snAuto, the new receipt's
        ' key, goes on every payment line.
        If Not youngsuCall(oSNPR, oSTbR, oSLbR, CurrentUser, halbu, snbAuto, sunapkumak, Retcd, AprvNo, AprvYmd, AprvTime, AprvAmt, AcquireCD, Vanretmsg, DcAmt, PayID, snAuto) Then
            paymentChartAdd = False
            Exit Function
        End If
        snblAdd(oSNBLR, snAuto)
        paymentChartAdd = True
    End Function

    ''' <summary>
    ''' For each row from index 1, the row's snAuto is set to the new receipt key and the row is
    ''' REPLACEd into snbatchlist. The batch's check and remaining amount are then copied from the
    ''' row, and its last date is moved forward if needed. Finally, any deposit amount on the row is
    ''' drawn from the patient's deposits.
    ''' </summary>
    Private Sub snblAdd(snblR As ModMedihome.snblRecord(), snAuto As Double)

        Dim cmdTxt As String
        Dim i As Integer
        For i = 1 To UBound(snblR)
            With snblR(i)
                .snAuto = snAuto
                cmdTxt = " REPLACE INTO snbatchlist "
                cmdTxt = cmdTxt & " ( snbl_auto, snbl_snbauto, snbl_section, snbl_seq, snbl_snauto, snbl_snymd, snbl_check, snbl_sunapgu, snbl_tongyn, snbl_cashkumak, snbl_cardkumak, "
                cmdTxt = cmdTxt & " snbl_cashyongkumak, snbl_dckumak, snbl_misukumak, snbl_restkumak, snbl_depositkumak, snbl_depositrest, snbl_sdckumak, snbl_dc, snbl_inuser, snbl_dcuser, snbl_indate, "
                cmdTxt = cmdTxt & " snbl_dcdate, snbl_etc1, snbl_etc2, snbl_etc3, snbl_etc4, snbl_etc5 ) "
                cmdTxt = cmdTxt & " VALUES ( "
                cmdTxt = cmdTxt & " " & .Auto & ", " & .snbAuto & ", '" & sqlText(.Section) & "', " & .Seq & ", " & .snAuto & ", '" & sqlText(.Snymd) & "', '" & sqlText(.Check) & "', '" & sqlText(.Sunapgu) & "', '" & sqlText(.Tongyn) & "', "
                cmdTxt = cmdTxt & " " & .cashKumak & ", " & .cardKumak & ", " & .cashYongKumak & ", " & .dcKumak & ", " & .misuKumak & ", " & .restKumak & ", " & .depositKumak & ", "
                ' snbl_dc is written as '0', which is the value the sum queries in ToSnbl keep.
                ' indate is the server time as yyyyMMddHHmmss, and the dcuser, dcdate and etc
                ' columns are left blank.
                cmdTxt = cmdTxt & " " & .depositRest & ", " & .sdcKumak & ", '0', '" & sqlText(CurrentUser.ID) & "', '', DATE_FORMAT(now(),'%Y%m%d%H%i%s'), '', '', '', '', '', '' ) "


                My_EXECUTE(myCon, cmdTxt, WSREC.DBDir)
                cmdTxt = " UPDATE snbatch SET "
                cmdTxt = cmdTxt & " snb_check = '" & sqlText(.Check) & "', "
                cmdTxt = cmdTxt & " snb_restkumak = " & .restKumak & " "
                cmdTxt = cmdTxt & " WHERE snb_auto = " & .snbAuto & " "

                My_EXECUTE(myCon, cmdTxt, WSREC.DBDir)

                ' The extra condition only ever moves snb_lastymd forward. With fixed-width date
                ' strings the comparison orders them by date, so an equal or later stored date is
                ' left as it is.
                cmdTxt = " UPDATE snbatch SET "
                cmdTxt = cmdTxt & " snb_lastymd = '" & sqlText(.Snymd) & "' "
                cmdTxt = cmdTxt & " WHERE snb_auto = " & .snbAuto & " "
                cmdTxt = cmdTxt & " AND snb_lastymd < '" & sqlText(.Snymd) & "' "

                My_EXECUTE(myCon, cmdTxt, WSREC.DBDir)

                If .depositKumak > 0 Then
                    ' The list row's key is looked up again by batch, section and seq, so the
                    ' deposit rows point at the row just written.
                    .Auto = snblAutoSeek(.snbAuto, .Section, .Seq)
                    snbmOutAdd(.Snymd, .depositKumak, .Auto, "1")
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Spends depositKumak from the chart's open deposits, oldest first (by itauto, then date, then
    ''' key). Each source row gets its new check and remaining balance, and a section "1" row
    ''' records each draw. The loop stops when restMoney reaches 0 or the rows run out; any
    ''' remainder is not reported. With no open deposits, nothing is written.
    ''' </summary>
    Private Sub snbmOutAdd(Ymd As String, depositKumak As Double, snblAuto As Double, snbmKind As String, Optional hwanbool As Boolean = False)
        Dim rs As DataTable
        Dim cmdTxt As String
        Dim restMoney As Double
        Dim oSnbmR As ModMedihome.snbmRecord
        ' One record is reused for every draw, and Auto and Name are never assigned here. All
        ' other fields are set again on each pass.
        oSnbmR = New ModMedihome.snbmRecord
        restMoney = depositKumak

        ' Only section '0' deposit rows qualify: this kind and chart, not fully used (check not
        ' '2'), nonzero balance, and not marked dc '1'.
        cmdTxt = " SELECT * FROM snbatchmoney "
        cmdTxt = cmdTxt & " WHERE snbm_section = '0' "
        cmdTxt = cmdTxt & " AND snbm_kind = '" & sqlText(snbmKind) & "' "
        cmdTxt = cmdTxt & " AND snbm_chart = '" & sqlText(ChartInfo.Chart) & "' "
        cmdTxt = cmdTxt & " AND snbm_check <> '2' "
        cmdTxt = cmdTxt & " AND snbm_depositrest <> 0 "
        cmdTxt = cmdTxt & " AND snbm_dc <> '1' "
        cmdTxt = cmdTxt & " ORDER BY snbm_itauto ASC, snbm_ymd ASC, snbm_auto ASC "

        rs = My_SELECT(myCon, cmdTxt, WSREC.DBDir)
        If rs.Rows.Count = 0 Then
            rs = Nothing
            Exit Sub
        End If

        For Each dr As DataRow In rs.Rows
            Dim snbmR As ModMedihome.snbmRecord = snbmReadFromRs(dr)

            oSnbmR.Section = "1"
            ' When hwanbool is True the draw row gets kind "3"; otherwise it keeps the source
            ' row's kind.
            oSnbmR.Kind = If(hwanbool, "3", snbmR.Kind)
            oSnbmR.itAuto = snbmR.itAuto
            oSnbmR.Chart = snbmR.Chart
            oSnbmR.snbmAuto = snbmR.Auto
            ' Seq is the next sequence among section "1" rows under this source deposit.
            oSnbmR.Seq = snbmMaxSeqSeek(snbmR.Auto, "1", snbmR.itAuto, snbmR.Chart)
            oSnbmR.snblAuto = snblAuto
            oSnbmR.Ymd = Ymd
            ' Example: balances 5000 then 8000 with 10000 to draw. The first row gives 5000, is
            ' left at 0 with check 2, and restMoney falls to 5000. The second gives 5000, is left
            ' at 3000 with check 1, and restMoney reaches 0, which ends the loop.
            If snbmR.depositRest >= restMoney Then
                oSnbmR.depositKumak = restMoney
                oSnbmR.depositRest = snbmR.depositRest - restMoney
                restMoney = 0
                If oSnbmR.depositRest = 0 Then
                    oSnbmR.Check = 2
                Else
                    oSnbmR.Check = 1
                End If
            Else
                oSnbmR.depositKumak = snbmR.depositRest
                oSnbmR.depositRest = 0

                restMoney = restMoney - snbmR.depositRest
                oSnbmR.Check = 2
            End If
            oSnbmR.inUser = CurrentUser.ID

            cmdTxt = " UPDATE snbatchmoney SET "
            cmdTxt = cmdTxt & " snbm_check = " & oSnbmR.Check & ", "
            cmdTxt = cmdTxt & " snbm_depositrest = " & oSnbmR.depositRest & " "
            cmdTxt = cmdTxt & " WHERE snbm_auto = " & snbmR.Auto & " "

            My_EXECUTE(myCon, cmdTxt, WSREC.DBDir)
            snbmTableAdd(oSnbmR)

            If restMoney = 0 Then
                Exit For
            End If
        Next

        rs = Nothing
    End Sub

    ''' <summary>
    ''' Writes one deposit-movement row with dc '0' and indate from the server clock.
    ''' depositRestSeek and snbmOutAdd sum or select only section '0' rows, so section "1" draw rows
    ''' never count toward the balance.
    ''' </summary>
    Private Sub snbmTableAdd(snbmR As ModMedihome.snbmRecord)

        Dim cmdTxt As String
        cmdTxt = " REPLACE INTO snbatchmoney "
        cmdTxt = cmdTxt & " ( snbm_auto, snbm_section, snbm_kind, snbm_itauto, snbm_chart, snbm_snbmauto, snbm_seq, snbm_snblauto, snbm_ymd, snbm_check, snbm_depositkumak, snbm_depositrest, "
        cmdTxt = cmdTxt & " snbm_name, snbm_dc, snbm_inuser, snbm_dcuser, snbm_indate, snbm_dcdate, snbm_etc1, snbm_etc2, snbm_etc3, snbm_etc4, snbm_etc5 ) "
        cmdTxt = cmdTxt & " VALUES ( "
        cmdTxt = cmdTxt & " " & snbmR.Auto & ", '" & sqlText(snbmR.Section) & "', '" & sqlText(snbmR.Kind) & "', " & snbmR.itAuto & ", '" & sqlText(snbmR.Chart) & "', " & snbmR.snbmAuto & ", " & snbmR.Seq & ", " & snbmR.snblAuto & ", '" & sqlText(snbmR.Ymd) & "', "
        cmdTxt = cmdTxt & " '" & sqlText(snbmR.Check) & "', " & snbmR.depositKumak & ", " & snbmR.depositRest & ", '" & sqlText(snbmR.Name) & "', '0', '" & sqlText(snbmR.inUser) & "', '', DATE_FORMAT(now(),'%Y%m%d%H%i%s'), '', '', '', '', '', '' ) "
        My_EXECUTE(myCon, cmdTxt, WSREC.DBDir)

    End Sub

    ''' <summary>
    ''' Orders lines ascending by the trimmed string hCode &amp; mCode &amp; Yakgu &amp; yCode, from
    ''' index 1. Slot i is compared with each later slot; on a swap b1Code takes the new key, so
    ''' slot i ends with the smallest remaining key. Example: keys B, C, A become A, C, B after i=1,
    ''' then A, B, C after i=2.
    ''' </summary>
    Private Sub slSort(slbR() As ModMedihome.slbRecord)

        Dim oSlbR As ModMedihome.slbRecord
        Dim b1Code As String
        Dim b2Code As String
        Dim i As Integer
        Dim j As Integer

        For i = 1 To UBound(slbR) - 1
            With slbR(i)
                b1Code = .hCode & .mCode & .Yakgu & .yCode
                For j = i + 1 To UBound(slbR)
                    With slbR(j)
                        b2Code = .hCode & .mCode & .Yakgu & .yCode
                        If Trim(b1Code) > Trim(b2Code) Then
                            oSlbR = slbR(j)
                            slbR(j) = slbR(i)
                            slbR(i) = oSlbR
                            b1Code = b2Code
                        End If
                    End With
                Next
            End With
        Next
    End Sub

    ''' <summary>
    ''' Builds one section "0" list row for a card payment of sunapkumak, taking the next seq for
    ''' the batch. restKumak starts at sunapkumak and the same amount is subtracted, so it ends at 0
    ''' and Check is "2". snblAdd then writes 0 and '2' onto the batch.
    ''' </summary>
    Private Sub ToSnbl(ByRef osnblR As ModMedihome.snblRecord, snBPR As ModMedihome.snBPayRecord, snbAuto As Double, sunapkumak As Double, Optional ByRef advanceRest As Double = 0, Optional depositMinusTrue As Boolean = False)

        Dim data1 As DataTable
        Dim SqlTxt As String
        Dim nCashKumak As Double
        Dim minapKumak As Double


        osnblR.cashKumak = 0
        osnblR.cashYongKumak = 0
        osnblR.cardKumak = sunapkumak
        osnblR.dcKumak = 0
        osnblR.restKumak = sunapkumak
        osnblR.sdcKumak = 0
        osnblR.snbAuto = snbAuto
        osnblR.Section = "0"
        osnblR.Seq = snblSeqSeek(snbAuto, osnblR.Section)
        osnblR.Snymd = snBPR.Snymd
        osnblR.Sunapgu = snBPR.Sunapgu
        osnblR.Tongyn = snBPR.Tongyn

        ' The advance amount is capped at what this row pays. For example, 7000 against a 5000
        ' card row becomes 5000.
        minapKumak = snBPR.advanceMinusKumak
        nCashKumak = osnblR.cashKumak + osnblR.cashYongKumak + osnblR.cardKumak
        If minapKumak > nCashKumak Then
            minapKumak = nCashKumak
        End If
        osnblR.restKumak -= sunapkumak
        If osnblR.restKumak = 0 Then
            osnblR.Check = "2"
        Else
            osnblR.Check = "1"
        End If

        ' Runs only when depositMinusTrue is set and advanceRest is not negative, and uses the
        ' smaller of the advance amount and the balance. Example: balance 3000 with 5000 wanted
        ' gives depositKumak 3000 and depositRest 0. The new balance is handed back through ByRef
        ' advanceRest.
        If advanceRest >= 0 And depositMinusTrue Then
            If minapKumak > advanceRest Then
                osnblR.depositKumak = advanceRest
                osnblR.depositRest = 0
            Else
                osnblR.depositKumak = minapKumak
                osnblR.depositRest = advanceRest - minapKumak
            End If
            advanceRest = osnblR.depositRest
        End If
        ' Sums the earlier section "0" rows of this batch that are not marked dc '1'. The query
        ' runs before snblAdd inserts the new row, so that row is excluded. IFNULL turns an empty
        ' set into zeros, so one row comes back.
        SqlTxt = String.Format(" SELECT IFNULL(SUM(snbl_cashkumak), 0) AS cashkumak, IFNULL(SUM(snbl_cashyongkumak), 0) AS cashyongkumak, 
                    IFNULL(SUM(snbl_cardkumak), 0) AS cardkumak, IFNULL(SUM(snbl_dckumak + snbl_sdckumak), 0) AS dckumak FROM snbatchlist 
                    WHERE snbl_snbauto = {0}
                    And snbl_section = '0' 
                    AND snbl_dc <> '1' ", osnblR.snbAuto)

        data1 = My_SELECT(myCon, SqlTxt, WSREC.DBDir)

        If data1.Rows.Count > 0 Then
            ' The aliases are lowercase, but DataTable column lookup ignores case when names are
            ' unique, so "cashKumak" finds cashkumak.
            osnblR.prevCashKumak = data1.Rows(0).Item("cashKumak")
            osnblR.prevCashYongKumak = data1.Rows(0).Item("cashYongKumak")
            osnblR.prevCardKumak = data1.Rows(0).Item("cardKumak")
            osnblR.prevDcKumak = data1.Rows(0).Item("dcKumak")
        End If

        data1 = Nothing
    End Sub

    ''' <summary>
    ''' Reads the batch by key and stores it in BatchInfo. It widens Symd and Eymd to cover the
    ''' batch's Fymd and Lymd, adds the amount totals unless Index is "2", and always adds restKumak
    ''' to WonsunapKumak. If the read fails it returns False, and neither snBPR nor BatchInfo is
    ''' changed.
    ''' </summary>
    Private Function snbToSn(ByRef snBPR As ModMedihome.snBPayRecord, snbAuto As Double) As Boolean

        Dim oSNB2R As ModMedihome.snb2Record
        oSNB2R = New ModMedihome.snb2Record
        If Not snbReadFromAuto(oSNB2R, snbAuto) Then
            snbToSn = False
            Exit Function
        End If
        BatchInfo = oSNB2R
        If Trim(snBPR.Symd) = "" Then
            snBPR.Symd = oSNB2R.Fymd
        Else
            ' Dates are compared as trimmed strings. For example, a Symd later than Fymd is pulled
            ' back to Fymd, and a blank Symd simply takes Fymd.
            If Trim(snBPR.Symd) > Trim(oSNB2R.Fymd) Then
                snBPR.Symd = oSNB2R.Fymd
            End If
        End If
        If Trim(snBPR.Eymd) = "" Then
            snBPR.Eymd = oSNB2R.Lymd
        Else
            If Trim(snBPR.Eymd) < Trim(oSNB2R.Lymd) Then
                snBPR.Eymd = oSNB2R.Lymd
            End If
        End If
        snBPR.Jongbl = oSNB2R.Jongbl
        Select Case Trim(oSNB2R.Index)
            Case "2" '없음

            Case Else
                ' Val converts the stored Ilsu, so a blank or non-numeric value counts as 0.
                snBPR.Ilsu = Val(snBPR.Ilsu) + oSNB2R.Ilsu
                snBPR.chongKumak = snBPR.chongKumak + oSNB2R.chongKumak
                snBPR.chungKumak = snBPR.chungKumak + oSNB2R.chungKumak
                snBPR.BoninKumak = snBPR.BoninKumak + oSNB2R.bonKumak
                snBPR.bigupKumak = snBPR.bigupKumak + oSNB2R.bigupKumak
                snBPR.jangKumak = snBPR.jangKumak + oSNB2R.jangKumak
                snBPR.daebulKumak = snBPR.daebulKumak + oSNB2R.daebulKumak
                snBPR.SanghanKumak = snBPR.SanghanKumak + oSNB2R.sangKumak
                snBPR.all100 = snBPR.all100 + oSNB2R.all100
                snBPR.Chong = snBPR.Chong + oSNB2R.Chong
                snBPR.bChung = snBPR.bChung + oSNB2R.bChung
                snBPR.aChong = snBPR.aChong + oSNB2R.aChong
                snBPR.bChong = snBPR.bChong + oSNB2R.bChong
                snBPR.jiwonKumak = snBPR.jiwonKumak + oSNB2R.jiwonKumak
                snBPR.pregKumak = snBPR.pregKumak + oSNB2R.pregKumak
                snBPR.pregBigup = snBPR.pregBigup + oSNB2R.pregBigup
                snBPR.drugMargin = snBPR.drugMargin + oSNB2R.drugMargin
                snBPR.sChong = snBPR.sChong + oSNB2R.sChong
                ' addBigup is added only for batches of Kind "1", and Val turns its text into a
                ' number.
                If Trim(oSNB2R.Kind) = "1" Then
                    snBPR.addBigup = snBPR.addBigup + Val(oSNB2R.addBigup)

                End If
                snBPR.notPayKumak += oSNB2R.notPayKumak

        End Select
        snBPR.WonsunapKumak = snBPR.WonsunapKumak + oSNB2R.restKumak
        snbToSn = True


    End Function

    ''' <summary>
    ''' Adds the batch summary into stbR: the hkR slots 1 to 34 field by field, then the totals.
    ''' bonIndex is replaced rather than summed. It returns False with stbR unchanged when no
    ''' summary is found, and paymentChartAdd ignores the result.
    ''' </summary>
    Private Function stbToSt(ByRef stbR As ModMedihome.stbRecord, snbAuto As Double) As Boolean

        Dim oStbR As ModMedihome.stbRecord
        Dim i As Integer

        oStbR = New ModMedihome.stbRecord
        If Not stbReadFromAuto(oStbR, snbAuto) Then
            stbToSt = False
            Exit Function
        End If
        For i = 1 To 34
            stbR.hkR(i).Bon = stbR.hkR(i).Bon + oStbR.hkR(i).Bon
            stbR.hkR(i).Chung = stbR.hkR(i).Chung + oStbR.hkR(i).Chung
            stbR.hkR(i).All100 = stbR.hkR(i).All100 + oStbR.hkR(i).All100 '전부담
            stbR.hkR(i).Bigup = stbR.hkR(i).Bigup + oStbR.hkR(i).Bigup
        Next

        '최장본인을 한번만 한다
        stbR.bonIndex = oStbR.bonIndex
        stbR.Ilsu = stbR.Ilsu + oStbR.Ilsu
        stbR.sChong = stbR.sChong + oStbR.sChong
        stbR.chongKumak = stbR.chongKumak + oStbR.chongKumak
        stbR.bonKumak = stbR.bonKumak + oStbR.bonKumak
        stbR.chungKumak = stbR.chungKumak + oStbR.chungKumak
        stbR.bigupKumak = stbR.bigupKumak + oStbR.bigupKumak
        stbR.jangKumak = stbR.jangKumak + oStbR.jangKumak
        stbR.jiwonKumak = stbR.jiwonKumak + oStbR.jiwonKumak
        stbR.allKumak = stbR.allKumak + oStbR.allKumak
        stbR.allChongKumak = stbR.allChongKumak + oStbR.allChongKumak
        stbR.aChongKumak = stbR.aChongKumak + oStbR.aChongKumak
        stbR.bChongKumak = stbR.bChongKumak + oStbR.bChongKumak
        stbR.bChungKumak = stbR.bChungKumak + oStbR.bChungKumak
        stbR.pregKumak = stbR.pregKumak + oStbR.pregKumak
        stbR.pregBigup = stbR.pregBigup + oStbR.pregBigup
        stbR.daebulKumak = stbR.daebulKumak + oStbR.daebulKumak
        stbR.sangKumak = stbR.sangKumak + oStbR.sangKumak
        stbR.drugMargin = stbR.drugMargin + oStbR.drugMargin

        stbToSt = True


    End Function

    ''' <summary>
    ''' Reads the batch's item lines in slb_seq order and merges each into slR through slAdd. When
    ''' there are no lines it returns False and slR is untouched; the caller ignores the result.
    ''' </summary>
    Private Function slbToSl(ByRef slR() As ModMedihome.slbRecord, snbAuto As Double) As Boolean

        Dim cmdTxt As String
        Dim rs As DataTable

        cmdTxt = " SELECT * FROM slbatch "
        cmdTxt = cmdTxt & " WHERE slb_snbauto = " & snbAuto & " "
        cmdTxt = cmdTxt & " ORDER BY slb_seq ASC "

        rs = My_SELECT(myCon, cmdTxt, WSREC.DBDir)
        If rs.Rows.Count = 0 Then
            rs = Nothing
            slbToSl = False
            Exit Function
        End If

        Dim oSlbR As ModMedihome.slbRecord
        For Each dr As DataRow In rs.Rows
            oSlbR = slbReadFromRs(dr)

            slAdd(slR, oSlbR)
        Next

        rs = Nothing
        slbToSl = True

    End Function

    ''' <summary>
    ''' Merges a line into slR when all eleven key fields concatenate to the same trimmed string. A
    ''' match adds Chongto and Kumak to the existing entry; otherwise the line is appended at the
    ''' end. For example, two lines with the same codes and unit price become one entry with summed
    ''' quantity and amount.
    ''' </summary>
    Private Sub slAdd(ByRef slR() As ModMedihome.slbRecord, slbR As ModMedihome.slbRecord)

        Dim i As Integer
        Dim JJ As Integer
        Dim b1Code As String
        Dim b2Code As String
        Dim find As Boolean

        find = False

        b1Code = slbR.ysCode & slbR.Yakgu & slbR.hCode & slbR.mCode & slbR.Gasan & slbR.Gu & slbR.Wecode & slbR.Ilto & slbR.Haesu & slbR.hToyak & slbR.Danga

        For i = 1 To UBound(slR)
            With slR(i)
                b2Code = .ysCode & .Yakgu & .hCode & .mCode & .Gasan & .Gu & .Wecode & .Ilto & .Haesu & .hToyak & .Danga
                If Trim(b1Code) = Trim(b2Code) Then
                    slR(i).Chongto = slR(i).Chongto + slbR.Chongto
                    slR(i).Kumak = slR(i).Kumak + slbR.Kumak
                    find = True
                    Exit For
                End If
            End With
        Next
        If Not find Then
            JJ = UBound(slR) + 1
            ReDim Preserve slR(JJ)
            slR(JJ) = slbR
        End If
    End Sub

    ''' <summary>
    ''' 연동 결재시 기존 결재 데이터와 비교하여 다른 사용자가 먼저 결제 했는지를 검증
    ''' </summary>
    ''' <param name="restKumak"></param>
    ''' <param name="snbAuto"></param>
    ''' <returns>현재 결제 가능 금액과 화면에 표시된 결재 가능 금액이 같으면 False, 서로 다르면 True 반환</returns>
    Friend Function minapKumakChanged(restKumak As Double, snbAuto As Double) As Boolean
        ' -1 marks "no batch row found". In that case isChanged stays False and the payment is not
        ' blocked here.
        Dim snbRestKumak = -1.0
        Dim qry = $"
            SELECT snb_restkumak FROM snbatch WHERE snb_auto = {snbAuto}"
        Dim data = My_SELECT(myCon, qry, WSREC.DBDir)
        If data.Rows.Count > 0 Then
            snbRestKumak = data.Rows(0)("snb_restkumak")
        End If
        data.Dispose()

        ' This is an exact Double comparison. A screen showing 50000 against a stored 30000
        ' returns True, shows the message and stops paymentChartAdd.
        Dim isChanged = snbRestKumak > -1 AndAlso restKumak <> snbRestKumak

        If isChanged Then
            Msg("다른 사용자가 이미 수납한 기록이 있습니다. 다시 조회하여 진행하세요.", MessageBoxButtons.OK, 1, "")
        End If

        Return isChanged

    End Function

    ''' <summary>
    ''' Sums the remaining balance of section '0' deposits that are not marked dc '1', for the given
    ''' kind and chart. itAuto 0 includes every entry and a blank Ymd includes every date. With Ymd
    ''' set, dayPlus True counts deposits up to and including that day, and False counts only
    ''' earlier days.
    ''' </summary>
    Friend Function depositRestSeek(snbmKind As String, Chart As String, Optional itAuto As Double = 0, Optional Ymd As String = "", Optional dayPlus As Boolean = False) As Double

        '환자 예치금 총 남은 금액 수진자키 까지
        Dim rs As DataTable
        Dim Sqlstr As String
        Sqlstr = " SELECT IFNULL(SUM(snbm_depositrest), 0) AS depositrest FROM snbatchmoney "
        Sqlstr = Sqlstr & " WHERE snbm_section = '0' "
        Sqlstr = Sqlstr & " AND snbm_kind = '" & sqlText(snbmKind) & "' "
        Sqlstr = Sqlstr & " AND snbm_chart = '" & sqlText(Chart) & "' "
        If itAuto <> 0 Then
            Sqlstr = Sqlstr & " AND snbm_itauto = " & itAuto & " "
        End If
        If Trim(Ymd) <> "" Then
            If dayPlus Then
                Sqlstr = Sqlstr & " AND snbm_ymd <= '" & sqlText(Ymd) & "' "
            Else
                Sqlstr = Sqlstr & " AND snbm_ymd < '" & sqlText(Ymd) & "' "
            End If
        End If
        Sqlstr = Sqlstr & " AND snbm_dc <> '1' "

        rs = My_SELECT(myCon, Sqlstr, WSREC.DBDir)

        ' IFNULL makes the SUM return a single 0 row when nothing matches, so the zero-row branch
        ' is only a fallback.
        If rs.Rows.Count = 0 Then
            depositRestSeek = 0
        Else
            depositRestSeek = rs.Rows(0).Item("depositRest")
        End If
        rs = Nothing
    End Function

End Class
