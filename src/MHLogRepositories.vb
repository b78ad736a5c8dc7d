' Records notification results in the mhalimresult table and checks them. SetMHalimResult writes
' one row per call, and MHAlimSendYN reports whether a row with the same seven values exists.
Imports System.Data.Common
Imports pelnodexModCommon.CsMaria
Imports pelnodexModCommon.modCommon

Public Class MHLogRepositories

	Public Shared Sub SetMHalimResult(
		Ymd As String,
		Time As String,
		Gubun As String, '0: 예약일 확인, 1: 내원 알림 CID01, 2: 내원후 확인
		Chart As String,
		Suname As String,
		HP As String,
		Jinchal As String,
		SendYN As String,
		ByRef Auto As Integer
	)

		Dim myStr As String

		' Every value is escaped and single-quoted, and the three mr_etc columns are written as
		' empty strings.
		myStr = $" REPLACE INTO mhalimresult ( mr_auto, mr_ymd, mr_time, mr_gubun, mr_chart, mr_suname, mr_hp, mr_jinchal, mr_sendyn, mr_etc1, mr_etc2, mr_etc3 )
             VALUES (NULL, '{SqlEscape(Ymd)}', '{SqlEscape(Time)}', '{SqlEscape(Gubun)}', '{SqlEscape(Chart)}', '{SqlEscape(Suname)}', '{SqlEscape(HP)}', '{SqlEscape(Jinchal)}', '{SqlEscape(SendYN)}', '', '', '') "

		My_EXECUTE(myCon, myStr, WSREC.DBDir, Auto)

	End Sub

	Public Shared Function MHAlimSendYN(YMD As String, Time As String, Gubun As String, Chart As String, Suname As String, HP As String, Jinchal As String) _
																																	As String

		Dim dt As DataTable, myStr As String

		myStr = $" SELECT * FROM mhalimresult where mr_ymd = '{SqlEscape(YMD)}' AND mr_time = '{SqlEscape(Time)}' AND mr_gubun = '{SqlEscape(Gubun)}' AND mr_chart = '{SqlEscape(Chart)}'
             AND mr_suname = '{SqlEscape(Suname)}' AND mr_hp = '{SqlEscape(HP)}' AND mr_jinchal = '{SqlEscape(Jinchal)}' "

		dt = My_SELECT(myCon, myStr, WSREC.DBDir)

		' The answer is "Y" when any matching row exists. mr_sendyn is not part of the filter, so
		' a row stored with SendYN "N" still gives "Y".
		If dt.Rows.Count = 0 Then
			Return "N"
		End If

		Return "Y"
	End Function

End Class
