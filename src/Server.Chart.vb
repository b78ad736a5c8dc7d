' Registers a patient visit (a jd row) and reads payment and admission records for a chart,
' running SQL text through My_SELECT and My_EXECUTE on myCon with WSREC.DBDir. JupsuOK first
' settles the DrBohum flag, either from the chart's wj row or from QualifySeek, which may also
' lead to a bh row through bhInsert. It then refuses a duplicate visit for today, closes a
' matching same-day reservation in yk, and writes the jd row. The snbatch and sd lookups copy what
' they find into the shared SnbRecord structure or the SdRecords array, which callers read after
' the call returns. ibwonIngSeek checks whether an it row covers a date, and SqlEscape prepares
' string values for single-quoted SQL literals.
Imports pelnodexModCommon
Partial Public Class Server
    Inherits Form

    ''' <summary>
    ''' ReturnCode values: 1 means the visit was written, 3 means the reserved department or
    ''' deptCD could not be resolved, 4 means a visit is already open today, 5 means the eligibility
    ''' result was 0. Jinchal is ByVal, so a switch to the reserved department is not seen by the
    ''' caller.
    ''' </summary>
    Public Function JupsuOK(Chart As String, Name As String, Jinchal As String, regNum As String, yuhyung As String, Chymd As String, Kwamok As String, ByRef ReturnCode As Integer) As Boolean
        Dim mySQL As String
        Dim myTable As DataTable
        ' today is the local clock's yyyyMMdd and feeds BabyCheck and QualifySeek; the jd and yk
        ' queries below use the database's DATE_FORMAT(now()) instead.
        Dim today As String = Format(Date.Now, "yyyyMMdd")
        Dim saup As String,
             maejuk As String = "",
             DrBohum As Boolean, maejukDeptCD As String = "",
             deptCD As String = "",
              naiGaesan As String,
             becomeTime As String, WeibInfo As String = ""
        Dim 소견자료 As String = ""
        ' saupNo becomes jd_saup. deptCD is compared with the reserved department's.
        Dim drInfo = DoctorRepository.GetDoctorInfo(Jinchal)
        saup = drInfo.saupNo
        deptCD = drInfo.deptCD
        Dim babyCheckFlag As String
        Dim motherChart As String = ""
        Dim motherYymd As String = ""
        ' motherChart and motherYymd start empty and are handed to MotherSeek only when BabyCheck
        ' returns "1"; otherwise QualifySeek receives them empty with babyCheckFlag "0".
        If BabyCheck(regNum, today) = "1" Then
            babyCheckFlag = "1"
            MotherSeek(Chart, motherChart, motherYymd)
        Else
            babyCheckFlag = "0"
        End If
        ' naiGaesan first carries the trimmed Yoyangno of the WKSREC entry for saup into
        ' QualifySeek, and is replaced by the NaiGaesan2 result before the jd row is written.
        naiGaesan = Trim(WKSREC(saup).Yoyangno)


        ' With no cert code, no cert password, or Setup61 equal to "N", QualifySeek is skipped and
        ' DrBohum is taken from the chart's wj row. Because Or does not short-circuit, all three
        ' tests are evaluated.
        If BaseListR.접수실.certCode = "" Or BaseListR.접수실.certPwd = "" Or WSREC.Setup61 = "N" Then
            '부양의 요건을 확인 할수 없는 경우 부양대상자 자격확인 조회를 못해오는 경우 무조건 세대주 부양으로 간주한다.
            mySQL = " SELECT wj_etc14 FROM wj WHERE wj_chart = '" & SqlEscape(Chart) & "' "
            myTable = My_SELECT(myCon, mySQL, WSREC.DBDir)
            If myTable.Rows.Count <> 0 Then
                ' wj_etc14 "1" or yuhyung "05" sets DrBohum; otherwise any non-empty GongsangSeek
                ' result sets it. When the chart has no wj row, DrBohum is False.
                If myTable.Rows(0)("wj_etc14") = "1" Or yuhyung = "05" Then
                    DrBohum = True
                Else
                    If GongsangSeek(regNum, Name) <> "" Then DrBohum = True Else DrBohum = False
                End If
            Else
                DrBohum = False
            End If
        Else
            ' Result 1 clears DrBohum and may record bh data, 2 sets DrBohum, and 0 ends with
            ' ReturnCode 5 before anything is written. Any other value falls through with DrBohum
            ' still at its default False.
            Dim iResult As Integer = QualifySeek(regNum, Name, saup, naiGaesan, today, Jinchal, babyCheckFlag, motherYymd,
                                motherChart, yuhyung)
            Select Case iResult
                Case 1 '자격에 문제가 없는 경우
                    ' For yuhyung "04", GongsangSeek is called and its return value is discarded.
                    If yuhyung = "04" Then GongsangSeek(regNum, Name)
                    DrBohum = False
                    소견자료 = JagyokSeek(Name, regNum)
                    ' JagyokSeek's result is split on "/", and it needs at least five fields.
                    ' These go to bhInsert in order as Yuhyung, Saupkiho, Sisulkiho, Jongbl and
                    ' Chart, followed by regNum and Name.
                    If 소견자료 <> "" Then
                        Dim 자격배열() As String = Split(소견자료, "/")
                        bhInsert(자격배열(0), 자격배열(1), 자격배열(2), 자격배열(3), 자격배열(4), regNum, Name)
                    End If
                Case 2 '자격에 문제 있고 부양은 아닌 경우
                    DrBohum = True
                Case 0
                    ReturnCode = 5
                    Return False
                Case Else

            End Select
        End If


        ' An existing visit today for the same chart, department and type, with jd_check below '4'
        ' and not '2', blocks registration with ReturnCode 4. These comparisons are on strings.
        mySQL = String.Format(" SELECT * FROM jd 
                     WHERE jd_chart = '{0}'
                     AND jd_jinchal = '{1}'
                     AND jd_yuhyung = '{2}'
                     AND jd_check < '4' 
                     AND jd_check <> '2'
                     AND jd_ymd = DATE_FORMAT(now(), '%Y%m%d') ", SqlEscape(Chart), SqlEscape(Jinchal), SqlEscape(yuhyung))
        myTable = My_SELECT(myCon, mySQL, WSREC.DBDir)
        If myTable.Rows.Count = 0 Then
            ' Today's reservations for the chart that are neither closed (yk_check) nor cancelled
            ' (yk_dc) are the only ones considered.
            mySQL = String.Format(" SELECT * FROM yk
                         WHERE yk_ykymd =  DATE_FORMAT(now(), '%Y%m%d') 
                         AND yk_chart = '{0}'
                         AND yk_dc <> '1'
                         AND yk_check <> '1' ", SqlEscape(Chart))
            myTable = My_SELECT(myCon, mySQL, WSREC.DBDir)
            If myTable.Rows.Count <> 0 Then
                ' maejuk becomes Jinchal when any row's yk_jinchal equals it, and otherwise the
                ' first row's yk_jinchal. For rows A and B with Jinchal B, the first pass sets A,
                ' then the second pass matches, sets B and exits.
                For ii = 0 To myTable.Rows.Count - 1
                    If Jinchal = myTable.Rows(ii)("yk_jinchal") = True Then
                        maejuk = Jinchal
                        Exit For
                    Else
                        maejuk = myTable.Rows(0)("yk_jinchal")
                    End If
                Next ii
                ' drInfo is reused here for the reservation's doctor, while saup and deptCD keep
                ' the values looked up for the caller's Jinchal.
                drInfo = DoctorRepository.GetDoctorInfo(maejuk)
                ' In VB an empty string equals Nothing, so both a Nothing and an empty deptCD
                ' leave maejukDeptCD as "".
                If drInfo.deptCD <> Nothing Then maejukDeptCD = drInfo.deptCD
                ' deptCD is checked only here, when a reservation exists. Without one the visit is
                ' written even when deptCD is empty.
                If maejukDeptCD = "" Or deptCD = "" Then
                    ' Returning here leaves every reservation untouched and writes no jd row.
                    ReturnCode = 3 '진료과 의사명 확인불능
                    Return False
                End If
                ' When the doctor and department match, that reservation is closed by setting both
                ' yk_check and yk_dc to '1'.
                If maejuk = Jinchal And maejukDeptCD = deptCD Then
                    mySQL = String.Format(" UPDATE yk SET yk_check = '1', yk_dc = '1'
                                     WHERE yk_chart = '{0}'
                                     AND yk_ykymd = DATE_FORMAT(now(), '%Y%m%d') 
                                     AND yk_jinchal = '{1}' ", SqlEscape(Chart), SqlEscape(Jinchal))
                    My_EXECUTE(myCon, mySQL, WSREC.DBDir)
                ElseIf maejuk <> Jinchal And maejukDeptCD = deptCD Then
                    mySQL = String.Format(" UPDATE yk SET yk_check = '1', yk_dc = '1' 
                                     WHERE yk_chart = '{0}'
                                     AND yk_ykymd = DATE_FORMAT(now(), '%Y%m%d') 
                                     AND yk_jinchal = '{1}' ", SqlEscape(Chart), SqlEscape(maejuk))
                    My_EXECUTE(myCon, mySQL, WSREC.DBDir)
                    Jinchal = maejuk
                ElseIf maejuk <> Jinchal And maejukDeptCD <> deptCD Then
                End If
            End If

            ' Spaces are removed from NaiGaesan2's result, which becomes jd_nai. WeibInfo, empty
            ' before this call, is what is written to jd_sex.
            naiGaesan = Replace(NaiGaesan2(Format(DateTime.Now, "yyyyMMdd"), regNum, WeibInfo), " ", "")
            becomeTime = Format(Date.Now(), "HHmmss")

            ' The VALUES list is built in three parts: this fixed part ending at jd_yewe, then the
            ' jd_qualify value chosen below, then the tail from jd_revisit on. jd_jumin is written
            ' empty. REPLACE INTO overwrites any jd row that has the same primary or unique key.
            mySQL = String.Format(" REPLACE INTO jd (
                        jd_ymd, jd_time, jd_chart, jd_jinchal, jd_saup, jd_check, jd_suname, jd_jumin, jd_sex,
                        jd_nai, jd_boryu, jd_yuhyung, jd_chymd, jd_sayu, jd_username, jd_er, jd_chojae, jd_gongsang, jd_yewe, 
                        jd_qualify, jd_revisit, jd_etc1, jd_etc2, jd_etc3, jd_indate, jd_etc4, jd_etc20 )
                        VALUES (
                        DATE_FORMAT(now(), '%Y%m%d'), '{0}', '{1}', '{2}', '{3}', '0', '{4}', '', '{5}',
                        '{6}', '0', '{7}', '{8}', '', 'Medihome', '', '1', '0', '', ", SqlEscape(becomeTime), SqlEscape(Chart), SqlEscape(Jinchal), SqlEscape(saup), SqlEscape(Name), SqlEscape(WeibInfo), SqlEscape(naiGaesan), SqlEscape(yuhyung), SqlEscape(Chymd))

            ' jd_qualify is 'Y' unless Setup61 is "Y". With "Y" and missing cert data it is 'P'
            ' when DrBohum is set and 'Y' otherwise. With cert data present it is 'N' for yuhyung
            ' "05" or DrBohum, and 'Y' otherwise.
            If UCase(WSREC.Setup61) = "Y" Then
                If BaseListR.접수실.certCode = "" Or BaseListR.접수실.certPwd = "" Then
                    If DrBohum Then
                        mySQL = mySQL & " 'P', "
                    ElseIf Not DrBohum Then
                        mySQL = mySQL & " 'Y', "
                    End If
                Else
                    If yuhyung = "05" Or DrBohum Then
                        mySQL = mySQL & " 'N', "
                    ElseIf yuhyung <> "05" And Not DrBohum Then
                        mySQL = mySQL & " 'Y', "
                    End If
                End If
            Else
                mySQL = mySQL & " 'Y', "
            End If
            ' The tail sets jd_revisit to 'Y', jd_etc1 to Kwamok, jd_etc2 to '0', jd_indate to the
            ' server timestamp and jd_etc20 to '1', which closes the parenthesis opened above.
            mySQL = mySQL & String.Format(" 'Y', '{0}', '0', '', DATE_FORMAT(now(),'%Y%m%d%H%i%s'), '', '1') ", SqlEscape(Kwamok))
            My_EXECUTE(myCon, mySQL, WSREC.DBDir)
            ReturnCode = 1
            Return True
        Else
            ReturnCode = 4
            Return False
        End If
    End Function
    ''' <summary>
    ''' Writes one bh row for the chart that is passed in, which here is the fifth field of
    ''' JagyokSeek's string and not JupsuOK's Chart. It attaches the wj_auto of that chart's wj row
    ''' and stamps the row with today and the user 'kiosk'.
    ''' </summary>
    Private Sub bhInsert(Yuhyung As String, Saupkiho As String, Sisulkiho As String, Jongbl As String, Chart As String,
                         Jumin As String, Suname As String)
        Dim mySQL As String
        Dim today As String = Date.Now.ToString("yyyyMMdd")
        Dim wjAuto As Integer

        mySQL = $" SELECT wj_auto FROM wj where wj_chart = '{SqlEscape(Chart)}' "
        Dim wjTable = My_SELECT(myCon, mySQL, WSREC.DBDir)
        ' wjAuto stays 0 when the chart has no wj row, and that 0 is written to bh_wjauto.
        If wjTable.Rows.Count <> 0 Then
            wjAuto = wjTable.Rows(0)("wj_auto")
            wjTable = Nothing
        End If

        Dim bhData As BhModel
        With bhData
            .chart = Chart
            .chymd = today
            .wjauto = wjAuto
            .yuhyung = Yuhyung
            .saupkiho = Saupkiho
            ' kwange is always "05", and the fields set to "" here are written as empty literals.
            .kwange = "05"
            .piboname = Suname
            .pibojumin = Jumin
            ' Sisulkiho goes to jungno for yuhyung "04" and to okymd for "05". Any other type
            ' leaves both Nothing, and SqlEscape turns them into empty strings.
            If .yuhyung = "04" Then
                .jungno = Sisulkiho
                .okymd = ""
            ElseIf .yuhyung = "05" Then
                .jungno = ""
                .okymd = Sisulkiho
            End If
            .jongbl = Jongbl
            .upchemyung = ""
            .sungkiho = ""
            .sagoymd = ""
            .acceptno = ""
            .vouchno = ""
        End With
        ' NULL for bh_auto lets the database assign the key. Placeholder {7} is not quoted because
        ' Encryptsql's output is inserted exactly as it is returned. bh_enctype takes
        ' WSREC.Setup237 as given.
        mySQL = String.Format("
                REPLACE INTO bh( 
                  bh_auto, bh_wjauto, bh_chart, bh_chymd, bh_yuhyung, bh_saupkiho, 
                  bh_kwange, bh_piboname, bh_pibojumin, bh_jungno, bh_jongbl, bh_upchemyung, 
                  bh_sungkiho, bh_sagoymd, bh_okymd, bh_username, bh_acceptno, bh_vouchno,
                bh_enctype
                ) VALUES ( 
                NULL, '{0}', '{1}', '{2}','{3}', '{4}', 
                '{5}', '{6}', {7}, '{8}', '{9}','{10}', 
                '{11}', '{12}', '{13}', 'kiosk', '{14}', '{15}',
                '{16}' ) ",
                            bhData.wjauto,
                            SqlEscape(bhData.chart),
                            SqlEscape(bhData.chymd),
                            SqlEscape(bhData.yuhyung),
                            SqlEscape(bhData.saupkiho),
                            SqlEscape(bhData.kwange),
                            SqlEscape(bhData.piboname),
                            Encryptsql(SqlEscape(bhData.pibojumin)),
                            SqlEscape(bhData.jungno),
                            SqlEscape(bhData.jongbl),
                            SqlEscape(bhData.upchemyung),
                            SqlEscape(bhData.sungkiho),
                            SqlEscape(bhData.sagoymd),
                           SqlEscape(bhData.okymd),
                           SqlEscape(bhData.acceptno),
                           SqlEscape(bhData.vouchno),
                        WSREC.Setup237)
        My_EXECUTE(myCon, mySQL, WSREC.DBDir)
    End Sub
    ''' <summary>
    ''' Returns True when some it row for the chart starts on or before Ymd and either its it_gubun
    ''' is not '2' or its it_teymd is on or after Ymd. Ibymd then gets the first returned row's
    ''' it_ibymd. Dates compare as strings, so Ymd must be in the same fixed-width form as the
    ''' stored values. Ibymd is not changed when False is returned.
    ''' </summary>
    Public Function ibwonIngSeek(Chart As String, Ymd As String, ByRef Ibymd As String) As Boolean
        Dim mySQL As String
        mySQL = String.Format(" SELECT it_ibymd FROM it
                     WHERE it_chart = '{0}' 
                     AND it_ibymd <= '{1}' 
                     and (it_gubun <> '2' OR (it_gubun = '2' AND it_teymd >= '{2}' ))", SqlEscape(Chart), SqlEscape(Ymd), SqlEscape(Ymd))
        Dim myTable = My_SELECT(myCon, mySQL, WSREC.DBDir)
        If myTable.Rows.Count = 0 Then
            Return False
        Else
            ' Appending "" turns a DBNull into an empty string before Trim.
            Ibymd = Trim(myTable.Rows(0)("it_ibymd") & "")
            Return True
        End If
    End Function
    Public Function snbSearchAll(Chart As String) As Boolean
        ' Aggregates with no GROUP BY fold every matching batch for the chart into one row, so the
        ' loop fills SnbRecord once with totals. sunapKumak gets the summed remaining balance, and
        ' fymd to lymd spans all batches. With no such batch that one row is all NULL.
        Dim mySQL As String = String.Format("  SELECT snb_suname, snb_chart, snb_jinchal, sum(snb_chongkumak) as chongkumak,
                             sum(snb_chungkumak) as chungkumak,
                             sum(snb_bonkumak) as bonkumak,
                             sum(snb_restkumak) as snkumak,    
                             sum(snb_bigupkumak) as bigupkumak,
                             min(snb_fymd) as fymd,
                             max(snb_lymd) as lymd,
                             doctor_myung, doctor_name, doctor_meonheo
                             FROM snbatch, doctor
                             WHERE snb_jinchal = doctor_code 
                             AND doctor_jungji = ''
                             AND snb_chart = '{0}'
                             AND snb_check <> '2' 
                             AND snb_restkumak <> 0
                             AND snb_dc <> '1' ", SqlEscape(Chart))
        Dim myTable = My_SELECT(myCon, mySQL, WSREC.DBDir)
        ' The IsDBNull test on snb_chart recognises the all-NULL aggregate row, so a chart with no
        ' outstanding batch returns False.
        If myTable.Rows.Count <> 0 AndAlso Not IsDBNull(myTable.Rows(0)("snb_chart")) Then
            For Each eRow As DataRow In myTable.Rows
                ' SnbRecord is shared, and snbAuto, snbYmd and Sdckumak are not set here, so they
                ' keep whatever an earlier call left in them.
                With SnbRecord
                    .Chart = eRow("snb_chart")
                    .Jinchal = eRow("snb_jinchal")
                    .Weibgu = "1"
                    .DRname = eRow("doctor_name")
                    .DRmyung = eRow("doctor_myung")
                    .DRcode = eRow("doctor_meonheo")
                    .sunapKumak = eRow("snkumak")
                    .boninKumak = eRow("bonkumak")
                    .ChongKumak = eRow("chongkumak")
                    .ChunguKumak = eRow("chungkumak")
                    .BigupKumak = eRow("bigupkumak") '빅업금액중
                    .fymd = eRow("fymd")
                    .lymd = eRow("lymd")
                    .Suname = eRow("snb_suname")
                End With
            Next
            Return True
        Else
            Return False
        End If


    End Function
    ''' <summary>
    ''' Uses the same filters as snbSearchAll narrowed to one snb_auto, and copies that row's own
    ''' amounts without summing. It also sets snbAuto, snbYmd and Sdckumak. snbAuto is formatted
    ''' into the SQL as an unquoted number.
    ''' </summary>
    Public Function snbSearchDetail(Chart As String, snbAuto As Double) As Boolean

        Dim mySQL As String = String.Format("  SELECT snb_auto, snb_suname, snb_chart, snb_jinchal, snb_chongkumak, snb_dckumak,
                      snb_chungkumak, snb_bonkumak, snb_restkumak, snb_bigupkumak,
                      snb_ymd, snb_fymd, snb_lymd,
                      doctor_myung, doctor_name, doctor_meonheo
                      FROM snbatch, doctor 
                      WHERE snb_jinchal = doctor_code 
                      AND doctor_jungji = ''
                      AND snb_chart = '{0}'
                      AND snb_auto = {1}
                      AND snb_check <> '2' 
                      AND snb_restkumak <> 0
                      AND snb_dc <> '1' ", SqlEscape(Chart), snbAuto)
        Dim myTable = My_SELECT(myCon, mySQL, WSREC.DBDir)
        If myTable.Rows.Count <> 0 Then
            ' If several rows came back, each would overwrite SnbRecord and the last one would
            ' remain.
            For Each eRow As DataRow In myTable.Rows
                With SnbRecord
                    .Chart = eRow("snb_chart")
                    .Jinchal = eRow("snb_jinchal")
                    .Weibgu = "1"
                    .DRname = eRow("doctor_name")
                    .DRmyung = eRow("doctor_myung")
                    .DRcode = eRow("doctor_meonheo")
                    .sunapKumak = eRow("snb_restkumak")
                    .boninKumak = eRow("snb_bonkumak")
                    .ChongKumak = eRow("snb_chongkumak")
                    .ChunguKumak = eRow("snb_chungkumak")
                    .BigupKumak = eRow("snb_bigupkumak") '빅업금액중
                    .Suname = eRow("snb_suname")
                    .snbAuto = eRow("snb_auto")
                    .snbYmd = eRow("snb_ymd")
                    .fymd = eRow("snb_fymd")
                    .lymd = eRow("snb_lymd")
                    .Sdckumak = eRow("snb_dckumak")
                End With
            Next
            Return True
        Else
            Return False
        End If


    End Function
    ''' <summary>
    ''' Looks for an sd row by date, time, chart and amount. The joined doctor must be valid on
    ''' sdYmd: either not stopped and starting on or before that day, or starting on or before it
    ''' and stopped on or after it. The jinchal argument is not placed in the query.
    ''' </summary>
    Public Function SDsearchDetail(Chart As String, sdYmd As String, sdTime As String, jinchal As String, sunapkumak As String) As Boolean
        Dim mySQL As String
        mySQL = String.Format(" SELECT sd_chart, sd_suname, sd_weibgu, sd_jinchal, doctor_myung, doctor_name, doctor_meonheo,
                     sd_sunapkumak, sd_boninkumak, sd_chongkumak, sd_chungkumak, sd_bigupkumak, sd_ymd, sd_time 
                     FROM sd, doctor WHERE sd_jinchal = doctor_code AND sd_ymd = '{0}' AND sd_time = '{1}'
                     AND sd_chart = '{2}' AND sd_sunapkumak = '{3}'
                     AND (( doctor_jungji = '' AND doctor_ymd <= '{4}' ) 
                     OR ( doctor_jungji <> '' AND doctor_ymd <= '{5}' AND doctor_jungji >= '{6}')) 
                     order by sd_ymd DESC ", SqlEscape(sdYmd), SqlEscape(sdTime), SqlEscape(Chart), SqlEscape(sunapkumak), SqlEscape(sdYmd), SqlEscape(sdYmd), SqlEscape(sdYmd))
        Dim myTable = My_SELECT(myCon, mySQL, WSREC.DBDir)
        If myTable.Rows.Count <> 0 Then
            ' ReDim Preserve resizes SdRecords to a single element while keeping element 0, which
            ' every matching row then overwrites, so the last row returned wins.
            ReDim Preserve SdRecords(0)
            For Each eRow As DataRow In myTable.Rows
                With SdRecords(0)
                    .Chart = eRow("sd_chart")
                    .Jinchal = eRow("sd_jinchal")
                    .Weibgu = eRow("sd_weibgu")
                    .DRname = eRow("doctor_name")
                    .DRmyung = eRow("doctor_myung")
                    .DRcode = eRow("doctor_meonheo")
                    .sunapKumak = eRow("sd_sunapkumak")
                    .boninKumak = eRow("sd_boninkumak")
                    .ChongKumak = eRow("sd_chongkumak")
                    .ChunguKumak = eRow("sd_chungkumak")
                    .BigupKumak = eRow("sd_bigupkumak")
                    .sdYmd = eRow("sd_ymd")
                    .sdTime = eRow("sd_time")
                    .Suname = eRow("sd_suname")

                End With
            Next
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Lists outstanding snbatch batches one per row into SdRecords and returns how many were
    ''' written, or 0 when there are none, in which case SdRecords is left as it was. The snb_ymd
    ''' range is applied only when both Symd and Eymd are non-empty, and both ends are inclusive
    ''' string comparisons.
    ''' </summary>
    Public Function SnBsearch(Chart As String, Optional Symd As String = "", Optional Eymd As String = "") As Integer
        Dim mySQL As String = String.Format("  SELECT snb_auto, snb_suname, snb_chart, snb_jinchal, snb_chongkumak, snb_dckumak,
                      snb_chungkumak, snb_bonkumak, snb_restkumak, snb_bigupkumak,
                      snb_ymd, snb_fymd, snb_lymd,
                      doctor_myung, doctor_name, doctor_meonheo
                      FROM snbatch, doctor 
                      WHERE snb_jinchal = doctor_code 
                      AND doctor_jungji = ''
                      AND snb_chart = '{0}'
                      AND snb_check <> '2' 
                      AND snb_restkumak <> 0
                      AND snb_dc <> '1' ", SqlEscape(Chart))
        If Symd <> "" And Eymd <> "" Then
            mySQL = mySQL & String.Format(" AND snb_ymd >= '{0}' AND snb_ymd <= '{1}'", SqlEscape(Symd), SqlEscape(Eymd))
        End If
        Dim myTable = My_SELECT(myCon, mySQL, WSREC.DBDir)
        ' tempCount starts at 0, serves as the next SdRecords index, and ends as the return value.
        Dim tempCount As Integer
        If myTable.Rows.Count <> 0 Then
            ' The array is sized to exactly the row count. Preserve keeps existing entries up to
            ' that length, but each kept index is overwritten in the loop.
            ReDim Preserve SdRecords(myTable.Rows.Count - 1)

            For Each eRow As DataRow In myTable.Rows
                With SdRecords(tempCount)
                    .Chart = eRow("snb_chart")
                    .Jinchal = eRow("snb_jinchal")
                    .Weibgu = "1"
                    .DRname = eRow("doctor_name")
                    .DRmyung = eRow("doctor_myung")
                    .DRcode = eRow("doctor_meonheo")
                    .sunapKumak = eRow("snb_restkumak")
                    .boninKumak = eRow("snb_bonkumak")
                    .ChongKumak = eRow("snb_chongkumak")

                    .ChunguKumak = eRow("snb_chungkumak")
                    .BigupKumak = eRow("snb_bigupkumak") '빅업금액중

                    .sdckumak = eRow("snb_dckumak")
                    .sdYmd = eRow("snb_ymd")
                    ' sdTime is cleared because batches carry no time, which keeps values from an
                    ' earlier SDsearchDetail call out of these entries.
                    .sdTime = ""
                    .Suname = eRow("snb_suname")
                    .snbAuto = eRow("snb_auto")

                    tempCount += 1
                End With
            Next
        End If
        Return tempCount
    End Function
    ''' <summary>
    ''' Returns the value with quotes and backslashes escaped by MySqlHelper.EscapeString, for use
    ''' inside single-quoted literals. Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function SqlEscape(value As String) As String
        If value Is Nothing Then Return ""
        Return Global.MySql.Data.MySqlClient.MySqlHelper.EscapeString(value)
    End Function
End Class
