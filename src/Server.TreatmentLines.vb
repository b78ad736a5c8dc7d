' Two Server helpers turn database rows into report records. Hsn4ReadFromDR builds a HistorySN4
' header for one visit row: patient, insurance category, doctor, hospital and diagnosis. For this
' it calls InsureDetail and JongblDetail, runs a doctor query through My_SELECT on myCon, and
' reads hospital details from the WKSREC entry chosen by the row's jr_saup. Hsn3ReadFromDR works
' only on its row: it sorts a charge line into a category name and code by sl_hcode and sl_omcode,
' then copies its amounts. Each returns a new object and writes nothing back.
Imports pelnodexModCommon.PatBlock
Imports pelnodexModCommon.DateAdd
Imports System.Data.OleDb
Imports pelnodexModCommon.LocInfoTable
Imports pelnodexModCommon.PatInfoBlock1
Imports pelnodexModCommon.SendEmail
Imports pelnodexModCommon.Jundal
Imports pelnodexModCommon.TimeKyolsan
Imports pelnodexModCommon.modCommon
Imports MySql.Data.MySqlClient
Imports System.Convert
Imports System.Data.Common
Imports System.IO.Path

Partial Public Class Server
    Inherits Form

    ''' <summary>
    ''' jr_ymd is expected as an eight-character yyyymmdd string, since it is cut into parts for
    ''' TrtYmd and compared as text against the doctor date columns in the query below.
    ''' </summary>
    Private Function Hsn4ReadFromDR(dR As DataRow) As HistorySN4
        Dim hsn4 As HistorySN4
        hsn4 = New HistorySN4
        Dim strSql As String
        Dim jrYmd As String = DR("jr_ymd")

        hsn4.Auto = DR("jr_auto")
        hsn4.PatId = DR("jr_chart")
        hsn4.PatNM = DR("jr_suname")

        ' Values of jr_yuhyung not listed here, and results the nested selects do not list, leave
        ' InSureTypeNM and InSureTypeCD at their HistorySN4 defaults.
        Select Case DR("jr_yuhyung")
            Case "04"
                Dim itauto As String = ""
                ' Only the InsureDetail result is used in this branch, and an empty string is
                ' handled the same as "0".
                Select Case CStr(InsureDetail(DR("jr_saup"), DR("jr_chart"), DR("jr_weibgu"), DR("jr_ymd"), itauto))
                    Case "", "0"
                        hsn4.InSureTypeNM = "건강보험"
                        hsn4.InSureTypeCD = "P01"
                    Case "1"
                        hsn4.InSureTypeNM = "공상"
                        hsn4.InSureTypeCD = "P04"
                    Case "4"
                        hsn4.InSureTypeNM = "보훈위탁진료 요양기관의 보훈 국비환자(건강보험)"
                        hsn4.InSureTypeCD = "P06"
                    Case "7"
                        hsn4.InSureTypeNM = "보훈위탁진료 요양기관의 보훈 국비환자(상이처, 무자격자)"
                        hsn4.InSureTypeCD = "P07"
                    Case "C"
                        hsn4.InSureTypeNM = "차상위 희귀질환 본인부담경감대상자"
                        hsn4.InSureTypeCD = "P08"
                    Case "E"
                        hsn4.InSureTypeNM = "차상위 만성질환, 18세미만 본인부담경감대상자"
                        hsn4.InSureTypeCD = "P09"
                    Case "G"
                        hsn4.InSureTypeNM = "긴급복지 의료지원대상자"
                        hsn4.InSureTypeCD = "P11"
                    Case "H"
                        hsn4.InSureTypeNM = "희귀난치성질환 지원대상자"
                        hsn4.InSureTypeCD = "P12"
                End Select
            Case "05"
                Dim itauto As String = ""
                ' InsureDetail runs before JongblDetail, and both take itauto.
                Dim imsiGu As String = InsureDetail(DR("jr_saup"), DR("jr_chart"), DR("jr_weibgu"), DR("jr_ymd"), itauto)
                Dim imsiSt As String = JongblDetail(itauto, DR("jr_saup"), DR("jr_weibgu"), DR("jr_chart"), DR("jr_ymd"), DR("jr_jongbl"))
                ' A result of "4" from InsureDetail wins over whatever JongblDetail returned;
                ' otherwise JongblDetail decides, e.g. imsiGu "0" with imsiSt "2" gives 급여2종 with
                ' P01. Several names share one code, such as P01 for both 1종 and 2종.
                Select Case imsiGu
                    Case "4"
                        hsn4.InSureTypeNM = "보훈위탁진료 요양기관의 보훈 국비환자(건강보험)"
                        hsn4.InSureTypeCD = "P06"
                    Case Else
                        Select Case imsiSt
                            Case "1"
                                hsn4.InSureTypeNM = "급여1종"
                                hsn4.InSureTypeCD = "P01"
                            Case "2"
                                hsn4.InSureTypeNM = "급여2종"
                                hsn4.InSureTypeCD = "P01"
                            Case "4"
                                hsn4.InSureTypeNM = "행려"
                                hsn4.InSureTypeCD = "P05"
                            Case "9"
                                hsn4.InSureTypeNM = "외국인"
                                hsn4.InSureTypeCD = "P05"
                        End Select
                End Select
            Case "06"
                hsn4.InSureTypeNM = "일반"
                hsn4.InSureTypeCD = "P05"
            Case "07"
                hsn4.InSureTypeNM = "자동차보험"
                hsn4.InSureTypeCD = "P02"
            Case "08"
                hsn4.InSureTypeNM = "산재보험"
                hsn4.InSureTypeCD = "P03"
            Case "09"
                hsn4.InSureTypeNM = "100%"
                hsn4.InSureTypeCD = "P05"
        End Select

        ' The doctor's department must equal characters 3-4 of a kt_code that begins with '16'.
        ' The visit date must fall in the doctor's active range, where an empty doctor_jungji
        ' counts as open-ended, and rows with doctor_etc3 = '1' are dropped. Dates compare as
        ' text, so they rely on yyyymmdd order, and doctor_ymd DESC puts the latest record for the
        ' code first.
        strSql = $" SELECT a.doctor_meonheo, a.doctor_name, b.kt_code, b.kt_myung 
                         FROM doctor a, kt b WHERE a.doctor_kwamok = substr(b.kt_code, 3, 2) And Left(kt_code, 2) = '16' 
                         AND ((doctor_ymd <= '{jrYmd}' AND doctor_jungji >= '{jrYmd}') OR ( doctor_ymd <= '{jrYmd}' AND doctor_jungji = ''))
                         AND  doctor_etc3 <> '1'  AND doctor_code = '{DR("jr_jinchal")}' ORDER BY doctor_code ASC, doctor_ymd DESC "
        Dim dt As DataTable = My_SELECT(myCon, strSql, WSREC.DBDir)

        ' Only the first row is read, which by the ordering is the newest matching record; when
        ' nothing matches, both fields are set to empty strings rather than left unset.
        If dt.Rows.Count <> 0 Then
            hsn4.DoctorNM = dt.Rows(0)("doctor_name")
            hsn4.DoctorNo = dt.Rows(0)("doctor_meonheo")
        Else
            hsn4.DoctorNM = ""
            hsn4.DoctorNo = ""
        End If
        ' Turns yyyymmdd into yyyy-mm-dd, e.g. "19850312" becomes "1985-03-12"; a shorter value
        ' gives shortened parts.
        hsn4.BirthYmd = Strings.Left(DR("jr_birthday"), 4) & "-" & Mid(DR("jr_birthday"), 5, 2) & "-" & Mid(DR("jr_birthday"), 7, 2)
        ' Any code other than M or F leaves PatSex unset.
        Select Case DR("jr_sex")
            Case "M"
                hsn4.PatSex = "남성"
            Case "F"
                hsn4.PatSex = "여성"
        End Select
        hsn4.TrtYmd = Strings.Left(DR("jr_ymd"), 4) & "-" & Mid(DR("jr_ymd"), 5, 2) & "-" & Mid(DR("jr_ymd"), 7, 2)
        ' jr_saup "01" to "04" picks WKSREC(1) to WKSREC(4). Phone, fax and email that are Nothing
        ' become empty strings, while SangHo and Yoyangno are copied as they are. Any other
        ' jr_saup leaves every hospital field unset.
        Select Case DR("jr_saup")
            Case "01"
                hsn4.HospNM = WKSREC(1).SangHo
                hsn4.HospCD = WKSREC(1).Yoyangno
                hsn4.HospTel = If(WKSREC(1).TelNo Is Nothing, "", WKSREC(1).TelNo)
                hsn4.HospFax = If(WKSREC(1).FaxNo Is Nothing, "", WKSREC(1).FaxNo)
                hsn4.HospEmail = If(WKSREC(1).EmailAddr Is Nothing, "", WKSREC(1).EmailAddr)
            Case "02"
                hsn4.HospNM = WKSREC(2).SangHo
                hsn4.HospCD = WKSREC(2).Yoyangno
                hsn4.HospTel = If(WKSREC(2).TelNo Is Nothing, "", WKSREC(2).TelNo)
                hsn4.HospFax = If(WKSREC(2).FaxNo Is Nothing, "", WKSREC(2).FaxNo)
                hsn4.HospEmail = If(WKSREC(2).EmailAddr Is Nothing, "", WKSREC(2).EmailAddr)
            Case "03"
                hsn4.HospNM = WKSREC(3).SangHo
                hsn4.HospCD = WKSREC(3).Yoyangno
                hsn4.HospTel = If(WKSREC(3).TelNo Is Nothing, "", WKSREC(3).TelNo)
                hsn4.HospFax = If(WKSREC(3).FaxNo Is Nothing, "", WKSREC(3).FaxNo)
                hsn4.HospEmail = If(WKSREC(3).EmailAddr Is Nothing, "", WKSREC(3).EmailAddr)
            Case "04"
                hsn4.HospNM = WKSREC(4).SangHo
                hsn4.HospCD = WKSREC(4).Yoyangno
                hsn4.HospTel = If(WKSREC(4).TelNo Is Nothing, "", WKSREC(4).TelNo)
                hsn4.HospFax = If(WKSREC(4).FaxNo Is Nothing, "", WKSREC(4).FaxNo)
                hsn4.HospEmail = If(WKSREC(4).EmailAddr Is Nothing, "", WKSREC(4).EmailAddr)
        End Select
        hsn4.DiagCD = DR("jr_skcode")
        Return hsn4
    End Function

    ''' <summary>
    ''' The categories form an ElseIf chain tested from the top, and the first true condition wins.
    ''' Some later branches can be reached only because earlier ones exclude their sl_omcode values.
    ''' </summary>
    Private Function Hsn3ReadFromDR(dr As DataRow) As HistorySN3
        Dim hsn3 As HistorySN3
        hsn3 = New HistorySN3
        ' Row "01" with omcode "32" skips this branch and falls to the 구급차사용료 branch further down.
        If dr("sl_hcode") = "01" And dr("sl_omcode") <> "32" Then
            hsn3.SlCodeNM = "진찰료"
            hsn3.SlCode = "C01"
        ElseIf dr("sl_hcode") = "02" And (Val(dr("sl_omcode")) < 90 Or Val(dr("sl_omcode")) = 99) And dr("sl_omcode") <> "14" And dr("sl_omcode") <> "15" And dr("sl_omcode") <> "16" Then
            hsn3.SlCodeNM = "입원료"
            hsn3.SlCode = "C02"
        ElseIf dr("sl_hcode") = "03" Then
            ' sl_yakgu is compared as a string, so "3" gives C05 and "2" gives C04; longer values
            ' compare character by character.
            If dr("sl_yakgu") >= "3" Then
                hsn3.SlCodeNM = "투약조제(약품료)"
                hsn3.SlCode = "C05"
            Else
                hsn3.SlCodeNM = "투약조제(행위료)"
                hsn3.SlCode = "C04"
            End If
        ElseIf dr("sl_hcode") = "04" Then
            If dr("sl_yakgu") >= "3" Then
                hsn3.SlCodeNM = "주사료(약품료)"
                hsn3.SlCode = "C07"
            Else
                hsn3.SlCodeNM = "주사료(행위료)"
                hsn3.SlCode = "C06"
            End If
        ElseIf dr("sl_hcode") = "05" Then
            hsn3.SlCodeNM = "마취료"
            hsn3.SlCode = "C08"
        ElseIf dr("sl_hcode") = "08" And (Val(dr("sl_omcode")) < 20 Or Val(dr("sl_omcode")) > 32) Then
            hsn3.SlCodeNM = "처치료"
            hsn3.SlCode = "C09"
        ElseIf dr("sl_hcode") = "08" And Val(dr("sl_omcode")) >= 20 And Val(dr("sl_omcode")) <= 29 Then
            hsn3.SlCodeNM = "수술료"
            hsn3.SlCode = "C09"
        ElseIf dr("sl_hcode") = "09" And dr("sl_omcode") <> "30" And dr("sl_omcode") <> "31" And dr("sl_omcode") <> "32" Then
            hsn3.SlCodeNM = "검사료"
            hsn3.SlCode = "C10"
        ElseIf dr("sl_hcode") = "10" And dr("sl_omcode") <> "14" And dr("sl_omcode") <> "20" And dr("sl_omcode") <> "21" And dr("sl_omcode") <> "22" Then
            hsn3.SlCodeNM = "방사선 영상진단료"
            hsn3.SlCode = "C11"
        ElseIf dr("sl_hcode") = "10" And dr("sl_omcode") = "14" Then
            hsn3.SlCodeNM = "핵의학과 영상진단료"
            hsn3.SlCode = "C11"
        ElseIf dr("sl_hcode") = "10" And (dr("sl_omcode") = "20" Or dr("sl_omcode") = "21" Or dr("sl_omcode") = "22") Then
            hsn3.SlCodeNM = "방사선치료"
            hsn3.SlCode = "C12"
        ElseIf dr("sl_hcode") = "06" Then
            hsn3.SlCodeNM = "물리치료료"
            hsn3.SlCode = "C14"
        ElseIf dr("sl_hcode") = "11" Then
            hsn3.SlCodeNM = "CT료"
            hsn3.SlCode = "S01"
        ElseIf dr("sl_hcode") = "12" Then
            hsn3.SlCodeNM = "MRI료"
            hsn3.SlCode = "S02"
        ElseIf dr("sl_hcode") = "09" And (dr("sl_omcode") = "30" Or dr("sl_omcode") = "31" Or dr("sl_omcode") = "32") Then
            hsn3.SlCodeNM = "초음파진단료"
            hsn3.SlCode = "S04"
        ElseIf dr("sl_hcode") = "08" And (dr("sl_omcode") = "30" Or dr("sl_omcode") = "31" Or dr("sl_omcode") = "32") Then
            hsn3.SlCodeNM = "혈액료"
            hsn3.SlCode = "C16"
        ElseIf dr("sl_hcode") = "15" And dr("sl_omcode") = "40" Then
            hsn3.SlCodeNM = "제증명료"
            hsn3.SlCode = "S05"
        ElseIf dr("sl_hcode") = "07" Then
            hsn3.SlCodeNM = "정신요법료"
            hsn3.SlCode = "C15"
        ElseIf dr("sl_hcode") = "15" And dr("sl_omcode") <> "40" Then
            hsn3.SlCodeNM = "기타"
            hsn3.SlCode = "S06"
        ElseIf dr("sl_hcode") = "01" And dr("sl_omcode") = "32" Then
            hsn3.SlCodeNM = "구급차사용료"
            hsn3.SlCode = "S06"
        ElseIf dr("sl_hcode") = "02" And dr("sl_omcode") = "16" Then
            hsn3.SlCodeNM = "1인실입원료"
            hsn3.SlCode = "C021"
        ElseIf dr("sl_hcode") = "02" And (dr("sl_omcode") = "14" Or dr("sl_omcode") = "15") Then
            hsn3.SlCodeNM = "2,3인실 입원료"
            hsn3.SlCode = "C022"
        ElseIf dr("sl_hcode") = "16" Then
            hsn3.SlCodeNM = "식대"
            hsn3.SlCode = "C03"
        Else
            hsn3.SlCodeNM = "기타"
            hsn3.SlCode = "S06"
        End If
        hsn3.SlSugaCD = dr("sl_yscode")
        hsn3.SlEdiCD = dr("sl_ycode")
        hsn3.SlItemNM = dr("sl_ysmyung")
        hsn3.SlUnitPrice = dr("sl_danga")
        ' The count is the product of sl_ilto and sl_chongto, e.g. "3" and "5" give 15. Val reads
        ' non-numeric text as 0, which makes the count 0.
        hsn3.SlItemCnt = Val(dr("sl_ilto")) * Val(dr("sl_chongto"))
        hsn3.SlDays = dr("sl_haesu")
        hsn3.SlInsType = dr("sl_gu")
        hsn3.SlCalcAmt = dr("sl_kumak")
        hsn3.SlOwnAmt = dr("sl_bonkumak")
        hsn3.SlInsurerAmt = dr("sl_chungkumak")
        hsn3.SlAllOwnAmt = dr("sl_allkumak")
        ' Only these two amounts pass through Val and RoundD (with 0, False and an empty string);
        ' all the other amounts are copied straight from the row.
        hsn3.SlSpcAmt = RoundD(Val(dr("sl_selectkumak")), 0, False, "")
        hsn3.SlSpcExAmt = RoundD(Val(dr("sl_bigupkumak")), 0, False, "")
        Return hsn3
    End Function

End Class
