' Answers reception requests for a Windows Forms server class: registering a chart for a
' department, cancelling today's pending registration, finding a prescription key, and right-click
' handling for the tray icon. Every lookup goes through My_SELECT or My_EXECUTE on myCon, picks
' its database name from WSREC, or from WKSREC for a site, and passes compared string values
' through SqlText before splicing them into SQL text. JupsuRequest drives the main path. It loads
' the patient row joined with bh, resolves the department code with doctorJinSearch, and stops
' with code 2 when ibwonIngSeek answers True for today. Otherwise it hands the gathered values to
' JupsuOK and turns the outcome into an integer code. Helpers return results either through ByRef
' parameters or through untyped function values, which stay Nothing when no row matches.
Option Explicit On

Imports System.IO 'DirectoryInfo
Imports System.Net.Sockets
Imports System.Text
Imports MySql.Data
Imports pelnodexVarSetup
Imports pelnodexModCommon.modCommon
Imports ConvenientLib.Lambda
Imports pelnodexLogs.Logs
Imports pelnodexMiddleware
Partial Public Class Server
    Inherits Form

    ''' <summary>
    ''' Escapes a value for use inside single-quoted MySQL literals. If() turns Nothing into an
    ''' empty string first, so EscapeString never receives null.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return Global.MySql.Data.MySqlClient.MySqlHelper.EscapeString(If(value, ""))
    End Function

    ''' <summary>
    ''' When jongbl is passed in, it is returned as is, except that "7" maps to "2". When it is
    ''' empty, the value is read from the database: with weibgu 1 it reads ch_etc2 from ich by
    ''' itauto, otherwise jr_jongbl from the site's monthly visit table. If no row matches, the
    ''' untyped result stays Nothing.
    ''' </summary>
    Private Function JongblDetail(ByVal itauto As String, ByVal Saup As String, ByVal weibgu As String, ByVal chart As String, ByVal jymd As String, ByVal jongbl As String)
        '전역변수 WSClass 사용 금지 현재 변수 모어짐(202003)
        Dim query As String
        Dim RS As DataTable

        If jongbl = "" Then
            ' weibgu is a String compared with the number 1, so VB converts it to a number. "1"
            ' and "01" both match, and a non-numeric value raises InvalidCastException.
            If weibgu = 1 Then
                query = String.Format(" SELECT ch_etc2 FROM ich 
                             WHERE ch_itauto = '{0}'", SqlText(itauto))
                RS = My_SELECT(myCon, query, WSREC.DBDir)
            Else
                ' kSetup11 "Y" makes MisDir the database prefix, and any other value makes it
                ' JinryoDir. The table name is prefix + Saup + ".jr" + the first six characters of
                ' jymd, so Saup "01" with jymd "yyyymmdd" reads table "<prefix>01.jryyyymm".
                If WKSREC(Saup).kSetup11 = "Y" Then
                    query = String.Format(" SELECT jr_jongbl FROM {0}
                             WHERE jr_saup = '{1}'
                             AND jr_ymd = '{2}'
                             AND jr_chart = '{3}' ", WSREC.MisDir & Saup & ".jr" & Microsoft.VisualBasic.Left(jymd, 6), SqlText(Saup), SqlText(jymd), SqlText(chart))
                    RS = My_SELECT(myCon, query, WSREC.MisDir & Saup)
                Else
                    query = String.Format(" SELECT jr_jongbl FROM {0}
                            WHERE jr_saup = '{1}'
                            AND jr_ymd = '{2}'
                            AND jr_chart = '{3}' ", WSREC.JinryoDir & Saup & ".jr" & Microsoft.VisualBasic.Left(jymd, 6), SqlText(Saup), SqlText(jymd), SqlText(chart))
                    RS = My_SELECT(myCon, query, WSREC.JinryoDir & Saup)
                End If
            End If
            ' Only the first matching row is used.
            If RS.Rows.Count <> 0 Then
                JongblDetail = RS.Rows(0)(0)
            End If
        Else
            If jongbl = "7" Then
                JongblDetail = "2"
            Else
                JongblDetail = jongbl
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns jr_gongsang or it_gongsang for a visit, choosing the table with the same weibgu and
    ''' kSetup11 rules as JongblDetail. For weibgu 1 it also writes it_auto back through the ByRef
    ''' itauto. With no row, the result stays Nothing and itauto keeps its incoming value.
    ''' </summary>
    Private Function InsureDetail(ByVal Saup As String, ByVal Chart As String, ByVal weibgu As String, ByVal jymd As String, Optional ByRef itauto As String = "")
        '전역변수 WSClass 사용 금지 현재 변수 모어짐(202003)
        Dim query As String
        Dim RS As DataTable
        If weibgu = 1 Then
            query = String.Format(" SELECT it_auto, it_gongsang FROM it 
                        WHERE it_saup = '{0}'
                        AND it_ibymd = '{1}'
                        AND it_chart = '{2}' ", SqlText(Saup), SqlText(jymd), SqlText(Chart))
            RS = My_SELECT(myCon, query, WSREC.DBDir)
            If RS.Rows.Count <> 0 Then
                itauto = RS.Rows(0)("it_auto")
                InsureDetail = RS.Rows(0)("it_gongsang")
            End If
        Else
            If WKSREC(Saup).kSetup11 = "Y" Then
                query = String.Format(" SELECT jr_gongsang FROM {0}
                             WHERE jr_saup = '{1}'
                             AND jr_ymd = '{2}'
                             AND jr_chart = '{3}' ", WSREC.MisDir & Saup & ".jr" & Microsoft.VisualBasic.Left(jymd, 6), SqlText(Saup), SqlText(jymd), SqlText(Chart))
                RS = My_SELECT(myCon, query, WSREC.MisDir & Saup)
            Else
                query = String.Format(" SELECT jr_gongsang FROM {0}
                            WHERE jr_saup = '{1}'
                            AND jr_ymd = '{2}'
                            AND jr_chart = '{3}' ", WSREC.JinryoDir & Saup & ".jr" & Microsoft.VisualBasic.Left(jymd, 6), SqlText(Saup), SqlText(jymd), SqlText(Chart))
                RS = My_SELECT(myCon, query, WSREC.JinryoDir & Saup)
            End If
            If RS.Rows.Count <> 0 Then
                InsureDetail = RS.Rows(0)("jr_gongsang")
            End If
        End If
    End Function
    ''' <summary>
    ''' Maps a four-digit code starting with "16" to "D" plus its last two digits, but only for
    ''' 01–26, 49–59 and 80–88. For example, "1605" becomes "D05", while "1627" or any other code
    ''' returns an empty string.
    ''' </summary>
    Private Function JinRyoCodeChg(ByVal jinryo As String)
        Select Case jinryo
            Case "1601"
                JinRyoCodeChg = "D01"
            Case "1602"
                JinRyoCodeChg = "D02"
            Case "1603"
                JinRyoCodeChg = "D03"
            Case "1604"
                JinRyoCodeChg = "D04"
            Case "1605"
                JinRyoCodeChg = "D05"
            Case "1606"
                JinRyoCodeChg = "D06"
            Case "1607"
                JinRyoCodeChg = "D07"
            Case "1608"
                JinRyoCodeChg = "D08"
            Case "1609"
                JinRyoCodeChg = "D09"
            Case "1610"
                JinRyoCodeChg = "D10"
            Case "1611"
                JinRyoCodeChg = "D11"
            Case "1612"
                JinRyoCodeChg = "D12"
            Case "1613"
                JinRyoCodeChg = "D13"
            Case "1614"
                JinRyoCodeChg = "D14"
            Case "1615"
                JinRyoCodeChg = "D15"
            Case "1616"
                JinRyoCodeChg = "D16"
            Case "1617"
                JinRyoCodeChg = "D17"
            Case "1618"
                JinRyoCodeChg = "D18"
            Case "1619"
                JinRyoCodeChg = "D19"
            Case "1620"
                JinRyoCodeChg = "D20"
            Case "1621"
                JinRyoCodeChg = "D21"
            Case "1622"
                JinRyoCodeChg = "D22"
            Case "1623"
                JinRyoCodeChg = "D23"
            Case "1624"
                JinRyoCodeChg = "D24"
            Case "1625"
                JinRyoCodeChg = "D25"
            Case "1626"
                JinRyoCodeChg = "D26"
            Case "1649"
                JinRyoCodeChg = "D49"
            Case "1650"
                JinRyoCodeChg = "D50"
            Case "1651"
                JinRyoCodeChg = "D51"
            Case "1652"
                JinRyoCodeChg = "D52"
            Case "1653"
                JinRyoCodeChg = "D53"
            Case "1654"
                JinRyoCodeChg = "D54"
            Case "1655"
                JinRyoCodeChg = "D55"
            Case "1656"
                JinRyoCodeChg = "D56"
            Case "1657"
                JinRyoCodeChg = "D57"
            Case "1658"
                JinRyoCodeChg = "D58"
            Case "1659"
                JinRyoCodeChg = "D59"
            Case "1680"
                JinRyoCodeChg = "D80"
            Case "1681"
                JinRyoCodeChg = "D81"
            Case "1682"
                JinRyoCodeChg = "D82"
            Case "1683"
                JinRyoCodeChg = "D83"
            Case "1684"
                JinRyoCodeChg = "D84"
            Case "1685"
                JinRyoCodeChg = "D85"
            Case "1686"
                JinRyoCodeChg = "D86"
            Case "1687"
                JinRyoCodeChg = "D87"
            Case "1688"
                JinRyoCodeChg = "D88"
            Case Else
                JinRyoCodeChg = ""
        End Select
    End Function
    '트레이아이콘 이벤트 처리부분
    Private Sub NotifyIcon1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseUp

        ' Only a right click reacts. The form is shown and brought to the front before the context
        ' menu opens at the cursor position.
        If e.Button = System.Windows.Forms.MouseButtons.Right Then
            Me.Show()

            Me.Activate() '현재 창을 최상위로.

            Me.MenuStrip.Show(Cursor.Position)

        End If
    End Sub

    Private Sub 종료ToolStripMenuItem_Click(sender As Object, e As System.EventArgs) Handles 종료ToolStripMenuItem.Click
        Me.Dispose()
    End Sub
    '접수시 진료의 과목코드 읽기
    Private Sub RealdoctorJinSearch(ByVal code As String, ByVal ymd As String _
                                    , ByRef DeptNM As String, ByRef DeptCD As String _
                                    , ByRef DRNM As String, ByRef DRCode As String _
                                    , Optional ByRef kwamokcode As String = "")
        ' Finds the doctor with this code whose period covers ymd: doctor_ymd must be on or before
        ' ymd, and doctor_jungji must be on or after ymd or blank. Doctors flagged doctor_etc3 '1'
        ' are excluded. The department comes from kt rows whose code starts with "16" and whose
        ' third and fourth characters equal doctor_kwamok.
        Dim query As String
        Dim dt As DataTable
        query = String.Format(" SELECT a.doctor_myung, a.doctor_code, a.doctor_meonheo, a.doctor_name, b.kt_code, b.kt_myung 
                     FROM doctor a, kt b WHERE a.doctor_kwamok = substr(b.kt_code, 3, 2) And Left(kt_code, 2) = '16' 
                     AND ((doctor_ymd <= '{0}' AND doctor_jungji >= '{1}') OR ( doctor_ymd <= '{2}' AND doctor_jungji = ''))
                     AND  doctor_etc3 <> '1'  AND doctor_code = '{3}' ORDER BY doctor_code ASC, doctor_ymd DESC ", SqlText(ymd), SqlText(ymd), SqlText(ymd), SqlText(code))
        dt = My_SELECT(myCon, query, WSREC.DBDir)
        ' Each pass reads row 0, so the outputs always come from the first row, which is the
        ' newest doctor_ymd under the ORDER BY. With no rows, the ByRef outputs keep their
        ' incoming values. kwamokcode takes the last two characters of kt_code, so "1605" gives
        ' "05".
        For Each r As DataRow In dt.Rows
            DeptNM = dt.Rows(0)("kt_myung")
            DeptCD = dt.Rows(0)("doctor_code")
            DRNM = dt.Rows(0)("doctor_name")
            DRCode = dt.Rows(0)("doctor_meonheo")
            kwamokcode = Microsoft.VisualBasic.Right(dt.Rows(0)("kt_code"), 2)
        Next
    End Sub
    '진료의 과목검색
    Private Sub doctorJinSearch(ByVal code As String _
                                , ByRef DeptNM As String, ByRef DeptCD As String _
                                , ByRef DRNM As String, ByRef DRCode As String _
                                , Optional ByRef kwamokcode As String = "")
        ' Same lookup as RealdoctorJinSearch, but the period is checked against the database
        ' server's current date from now() instead of a passed date.
        Dim query As String
        Dim dt As DataTable
        query = String.Format(" SELECT a.doctor_myung, a.doctor_code, a.doctor_meonheo, a.doctor_name, b.kt_code, b.kt_myung 
                     FROM doctor a, kt b WHERE a.doctor_kwamok = substr(b.kt_code, 3, 2) And Left(kt_code, 2) = '16' 
                    AND (( doctor_jungji = '' AND doctor_ymd <= DATE_FORMAT(now(), '%Y%m%d') ) OR ( doctor_jungji <> '' 
                    And doctor_ymd <= DATE_FORMAT(Now(), '%Y%m%d') AND doctor_jungji >= DATE_FORMAT(now(), '%Y%m%d')))
                    AND doctor_etc3 <> '1'  And doctor_code = '{0}' ORDER BY doctor_code ASC, doctor_ymd DESC ", SqlText(code))
        dt = My_SELECT(myCon, query, WSREC.DBDir)
        ' As above, only row 0 feeds the outputs, and with no match the caller's values are left
        ' unchanged.
        For Each r As DataRow In dt.Rows
            DeptNM = dt.Rows(0)("kt_myung")
            DeptCD = dt.Rows(0)("doctor_code")
            DRNM = dt.Rows(0)("doctor_name")
            DRCode = dt.Rows(0)("doctor_meonheo")
            kwamokcode = Microsoft.VisualBasic.Right(dt.Rows(0)("kt_code"), 2)
        Next
    End Sub
    '진료접수 체크
    Private Function JinryoCloseChk(ByVal code As String, ByVal Ymd As String) As Boolean
        Dim RS As DataTable
        Dim query As String
        ' The current local time as HHmm, for example 14:05 gives "1405". It is compared as text
        ' with the stored times, so the ordering holds only when those times use the same
        ' four-digit form.
        Dim nowTime As String = DateTime.Now().ToString("HHmm")
        ' A closure row for this code and date matches in four cases: it is whole-day ('당일'), the
        ' current time falls in the morning window (start inclusive, end exclusive), it falls in
        ' the afternoon window, or it is a '진료' row and the time is at or after the afternoon end.
        query = String.Format(
          "   SELECT * FROM jinryoclose WHERE jc_code = '{0}' AND jc_ymd = '{1}'
                AND (jc_timegubun = '당일' 
                or (jc_timegubun = '오전' and ('{2}' >= jc_amtimestart and '{3}' < jc_amtimesend))
                or (jc_timegubun = '오후' and ('{4}' >= jc_pmtimestart and '{5}' < jc_pmtimeend ))
                or (jc_timegubun = '진료' and '{6}' >= jc_pmtimeend))  ", SqlText(code), SqlText(Ymd), nowTime, nowTime, nowTime, nowTime, nowTime)
        RS = My_SELECT(myCon, query, WSREC.DBDir)
        ' Any matching closure row makes the result True.
        If RS.Rows.Count <> 0 Then
            JinryoCloseChk = True
        Else
            JinryoCloseChk = False
        End If
    End Function
    ''' <summary>
    ''' Lists every doctor_name and doctor_meonheo for a doctor code active on the server's current
    ''' date. It additionally requires doctor_etc15 to be blank or '1', and sorts by name.
    ''' </summary>
    Private Function DoctorJin1search(ByVal code As String, ByRef DrNM() As String, ByRef DrCode() As String) As Boolean
        Dim query As String
        Dim Rs As DataTable
        query = String.Format(" SELECT a.doctor_myung, a.doctor_code, a.doctor_meonheo, a.doctor_name, kt_myung
                     FROM doctor a, kt b WHERE a.doctor_kwamok = substr(b.kt_code, 3, 2) And Left(kt_code, 2) = '16' 
                    AND (( doctor_jungji = '' AND doctor_ymd <= DATE_FORMAT(now(), '%Y%m%d') ) OR ( doctor_jungji <> '' 
                    And doctor_ymd <= DATE_FORMAT(Now(), '%Y%m%d') AND doctor_jungji >= DATE_FORMAT(now(), '%Y%m%d')))
                    AND doctor_etc3 <> '1'  And doctor_code = '{0}' 
                    AND (doctor_etc15 = '' or doctor_etc15 = '1')
                    ORDER BY doctor_name ASC ", SqlText(code))
        Rs = My_SELECT(myCon, query, WSREC.DBDir)
        Dim i As Int32
        If Rs.Rows.Count <> 0 Then
            ' The arrays are sized to the row count, and i starts at 0. With no rows the
            ' function returns False and leaves both arrays untouched.
            ReDim DrNM(Rs.Rows.Count - 1)
            ReDim DrCode(Rs.Rows.Count - 1)
            For Each r As DataRow In Rs.Rows
                DrNM(i) = r("doctor_name")
                DrCode(i) = r("doctor_meonheo")
                i += 1
            Next
            DoctorJin1search = True
        Else
            DoctorJin1search = False
        End If
    End Function
    '처방전 Key값 전달
    Public Function YkAutoSeek(ByVal Chart As String, ByVal Ymd As String, ByVal Time As String) As String
        ' Builds the query by concatenation. Chart, date and time are each escaped with SqlText.
        Dim strSQL As String = " SELECT * FROM yk "
        strSQL = strSQL & " WHERE yk_chart= '" & SqlText(Chart) & "' "
        strSQL = strSQL & " AND yk_ykymd = '" & SqlText(Ymd) & "' "
        strSQL = strSQL & " AND yk_yktime = '" & SqlText(Time) & "' "

        Dim RS As DataTable = My_SELECT(myCon, strSQL, WSREC.DBDir)


        ' Returns the trimmed yk_auto of the first match. Appending "" turns a DBNull into an
        ' empty string. With no match the integer 0 is converted to the String return type, so
        ' callers get "0".
        If RS.Rows.Count > 0 Then
            YkAutoSeek = Trim(RS.Rows(0)("yk_auto") & "")
        Else
            YkAutoSeek = 0
        End If
        ' The table is disposed once its value has been read.
        RS.Dispose()
    End Function



    ''' <summary>
    ''' Result codes: 1 when JupsuOK returns True, 2 when ibwonIngSeek answers True for today, 3
    ''' when the chart has no wj row joined to a bh row, and otherwise whatever gubun JupsuOK set
    ''' when it returned False.
    ''' </summary>
    Public Function JupsuRequest(ByVal chart As String, ByVal Jinryo As String) As Int32
        '전역변수 WSClass 사용 금지 현재 변수 모어짐(202003)

        Dim ToDay As String = Format(Date.Now, "yyyyMMdd")
        '환자정보
        Dim query As String = String.Format(" SELECT a.*, aes_decrypt(unhex(wj_jumin) , 'AES_KEY_PLACEHOLDER') as wjjumin, b.bh_yuhyung, b.bh_chymd  
                     FROM wj a, bh b
                     WHERE wj_chart = bh_chart
                     AND wj_chart = '{0}' ", SqlText(chart))
        ' Only the first joined row is read. Suname, Chymd and Yuhyung are trimmed, and appending
        ' "" turns DBNull into an empty string.
        Dim rs As DataTable = My_SELECT(myCon, query, WSREC.DBDir)
        If rs.Rows.Count <> 0 Then
            Dim Suname As String = Trim(rs.Rows(0)("wj_suname") & "")
            ' wjjumin comes back from aes_decrypt as bytes and is decoded with the machine's
            ' default encoding, not a fixed one.
            Dim Jumin As String = Encoding.Default.GetString(rs.Rows(0)("wjjumin"))
            Dim Chymd As String = Trim(rs.Rows(0)("bh_chymd") & "")
            Dim Yuhyung As String = Trim(rs.Rows(0)("bh_yuhyung") & "")
            Dim DrNM As String = ""
            Dim DrCode As String = ""
            Dim kwamokcode As String = ""
            Dim DeptNM As String = ""
            Dim DeptCD As String = ""
            Dim Ibwon As String = ""

            ' All the department and doctor outputs are filled, but only kwamokcode reaches
            ' JupsuOK. If no doctor matches Jinryo, kwamokcode stays "".
            doctorJinSearch(Jinryo, DeptNM, DeptCD, DrNM, DrCode, kwamokcode)
            ' This check runs before JupsuOK, so no registration is attempted when ibwonIngSeek
            ' answers True.
            If ibwonIngSeek(chart, ToDay, Ibwon) = True Then
                JupsuRequest = 2
                Exit Function
            End If

            Dim gubun As Int32
            ' JupsuOK sets gubun through its arguments, and that value becomes the result when
            ' registration is refused.
            If JupsuOK(chart, Suname, Jinryo, Jumin, Yuhyung, Chymd, kwamokcode, gubun) = False Then
                JupsuRequest = gubun
                Exit Function
            End If
            JupsuRequest = 1
        Else
            JupsuRequest = 3
        End If
    End Function
    '예약취소
    Public Function JupsuCancelRequest(ByVal Chart As String, ByVal Jinchal As String) As Boolean
        ' Cancels today's pending registration, where jd_check is '0', for the chart and jinchal.
        ' It returns True after issuing the UPDATE and False when no pending row exists.
        Dim ToDay As String = DateTime.Now.ToString("yyyyMMdd")
        ' ToDay is formatted locally as yyyyMMdd, so it is inserted without SqlText.
        Dim query As String = String.Format(" SELECT * FROM jd WHERE jd_ymd = '{0}' AND jd_chart = '{1}' AND jd_jinchal = '{2}' AND jd_check = '0' ", ToDay, SqlText(Chart), SqlText(Jinchal))

        Dim RS As DataTable = My_SELECT(myCon, query, WSREC.DBDir)
        If RS.Rows.Count <> 0 Then
            ' The first pending row supplies the time, yuhyung and suname. These become the keys
            ' and the cancel user of the UPDATE below.
            Dim Times As String = RS.Rows(0)("jd_time")
            Dim Yuhyung As String = RS.Rows(0)("jd_yuhyung")
            Dim Suname As String = RS.Rows(0)("jd_suname")

            ' The UPDATE sets jd_check to '4' and records jd_suname as jd_dcuser with a
            ' yyyymmddhhmmss timestamp. It matches on date, chart, yuhyung and time rather than on
            ' jinchal, so every row sharing those four values is changed.
            query = String.Format(" UPDATE jd SET
               jd_check = '4'
               , jd_dcuser = '{0}'
               , jd_dcdate = DATE_FORMAT(now(), '%Y%m%d%H%i%s')      
               WHERE jd_ymd = '{1}' 
               And jd_chart = '{2}' 
               And jd_yuhyung = '{3}' 
               And jd_time = '{4}' ", SqlText(Suname), ToDay, SqlText(Chart), SqlText(Yuhyung), SqlText(Times))
            My_EXECUTE(myCon, query, WSREC.DBDir)
            JupsuCancelRequest = True
        Else
            JupsuCancelRequest = False
        End If
    End Function

End Class
