' Builds one HistorySN receipt record from a single DataRow of visit data. It copies the
' identifiers and dates, turns the visit and type codes into the labels and codes that HistorySN
' holds, and calls InsureDetail and JongblDetail where the type code needs more detail. It then
' looks up the doctor and department in effect on the treatment end date, and fills the amount
' fields from different column sets depending on the Jh flag. SqlLiteral escapes every value put
' into that lookup query.
Imports mileRio.modServer
Imports Newtonsoft.Json
Imports pelnodexModCommon.modCommon
Imports pelnodexMiddleware

Partial Public Class Server
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' When Jh is nonzero, the row must also carry the st_ columns. When Jh is zero, those amount
    ''' fields are set to empty strings, and TRTAmt01 comes from sn_boninkumak instead.
    ''' </summary>
    Private Function HsnReadFromDR(dR As DataRow, Jh As Integer) As HistorySN
        With HsnReadFromDR
            .SnSaup = dR("sn_saup")
            .Chart = dR("sn_chart")
            .Suname = dR("sn_suname")
            .SnAuto = dR("sn_auto")
            .SnJymd = dR("sn_jymd")

            ' Only "1" and "2" set RcptGB; any other value leaves it at its default.
            Select Case dR("sn_weibgu")
                Case "1"
                    .RcptGB = "입원"
                Case "2"
                    .RcptGB = "외래"
            End Select

            .RcptID = dR("sn_number")
            .TRTYmd = dR("sn_jymd")
            .TRTSymd = dR("sn_fymd")
            .TRTEymd = dR("sn_lymd")

            ' Codes outside 04 to 09 leave InsureType and InsureTypeCD unset, and so do unlisted
            ' sub-codes inside 04 and 05.
            Select Case dR("sn_yuhyung")
                Case "04"
                    Dim SnSaup As String = dR("sn_saup")
                    Dim Chart As String = dR("sn_chart")
                    Dim SnWeibgu As String = dR("sn_weibgu")
                    Dim SnJymd As String = dR("sn_jymd")
                    Dim ItAuto As String = ""
                    Dim InsureType As String
                    InsureType = InsureDetail(SnSaup, Chart, SnWeibgu, SnJymd, ItAuto)
                    ' An empty result and "0" both map to P01, so a missing detail code is treated
                    ' like code "0".
                    Select Case InsureType
                        Case ""
                            .InsureType = "건강보험"
                            .InsureTypeCD = "P01"
                        Case "0"
                            .InsureType = "건강보험"
                            .InsureTypeCD = "P01"
                        Case "1"
                            .InsureType = "공상"
                            .InsureTypeCD = "P04"
                        Case "4"
                            .InsureType = "보훈위탁진료 요양기관의 보훈 국비환자(건강보험)"
                            .InsureTypeCD = "P06"
                        Case "7"
                            .InsureType = "보훈위탁진료 요양기관의 보훈 국비환자(상이처, 무자격자)"
                            .InsureTypeCD = "P07"
                        Case "C"
                            .InsureType = "차상위 희귀질환 본인부담경감대상자"
                            .InsureTypeCD = "P08"
                        Case "E"
                            .InsureType = "차상위 만성질환, 18세미만 본인부담경감대상자"
                            .InsureTypeCD = "P09"
                        Case "G"
                            .InsureType = "긴급복지 의료지원대상자"
                            .InsureTypeCD = "P11"
                        Case "H"
                            .InsureType = "희귀난치성질환 지원대상자"
                            .InsureTypeCD = "P12"
                    End Select
                Case "05"
                    Dim SnSaup As String = dR("sn_saup")
                    Dim Chart As String = dR("sn_chart")
                    Dim SnWeibgu As String = dR("sn_weibgu")
                    Dim SnJymd As String = dR("sn_jymd")
                    Dim ItAuto As String = ""
                    Dim InsureType As String

                    InsureType = InsureDetail(SnSaup, Chart, SnWeibgu, SnJymd, ItAuto)
                    Dim Jongblelt As String = JongblDetail(ItAuto, SnSaup, SnWeibgu, Chart, SnJymd, dR("sn_jongbl"))
                    ' An InsureDetail result of "4" wins over the sn_jongbl classification.
                    ' Otherwise Jongblelt decides: "1" and "2" share P01, and "4" and "9" share
                    ' P05.
                    Select Case InsureType
                        Case "4"
                            .InsureType = "보훈위탁진료 요양기관의 보훈 국비환자(건강보험)"
                            .InsureTypeCD = "P06"
                        Case Else
                            Select Case Jongblelt
                                Case "1"
                                    .InsureType = "급여1종"
                                    .InsureTypeCD = "P01"
                                Case "2"
                                    .InsureType = "급여2종"
                                    .InsureTypeCD = "P01"
                                Case "4"
                                    .InsureType = "행려"
                                    .InsureTypeCD = "P05"
                                Case "9"
                                    .InsureType = "외국인"
                                    .InsureTypeCD = "P05"
                            End Select
                    End Select
                Case "06"
                    .InsureType = "일반"
                    .InsureTypeCD = "P05"
                Case "07"
                    .InsureType = "자동차보험"
                    .InsureTypeCD = "P02"
                Case "08"
                    .InsureType = "산재보험"
                    .InsureTypeCD = "P03"
                Case "09"
                    .InsureType = "100%"
                    .InsureTypeCD = "P05"
            End Select

            Dim SQL As String

            ' TRTEymd fills all three date placeholders. A doctor row counts when its start is on
            ' or before that date and it either ends on or after it or has an empty end. Sorting
            ' by doctor_ymd descending puts the latest matching start in row 0.
            SQL = String.Format(" SELECT a.doctor_meonheo, a.doctor_name, b.kt_code, b.kt_myung 
                         FROM doctor a, kt b WHERE a.doctor_kwamok = substr(b.kt_code, 3, 2) And Left(kt_code, 2) = '16' 
                         AND ((doctor_ymd <= '{0}' AND doctor_jungji >= '{1}') OR ( doctor_ymd <= '{2}' AND doctor_jungji = ''))
                         AND  doctor_etc3 <> '1'  AND doctor_code = '{3}' ORDER BY doctor_code ASC, doctor_ymd DESC ", SqlLiteral(.TRTEymd), SqlLiteral(.TRTEymd), SqlLiteral(.TRTEymd), SqlLiteral(dR("sn_jinchal")))

            Dim dt As DataTable
            dt = My_SELECT(myCon, SQL, WSREC.DBDir)
            ' With no match, all four fields get empty strings, so a stale value never survives.
            If (dt.Rows.Count <> 0) Then
                .DeptNM = dt.Rows(0).Item("kt_myung")
                .DeptCD = JinRyoCodeChg(dt.Rows(0).Item("kt_code"))
                .DoctorNM = dt.Rows(0).Item("doctor_name")
                .DoctorNumber = dt.Rows(0).Item("doctor_meonheo")
            Else
                .DeptNM = ""
                .DeptCD = ""
                .DoctorNM = ""
                .DoctorNumber = ""
            End If

            If Jh <> 0 Then
                .TRTAmt01 = dR("st_gchong")
                .UpLimitAmt = dR("st_sanghan")
                ' For example, gchong 10000, sanghan 2000, gchongall 3000, s_chong 0 and bchong
                ' 500 give 10000 - 2000 + 3000 + 0 + 500 = 11500. Val turns non-numeric text into
                ' 0.
                .PATAMT = Val(dR("st_gchong")) - Val(dR("st_sanghan")) + Val(dR("st_gchongall")) + Val(dR("st_s_chong")) + Val(dR("st_bchong"))
                .OwnAmt = dR("st_gchong")
                .ChungKumak = dR("st_gchongchung")
                .All100 = dR("st_gchongall")
                .SpcAmt = dR("st_s_chong")
                .BigupKumak = dR("st_bchong")
            Else
                .TRTAmt01 = dR("sn_boninkumak")
                .UpLimitAmt = ""
                ' PATAMT is empty here, so Val gives 0 later, and AmtToPay becomes the negative of
                ' KiNapKumak (for example, -5000 when 5000 was already paid).
                .PATAMT = ""
                .OwnAmt = ""
                .ChungKumak = ""
                .All100 = ""
                .SpcAmt = ""
                .BigupKumak = ""
            End If

            .TRTAmt02 = dR("sn_chongkumak")
            ' Adds the three already-paid columns, each read through Val, so blank columns count
            ' as 0.
            .KiNapKumak = Val(dR("sn_kicash")) + Val(dR("sn_kicard")) + Val(dR("sn_kicashyong"))
            .DCKumak = dR("sn_dckumak")
            .DCSayu = dR("sn_dcsayu")
            .MisuKumak = dR("sn_misukumak")
            .MisuSayu = dR("sn_misusayu")
            ' For example, PATAMT 11500 minus KiNapKumak 4000 gives 7500.
            .AmtToPay = Val(.PATAMT) - Val(.KiNapKumak)
            ' Adds the card, cash and sn_cashyongkumak columns, each read through Val.
            .PayAmt = Val(dR("sn_card")) + Val(dR("sn_cash")) + Val(dR("sn_cashyongkumak"))
        End With
    End Function

    ''' <summary>
    ''' Convert.ToString turns DBNull into an empty string. Backslashes are doubled first, then
    ''' single quotes, so a\b'c becomes a\\b''c for use inside a quoted SQL literal.
    ''' </summary>
    Private Shared Function SqlLiteral(value As Object) As String
        Return Convert.ToString(value).Replace("\", "\\").Replace("'", "''")
    End Function
End Class
