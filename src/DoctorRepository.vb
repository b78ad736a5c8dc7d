' Finds the doctor row in force for a doctor code on a day, meaning the latest doctor_ymd on or
' before that day whose doctor_jungji is empty or not earlier, and returns its saup and kwamok
' codes.
Imports System.Data.Common
Imports pelnodexModCommon.CsMaria
Imports pelnodexModCommon.modCommon
Imports System.ValueTuple

Public Class DoctorRepository

	Public Shared Function GetDoctorInfo(jinchal As String) As (saupNo As String, deptCD As String)
		Return GetDoctorInfo(jinchal, Nothing)
	End Function

	Public Shared Function GetDoctorInfo(jinchal As String, ymd As String) As (saupNo As String, deptCD As String)

		' VB's = treats Nothing as equal to "", so the one-argument overload queries with today's
		' date as yyyymmdd text.
		Dim DateStr = If(ymd = "", "DATE_FORMAT(now(), '%Y%m%d')", $"'{SqlEscape(ymd)}'")

		Dim myStr = $" 
    SELECT doctor_saup, doctor_kwamok FROM doctor 
    WHERE doctor_code = '{SqlEscape(jinchal)}'
    AND doctor_ymd <= {DateStr}
    AND (doctor_jungji = '' OR doctor_jungji >= {DateStr})
    ORDER BY doctor_ymd DESC 
    LIMIT 1"

		Dim dt As DataTable = My_SELECT(myCon, myStr, WSREC.DBDir)
		Dim info As (saupNo As String, deptCD As String)

		' With no matching row, saupNo falls back to "01" and deptCD stays Nothing.
		If dt.Rows.Count = 0 Then
			info.saupNo = "01"

		Else
			With dt.Rows(0)

				info.saupNo = Trim(.Item("doctor_saup") & "")

				info.deptCD = Trim(.Item("doctor_kwamok") & "")

			End With

		End If

		Return info

	End Function

End Class
