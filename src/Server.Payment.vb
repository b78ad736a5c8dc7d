Imports MySql.Data.MySqlClient

Partial Public Class Server

    ''' <summary>
    ''' stbRecord.hkR(1 to 34) in the order stbReadFromRs fills them; each item x is stored as
    ''' st_g&lt;x&gt;, st_g&lt;x&gt;chung, st_g&lt;x&gt;all, st_b&lt;x&gt; and st_s_&lt;x&gt;.
    ''' </summary>
    Private Shared ReadOnly ReceiptItems As String() = {"", "jin", "ib1", "ib2", "ib", "diet", "toyak2", "toyak1", "jusa2", "jusa1", "machi",
        "susul", "lab", "xray", "xraychiryo", "jaeryo", "ihak", "jong", "blood", "ct", "mri", "pet", "sono", "bo", "kita", "ldrg", "hansisul",
        "hanmulri", "hanchupyak", "below", "np", "ldrgchong", "wdrg", "drg", "chong"}

    ''' <summary>
    ''' Issues the receipt of a card payment made in the app: the receipt row in sn&lt;yyyy&gt; of the
    ''' payment date, its amounts by item (st&lt;yyyy&gt;) and lines (sl&lt;yyyy&gt;), and the card
    ''' approval in medisunap. snAuto gets the new receipt key. All or nothing: False when any of it
    ''' cannot be written.
    ''' </summary>
    Private Function youngsuCall(snPR As ModMedihome.snBPayRecord, stbR As ModMedihome.stbRecord, slbR() As ModMedihome.slbRecord, User As pelnodexVarSetup.clsVarSetup.userRecord,
                                 halbu As String, snbAuto As Double, sunapkumak As Double, Retcd As String, AprvNo As String, AprvYmd As String, AprvTime As String,
                                 AprvAmt As String, AcquireCD As String, Vanretmsg As String, DcAmt As String, PayID As String, ByRef snAuto As Double) As Boolean
        ' Snymd's year chooses the sn, st and sl tables that receive the rows.
        Dim year = Strings.Left(snPR.Snymd, 4)
        Dim tr As MySqlTransaction = Nothing
        Try
            ' TableExist runs before BeginTransaction, so its work is outside the rollback below.
            For Each t In {"sn", "st", "sl"}
                TableExist(myCon, "", WSREC.DBDir, t & year)
            Next
            ' The database is switched before the transaction starts, so the unqualified table
            ' names, medisunap included, resolve in DBDir.
            myCon.ChangeDatabase(WSREC.DBDir)
            tr = myCon.BeginTransaction()
            ' The receipt number is the year table's highest plus 1. An empty table gives 1, and a
            ' maximum of 41 gives 42.
            Dim number = ParamCommand(tr, $" SELECT IFNULL(MAX(sn_number), 0) + 1 FROM sn{year} ", {}).ExecuteScalar()
            With snPR
                Dim sn = ParamCommand(tr, $" INSERT INTO sn{year} (sn_saup, sn_weibgu, sn_chart, sn_suname, sn_yuhyung, sn_jinchal, sn_jongbl, sn_bscode, sn_number,
                    sn_ymd, sn_time, sn_jymd, sn_jauto, sn_fymd, sn_lymd, sn_sunapgu, sn_magamgu, sn_chongkumak, sn_chungkumak, sn_boninkumak, sn_bigupkumak,
                    sn_cash, sn_card, sn_cashyongkumak, sn_kicash, sn_kicard, sn_kicashyong, sn_dckumak, sn_dcsayu, sn_misukumak, sn_misusayu, sn_hbymd,
                    sn_user, sn_comname, sn_etc7)
                    VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, @p18, @p19, @p20,
                    @p21, @p22, @p23, @p24, @p25, @p26, @p27, @p28, @p29, @p30, @p31, @p32, @p33, @p34) ",
                    { .Saup, .Weibgu, .Chart, .Suname, .Yuhyung, .Jinchal, .Jongbl, .bsCode, number, .Snymd, Date.Now.ToString("HHmmss"), .Jymd, .JAuto, .Symd, .Eymd,
                      .Sunapgu, .Magamgu, .chongKumak, .chungKumak, .BoninKumak, .bigupKumak, .Cash, .Card, .cashYongKumak, .KiCash, .KiCard, .KiCashYong,
                      .dcKumak, .dcSayu, .misuKumak, .misuSayu, .Hbymd, User.ID, .ComputerName, .JobGubun})
                sn.ExecuteNonQuery()
                ' The auto-increment key of the new sn row goes back to the caller through snAuto.
                ' It also links the st, sl and medisunap rows below.
                snAuto = sn.LastInsertedId
            End With

            ' snAuto and sangKumak take @p0 and @p1. The 34 items add 5 values each, which makes
            ' 172 parameters in all.
            Dim columns As New List(Of String) From {"st_snauto", "st_sanghan"}
            Dim values As New List(Of Object) From {snAuto, stbR.sangKumak}
            ' ReceiptItems(0) is blank and never used. Items start at 1, as hkR does.
            For i = 1 To 34
                Dim x = ReceiptItems(i)
                ' For example, x "jin" gives st_gjin, st_gjinchung, st_gjinall, st_bjin and
                ' st_s_jin. The values are added in the same order.
                columns.AddRange({$"st_g{x}", $"st_g{x}chung", $"st_g{x}all", $"st_b{x}", $"st_s_{x}"})
                values.AddRange({stbR.hkR(i).Bon, stbR.hkR(i).Chung, stbR.hkR(i).All100, stbR.hkR(i).Bigup, stbR.hkR(i).selectKumak})
            Next
            ' Each placeholder is made from its value's position, so it matches the names
            ' ParamCommand gives.
            ParamCommand(tr, $" INSERT INTO st{year} ({String.Join(", ", columns)}) VALUES ({String.Join(", ", values.Select(Function(v, i) "@p" & i))}) ", values.ToArray()).ExecuteNonQuery()

            ' Index 0 is empty, so an array with upper bound 0 writes no lines. sl_seq is the loop
            ' index, so the sequence follows the order slSort left.
            For i = 1 To UBound(slbR)
                With slbR(i)
                    ParamCommand(tr, $" INSERT INTO sl{year} (sl_snauto, sl_seq, sl_yscode, sl_ycode, sl_ysmyung, sl_yakgu, sl_hcode, sl_mcode, sl_gasan, sl_ysgu,
                        sl_gu, sl_wecode, sl_ilto, sl_haesu, sl_chongto, sl_htoyak, sl_danga, sl_kumak, sl_bonkumak, sl_chungkumak, sl_allkumak, sl_selectkumak,
                        sl_bigupkumak, sl_fymd, sl_lymd, sl_ohcode, sl_omcode)
                        VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, @p18, @p19, @p20, @p21,
                        @p22, @p23, @p24, @p25, @p26) ",
                        {snAuto, i, .ysCode, .yCode, .ysMyung, .Yakgu, .hCode, .mCode, .Gasan, .ysGu, .Gu, .Wecode, .Ilto, .Haesu, .Chongto, .hToyak, .Danga, .Kumak,
                         .bonKumak, .chungKumak, .allKumak, .selectKumak, .bigupKumak, .Fymd, .Lymd, .ohCode, .omCode}).ExecuteNonQuery()
                End With
            Next

            ' mh_aprvcancel is always written as '0'. Val turns AprvAmt and DcAmt into numbers and
            ' reads only a leading numeric part, so "12a" gives 12.
            ParamCommand(tr, " INSERT INTO medisunap (mh_payid, mh_chart, mh_snauto, mh_snbauto, mh_ymd, mh_retcd, mh_aprvno, mh_aprvymd, mh_aprvtime, mh_aprvamt,
                mh_halbu, mh_acquirecd, mh_vanretmsg, mh_dcamt, mh_aprvcancel) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, '0') ",
                {PayID, snPR.Chart, snAuto, snbAuto, snPR.Snymd, Retcd, AprvNo, AprvYmd, AprvTime, Val(AprvAmt), halbu, AcquireCD, Vanretmsg, Val(DcAmt)}).ExecuteNonQuery()
            ' Nothing is committed until the sn, st, sl and medisunap rows have all been written.
            tr.Commit()
            Return True
        Catch ex As MySqlException
            ' tr is Nothing when the failure comes before BeginTransaction, so the null check is
            ' needed.
            tr?.Rollback()
            Return False
        End Try
    End Function

End Class
