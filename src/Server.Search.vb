' Looks up a chart's treatment (sd) and receipt (sn) records and checks payment amounts against
' the database. Every query goes through modCommon.My_SELECT on myCon with WSREC.DBDir. Queries
' are built with String.Format: text values pass through SqlEscape, and numbers are inserted as
' they are. The search functions fill the shared arrays SdRecords and SnRecords and return how
' many entries they wrote. The confirm functions return True only when a stored amount equals the
' amount passed in. scRInput copies one bill into ChartInfo.
Imports System.Data.OleDb
Imports System.Linq
Imports Newtonsoft.Json
Imports System.Runtime.InteropServices
Imports Newtonsoft
Imports Newtonsoft.Json.Linq
Imports MySql.Data.MySqlClient
Imports pelnodexCalculateStructure.CalculateStructure
Imports pelnodexLogs
Imports pelnodexModCommon

Partial Public Class Server
    Inherits Form

    ''' <summary>
    ''' Reads the chart's sd rows whose sd_ymd lies from Symd to Eymd inclusive, newest first,
    ''' skipping rows with sd_sunapchk '1'. Each row is copied into SdRecords from index 0, and the
    ''' number copied is returned. With no rows the array keeps its old contents, so the returned
    ''' count, not the array length, marks the entries written by this call.
    ''' </summary>
    Function SDsearch(Chart As String, Symd As String, Eymd As String) As Integer
        Dim i As Integer = 0
        ' Dates are compared as quoted strings, which orders them correctly only when all share
        ' one fixed-width layout such as yyyymmdd. The doctor filter keeps a doctor who started on
        ' or before Eymd and either has no stop date or stops on or after Eymd. With Eymd
        ' 20240310, a doctor with doctor_ymd 20240101 and doctor_jungji 20240201 is dropped.
        Dim Query As String = String.Format(
                        " SELECT sd_chart, sd_suname, sd_weibgu, sd_jinchal, doctor_myung, doctor_name, doctor_meonheo,
                     sd_sunapkumak, sd_boninkumak, sd_chongkumak, sd_chungkumak, sd_bigupkumak, sd_ymd, sd_time 
                     FROM sd, doctor WHERE sd_jinchal = doctor_code AND (sd_ymd >= '{0}' AND sd_ymd <= '{1}') 
                     AND sd_chart = '{2}' 
                     AND (( doctor_jungji = '' AND doctor_ymd <= '{3}' ) 
                     OR ( doctor_jungji <> '' AND doctor_ymd <= '{4}' AND doctor_jungji >= '{5}')) 
                     AND sd_sunapchk <> '1'
                     order by sd_ymd DESC ", SqlEscape(Symd), SqlEscape(Eymd), SqlEscape(Chart), SqlEscape(Eymd), SqlEscape(Eymd), SqlEscape(Eymd))

        Dim rs2 As DataTable = modCommon.My_SELECT(myCon, Query, WSREC.DBDir)
        If rs2.Rows.Count <> 0 Then
            ' ReDim Preserve sizes the array to exactly the row count and drops any older entries
            ' past it; the loop then overwrites every remaining slot.
            ReDim Preserve Me.SdRecords(rs2.Rows.Count - 1)
            For Each row As DataRow In rs2.Rows
                With Me.SdRecords(i)
                    .Chart = row("sd_chart")
                    .Jinchal = row("sd_jinchal")
                    .Weibgu = row("sd_weibgu")
                    .DRname = row("doctor_name")
                    .DRmyung = row("doctor_myung")
                    .DRcode = row("doctor_meonheo")
                    .sunapKumak = row("sd_sunapkumak")
                    .boninKumak = row("sd_boninkumak")
                    .ChongKumak = row("sd_chongkumak")
                    .ChunguKumak = row("sd_chungkumak")
                    .BigupKumak = row("sd_bigupkumak")
                    .sdYmd = row("sd_ymd")
                    .sdTime = row("sd_time")
                    .Suname = row("sd_suname")
                End With
                i += 1
            Next
        End If
        Return i
    End Function

    ''' <summary>
    ''' Collects the chart's receipts with sn_sunapgu '3' and sn_etc7 '33' into SnRecords and
    ''' returns how many were kept.
    ''' </summary>
    Function SnMidsearch(chart As String, SSymd As String, EEymd As String) As Integer
        Dim i As Integer = 0
        Dim year1 As Integer = Val(Strings.Left(SSymd, 4))
        Dim year2 As Integer = Val(Strings.Left(EEymd, 4))
        Dim Query As String
        ' Tables are split by year as sn{yyyy}. A range from 20230105 to 20250310 reads sn2023
        ' UNION ALL sn2024 UNION ALL sn2025. Years come from the first four characters through
        ' Val, so a non-numeric prefix gives 0; an end year before the start's reads the start's
        ' year alone.
        If year1 = year2 Then
            ' Only the year parts choose tables, and there is no condition on sn_ymd. Every
            ' matching row of each year's table is read, so 20240601 to 20240610 still returns
            ' January 2024 receipts.
            Query = String.Format(" SELECT * FROM sn{0} WHERE sn_chart = '{1}' and sn_sunapgu = '3' and sn_etc7 = '33' ", year1, SqlEscape(chart))
        Else
            Dim j As Integer
            j = year1 + 1
            Query = String.Format(" SELECT * FROM sn{0} WHERE sn_chart = '{1}' and sn_sunapgu = '3' and sn_etc7 = '33' ", year1, SqlEscape(chart))
            ' The loop leaves through Exit Do once j reaches year2, so the query holds one SELECT
            ' per year from year1 through year2.
            Do While j <= year2
                Query += String.Format(" UNION ALL
						      SELECT * FROM sn{0} WHERE sn_chart = '{1}' and sn_sunapgu = '3' and sn_etc7 = '33' ", j, SqlEscape(chart))
                If j = year2 Then
                    Exit Do
                End If
                j += 1
            Loop
        End If
        Dim rs2 As DataTable = modCommon.My_SELECT(myCon, Query, WSREC.DBDir)
        If rs2.Rows.Count <> 0 Then
            ' The array is sized to every returned row, but rows dropped by the misu check leave
            ' trailing slots that keep whatever they held before. Only the first i entries come
            ' from this call.
            ReDim Preserve Me.SnRecords(rs2.Rows.Count - 1)
            For Each row As DataRow In rs2.Rows
                With Me.SnRecords(i)
                    .SnAuto = row("sn_auto")
                    ' A receipt with an outstanding amount is kept only if a misu row points back
                    ' to it through ms_prevauto. A skipped row leaves i as it is, so the next row
                    ' takes its slot.
                    If Val(row("sn_misukumak")) > 0 Then
                        ' SnAuto is inserted unquoted, as a number.
                        Query = String.Format(" SELECT 1 FROM misu WHERE ms_prevauto = {0} ", .SnAuto)
                        Dim rs3 As DataTable = modCommon.My_SELECT(myCon, Query, WSREC.DBDir)
                        If rs3.Rows.Count = 0 Then
                            Continue For
                        End If
                    End If
                    .snYmd = row("sn_ymd")
                    .SnJymd = row("sn_jymd")
                    .snTime = row("sn_time")
                    ' The doctor lookup takes sn_jinchal and the receipt's SnJymd, which is why
                    ' SnJymd is filled on the line above before this call.
                    RealdoctorJinSearch(row("sn_jinchal"), .SnJymd, .snJinName, .snJinCD, .dRNm, .dRcd, "")
                    .snKumak = row("sn_boninkumak")
                    ' Every kept record gets this same fixed status text, whatever its sn_sunapgu.
                    .RcptST = "수납완료"
                    .SnNumber = row("sn_number")
                    .SnChart = row("sn_chart")
                    .SnSaup = row("sn_saup")
                    .SnYuhyung = row("sn_yuhyung")
                    .SnWeibgu = row("sn_weibgu")
                End With
                i += 1
            Next
        Else
            ' With no rows SnRecords is left untouched.
            Return 0
        End If

        Return i
    End Function

    ''' <summary>
    ''' Same flow as SnMidsearch, but it also keeps sn_sunapgu '1' and '2' alongside '3' with
    ''' sn_etc7 '33'. Its results therefore cover those of both SNsearch and SnMidsearch for the
    ''' same chart and years.
    ''' </summary>
    Function SNAllsearch(Chart As String, SSymd As String, EEymd As String) As Integer
        Dim i As Integer = 0
        Dim year1 As Integer = Val(Strings.Left(SSymd, 4))
        Dim year2 As Integer = Val(Strings.Left(EEymd, 4))
        Dim Query As String
        If year1 = year2 Then
            Query = String.Format(" SELECT * FROM sn{0} WHERE sn_chart = '{1}' and (sn_sunapgu = '1' or sn_sunapgu = '2' or (sn_sunapgu = '3' and sn_etc7 = '33')) ", year1, SqlEscape(Chart))
        Else
            Dim j As Integer
            j = year1 + 1
            Query = String.Format(" SELECT * FROM sn{0} WHERE sn_chart = '{1}' and (sn_sunapgu = '1' or sn_sunapgu = '2' or (sn_sunapgu = '3' and sn_etc7 = '33')) ", year1, SqlEscape(Chart))
            Do While j <= year2
                Query += String.Format(" UNION ALL
						      SELECT * FROM sn{0} WHERE sn_chart = '{1}' and (sn_sunapgu = '1' or sn_sunapgu = '2' or (sn_sunapgu = '3' and sn_etc7 = '33')) ", j, SqlEscape(Chart))
                If j = year2 Then
                    Exit Do
                End If
                j += 1
            Loop
        End If

        Dim rs2 As DataTable = modCommon.My_SELECT(myCon, Query, WSREC.DBDir)
        If rs2.Rows.Count <> 0 Then
            ' As in SnMidsearch, slots past the returned count may hold older data when the misu
            ' check drops rows.
            ReDim Preserve Me.SnRecords(rs2.Rows.Count - 1)
            For Each row As DataRow In rs2.Rows
                With Me.SnRecords(i)
                    .SnAuto = row("sn_auto")
                    If Val(row("sn_misukumak")) > 0 Then
                        Query = String.Format(" SELECT 1 FROM misu WHERE ms_prevauto = {0} ", .SnAuto)
                        Dim rs3 As DataTable = modCommon.My_SELECT(myCon, Query, WSREC.DBDir)
                        If rs3.Rows.Count = 0 Then
                            Continue For
                        End If
                    End If
                    .snYmd = row("sn_ymd")
                    .SnJymd = row("sn_jymd")
                    .snTime = row("sn_time")
                    RealdoctorJinSearch(row("sn_jinchal"), .SnJymd, .snJinName, .snJinCD, .dRNm, .dRcd, "")
                    .snKumak = row("sn_boninkumak")
                    .RcptST = "수납완료"
                    .SnNumber = row("sn_number")
                    .SnChart = row("sn_chart")
                    .SnSaup = row("sn_saup")
                    .SnYuhyung = row("sn_yuhyung")
                    .SnWeibgu = row("sn_weibgu")
                End With
                i += 1
            Next
        Else
            Return 0
        End If

        Return i
    End Function

    ''' <summary>
    ''' Keeps only sn_sunapgu '1' or '2'; the year tables, the misu check and the record filling
    ''' match SnMidsearch.
    ''' </summary>
    Function SNsearch(Chart As String, SSymd As String, EEymd As String) As Integer
        Dim i As Integer = 0
        Dim year1 As Integer = Val(Strings.Left(SSymd, 4))
        Dim year2 As Integer = Val(Strings.Left(EEymd, 4))
        Dim Query As String
        If year1 = year2 Then
            Query = String.Format(" SELECT * FROM sn{0} WHERE sn_chart = '{1}' and (sn_sunapgu = '1' or sn_sunapgu = '2') ", year1, SqlEscape(Chart))
        Else
            Dim j As Integer
            j = year1 + 1
            Query = String.Format(" SELECT * FROM sn{0} WHERE sn_chart = '{1}' and (sn_sunapgu = '1' or sn_sunapgu = '2') ", year1, SqlEscape(Chart))
            Do While j <= year2
                Query += String.Format(" UNION ALL
						      SELECT * FROM sn{0} WHERE sn_chart = '{1}' and (sn_sunapgu = '1' or sn_sunapgu = '2') ", j, SqlEscape(Chart))
                If j = year2 Then
                    Exit Do
                End If
                j += 1
            Loop
        End If

        Dim rs2 As DataTable = modCommon.My_SELECT(myCon, Query, WSREC.DBDir)
        If rs2.Rows.Count <> 0 Then
            ReDim Preserve Me.SnRecords(rs2.Rows.Count - 1)
            For Each row As DataRow In rs2.Rows
                With Me.SnRecords(i)
                    .SnAuto = row("sn_auto")
                    If Val(row("sn_misukumak")) > 0 Then
                        Query = String.Format(" SELECT 1 FROM misu WHERE ms_prevauto = {0} ", .SnAuto)
                        Dim rs3 As DataTable = modCommon.My_SELECT(myCon, Query, WSREC.DBDir)
                        If rs3.Rows.Count = 0 Then
                            Continue For
                        End If
                    End If
                    .snYmd = row("sn_ymd")
                    .SnJymd = row("sn_jymd")
                    .snTime = row("sn_time")
                    RealdoctorJinSearch(row("sn_jinchal"), .SnJymd, .snJinName, .snJinCD, .dRNm, .dRcd, "")
                    .snKumak = row("sn_boninkumak")
                    .RcptST = "수납완료"
                    .SnNumber = row("sn_number")
                    .SnChart = row("sn_chart")
                    .SnSaup = row("sn_saup")
                    .SnYuhyung = row("sn_yuhyung")
                    .SnWeibgu = row("sn_weibgu")
                End With
                i += 1
            Next
        Else
            Return 0
        End If

        Return i
    End Function

    ''' <summary>
    ''' Sums the remaining snb_restkumak of the chart's snbatch bills, leaving out those marked
    ''' snb_check '2' or snb_dc '1' and those with nothing left. Returns True only when that total
    ''' equals payAmt. Bills with 10000 and 5000 left give 15000, so payAmt "15000" passes and
    ''' "10000" does not.
    ''' </summary>
    Function PaymentMSAllConf(Chart As String, payAmt As String) As Boolean
        Dim returnValue As Boolean
        Dim query As String = String.Format("  SELECT snb_suname, snb_chart, snb_jinchal, sum(snb_chongkumak) as chongkumak,
                             sum(snb_chungkumak) as chungkumak,
                             sum(snb_bonkumak) as bonkumak,
                             sum(snb_restkumak) as snkumak,    
                             sum(snb_bigupkumak) as bigupkumak,
                             min(snb_fymd) as fymd,
                             max(snb_lymd) as lymd
                             from snbatch where snb_chart = '{0}'
                             AND snb_check <> '2' 
                             AND snb_restkumak <> 0
                             AND snb_dc <> '1' ", SqlEscape(Chart))
        Dim rs2 As DataTable = modCommon.My_SELECT(myCon, query, WSREC.DBDir)
        ' With no such bill the aggregate still gives one row, whose sum is NULL.
        If rs2.Rows.Count <> 0 AndAlso Not IsDBNull(rs2.Rows(0).Item("snkumak")) Then
            ' The sum and the payAmt text are compared through late-bound equality.
            If rs2.Rows(0).Item("snkumak") = payAmt Then
                returnValue = True
            Else
                returnValue = False
            End If
        Else
            returnValue = False
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Checks one bill: True only when the snbatch row picked out by PAY_ID still has a nonzero
    ''' remainder equal to PayAmt.
    ''' </summary>
    Function PaymentMidSunapConfirm(Chart As String, PAY_ID As String, TrtYmd As String, DeptCD As String, PayAmt As String) As Boolean
        Dim returnValue As Boolean
        ' PAY_ID is split on "/": field 1 gives snb_auto and field 2 the chart, so "x/123/C001"
        ' looks up bill 123 of chart C001. Fewer than three fields makes the indexing throw, and a
        ' non-numeric field 1 becomes 0 through Val.
        Dim DataStr() As String = Split(PAY_ID, "/")
        ' The join requires doctor_jungji to be empty, so a bill whose doctor has a stop date is
        ' never found and the result is False.
        Dim query As String = String.Format(" SELECT snb_auto, snb_suname, snb_chart, snb_jinchal, snb_chongkumak,
                      snb_chungkumak, snb_bonkumak, snb_snkumak, snb_restkumak, snb_bigupkumak,
                      snb_ymd, snb_fymd, snb_lymd,
                      doctor_myung, doctor_name, doctor_meonheo
                      FROM snbatch, doctor 
                      WHERE snb_jinchal = doctor_code 
                      AND doctor_jungji = ''
                      AND snb_chart = '{0}'
                      AND snb_auto = {1}
                      AND snb_check <> '2' 
                      AND snb_restkumak <> 0
                      AND snb_dc <> '1' ", SqlEscape(DataStr(2)), Val(DataStr(1)))
        Dim rs2 As DataTable = modCommon.My_SELECT(myCon, query, WSREC.DBDir)
        If rs2.Rows.Count <> 0 Then
            ' Only the first returned row's remainder is compared.
            If rs2.Rows(0).Item("snb_restkumak") = PayAmt Then
                returnValue = True
            Else
                returnValue = False
            End If
        Else
            returnValue = False
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' True when the first sd row for the chart on exactly TrtYmd, with a doctor active on that
    ''' date, has sd_sunapkumak equal to PayAmt. Unlike SDsearch, rows with sd_sunapchk '1' are not
    ''' excluded.
    ''' </summary>
    Function PaymentInfoConfirm(Chart As String, PAY_ID As String, TrtYmd As String, DeptCD As String, PayAmt As String) As Boolean
        ' PAY_ID must split on "/" into at least five fields, or reading field 4 throws before any
        ' query runs.
        Dim DataStr() As String = Split(PAY_ID, "/")
        Dim snb_auto = DataStr(4)

        Dim returnValue As Boolean
        Dim query As String
        ' Every row shares sd_ymd = TrtYmd, so the descending sort does not decide which row comes
        ' first when several match.
        query = String.Format(" SELECT sd_chart, sd_suname, sd_weibgu, sd_jinchal, doctor_myung, doctor_name, doctor_meonheo,
                     sd_sunapkumak, sd_boninkumak, sd_chongkumak, sd_chungkumak, sd_bigupkumak, sd_ymd, sd_time 
                     FROM sd, doctor WHERE sd_jinchal = doctor_code AND sd_ymd = '{0}'
                     AND sd_chart = '{1}' 
                     AND (( doctor_jungji = '' AND doctor_ymd <= '{2}' ) 
                     OR ( doctor_jungji <> '' AND doctor_ymd <= '{3}' AND doctor_jungji >= '{4}')) 
                     order by sd_ymd DESC", SqlEscape(TrtYmd), SqlEscape(Chart), SqlEscape(TrtYmd), SqlEscape(TrtYmd), SqlEscape(TrtYmd))
        Dim rs2 As DataTable = modCommon.My_SELECT(myCon, query, WSREC.DBDir)
        If rs2.Rows.Count <> 0 Then
            If rs2.Rows(0).Item("sd_sunapkumak") = PayAmt Then
                returnValue = True
            Else
                returnValue = False
            End If
        Else
            returnValue = False
        End If

        Return returnValue
    End Function


    ''' <summary>
    ''' Loads the snbatch bill numbered snbAuto, joined to its it row through snb_itauto, into
    ''' ChartInfo and returns True. When no row matches it returns False and ChartInfo is not
    ''' touched. If several rows come back, each overwrites ChartInfo and the last one stays.
    ''' </summary>
    Private Function scRInput(snbAuto As Double) As Boolean

        With ChartInfo
            Dim sql As String

            sql = String.Format(" SELECT a.*, b.it_teymd from snbatch a, it b WHERE it_auto = snb_itauto and snb_auto = {0}",
                                snbAuto)

            Dim rs As DataTable = modCommon.My_SELECT(myCon, sql, WSREC.DBDir)

            If rs.Rows.Count = 0 Then

                Return False
            Else
                For Each row As DataRow In rs.Rows
                    With ChartInfo
                        .Saup = row("snb_saup")
                        .Chart = row("snb_chart")
                        .Suname = row("snb_suname")
                        .Sex = row("snb_sex")
                        .Age = row("snb_age")
                        .Ibymd = row("snb_ibymd")
                        ' it_teymd is kept only when it falls within snb_fymd to snb_lymd,
                        ' compared as numbers through Val. With 20240101 to 20240110, 20240105 is
                        ' kept and 20240115 becomes "".
                        If Val(row("it_teymd")) >= Val(row("snb_fymd")) And Val(row("it_teymd")) <= Val(row("snb_lymd")) Then
                            .Teymd = row("it_teymd")
                        Else
                            .Teymd = ""
                        End If
                        .bsCode = row("snb_bscode")
                        ' Weibgu is set to "1" for every bill rather than read from the row.
                        .Weibgu = "1"
                        .Yuhyung = row("snb_yuhyung")
                        .Jinchal = row("snb_jinchal")
                        .itAuto = row("snb_itauto")
                        .Jongbl = row("snb_jongbl")

                        ' The Jumin lookup uses the chart just read from the row, so it must come
                        ' after .Chart is set.
                        .Jumin = juminseek(.Chart)


                        ' Commas are stripped before Val, so "12,500" gives 12500 rather than Val
                        ' stopping at the comma and giving 12.
                        .restKumak = Val(Replace(row("snb_restkumak"), ",", ""))
                        ' Card starts out equal to the whole remaining amount.
                        .Card = Val(Replace(.restKumak, ",", ""))

                    End With
                Next

                Return True
            End If

        End With


    End Function

End Class
