' Turns one flat JSON-like line into a single-row DataTable, escapes text for the SQL strings that
' the repositories here build by interpolation, checks for and creates MariaDB tables through
' CsMaria, and declares string-only structures for history records. Parsing is positional: values
' fill columns in the order of the names passed in, not by matching keys. Each table helper opens
' its own CsMaria inside a Using block, so no connection is held between calls.
Imports pelnodexModCommon
Imports pelnodexModCommon.CsMaria
Imports pelnodexModCommon.modCommon
Imports Newtonsoft.Json
Imports System.Net.Http

Module modServer

	''' <summary>
	''' Builds one column per name in Variable, strips line breaks, NUL characters and one outer
	''' brace on each side, splits the text into pairs, and adds exactly one row. Only eventId 1
	''' fills that row; with any other value every entry is Nothing. The line must hold no more
	''' pairs than Variable has names, or values(j) runs past the end of the array.
	''' </summary>
	Friend Function JsonLineRead(LineStr As String, Variable() As String, Optional eventId As Integer = 0, Optional ByRef purposes As Integer = 0, Optional CommaSplitIndex As Integer = -1) As DataTable

		Dim dt As DataTable = New DataTable()


		'LineStr      : 읽을 Json 문자열
		'Variable     : 변수 문자열 배열
		'eventId      : Json 문자 0:잘못된 문자열 1:변수문자열배열에 추가 2:변수문자열 분석 3:=> 1,2를 스탭으로

		Dim pairs() As String, pair As String
		Dim keyValue() As String
		Dim j As Integer
		Dim C1 As String
		Dim values() As String

		'변수배열 추가
		For Each C1 In Variable
			' Duplicate names in Variable make Columns.Add throw, since a DataTable needs distinct
			' column names.
			dt.Columns.Add(C1)
		Next

		' Line breaks and NUL characters are dropped first, so an object spread over several lines
		' is read as one line.
		LineStr = Replace(LineStr, vbCr, "")
		LineStr = Replace(LineStr, vbLf, "")
		LineStr = Replace(LineStr, vbNullChar, "")

		' Only one brace is removed from each end, so the braces of a nested object stay in the
		' text and its unquoted commas are split like top-level ones.
		If Right(LineStr, 1) = "}" Then
			If LineStr.Length > 0 Then
				LineStr = Mid(LineStr, 1, LineStr.Length - 1)
			End If
		End If
		If Left(LineStr, 1) = "{" Then
			LineStr = Mid(LineStr, 2)
		End If

		dt.NewRow()

		' Pairs are split at the commas outside quotes, and each pair at its first colon, so a
		' value may hold either character.
		pairs = System.Text.RegularExpressions.Regex.Split(LineStr, ",(?=(?:[^""]*""[^""]*"")*[^""]*$)")

		j = 0
		' values is sized to the column count. With an empty Variable it has zero length, and
		' entries past the last pair stay Nothing.
		ReDim Preserve values(Variable.Count() - 1)

		' keyValue(0), the key, is never read. The j-th pair goes to the j-th column whatever its
		' name, so fields must arrive in the same order as Variable.
		For Each pair In pairs
			' An empty line, or a pair without a colon, has no keyValue(1). That throws when
			' eventId is 1.
			keyValue = Split(pair, ":", 2)

			If eventId = 1 Then
				' Every double quote in the value is removed and the rest is trimmed. For example,
				' "cnt" : " 12 " gives keyValue(1) = ' " 12 "', then ' 12 ', then '12'. Unquoted
				' numbers and true/false pass through as their text.
				keyValue(1) = Replace(keyValue(1), Chr(34), "")
				values(j) = Trim(keyValue(1))
				j = j + 1
			End If
		Next
		' Rows.Add takes the array positionally, so values(0) lands in the first column added
		' above.
		dt.Rows.Add(values)

		Return dt

	End Function

	''' <summary>
	''' SQL 문자열 값 이스케이프
	''' </summary>
	''' <param name="value"></param>
	''' <returns></returns>
	Friend Function SqlEscape(value As String) As String

		' Nothing comes back unchanged. Interpolated into a $"..." string it adds no characters,
		' so the quoted literal becomes ''.
		If value Is Nothing Then Return value
		' EscapeString escapes characters such as quotes and backslashes for use inside a
		' single-quoted MySQL literal. It adds no surrounding quotes, which every caller here
		' writes itself.
		Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(value)

	End Function

	''' <summary>
	''' MariaDB 테이블 존재 확인
	'''     [사용법] ...Select = IsTableExists("test_db1", "test_table1")...
	''' </summary>
	''' <param name="database"></param>
	''' <param name="tableName"></param>
	''' <returns></returns>
	Public Function IsTableExists(database As String, tableName As String) As Boolean

		' A new CsMaria is opened for this one query and disposed when the Using block exits,
		' after the Read result has been taken for the Return.
		Using maria As New CsMaria(WSREC.DBDir)
			' Read() is True when information_schema lists at least one table with that schema and
			' name, and False otherwise. The selected value 1 is never looked at.
			Return maria.GetReader($"SELECT 1 FROM information_schema.tables WHERE TABLE_SCHEMA = '{SqlEscape(database)}' AND TABLE_NAME = '{SqlEscape(tableName)}'").Read()
		End Using

	End Function

	''' <summary>
	''' mariaDB 테이블 생성
	''' </summary>
	''' <param name="database"></param>
	''' <param name="tableName"></param>
	Public Sub TableCreate(database As String, tableName As String)

		Using maria As New CsMaria(WSREC.DBDir)
			' The call is qualified with modCommon so it reaches that module's routine rather than
			' this Sub of the same name. It receives the connection from maria.Conn, which is
			' disposed when the Using block ends.
			modCommon.TableCreate(maria.Conn, "", database, tableName)
		End Using

	End Sub

	''' <summary>
	''' History : 처방전
	''' </summary>
	Friend Structure HistorySN
		''' <summary>
		''' As a Structure it is copied field by field on assignment. Every member, amounts
		''' included, is a String that starts as Nothing, so arithmetic needs a conversion first.
		''' </summary>
		Public Chart As String
		Public Suname As String
		Public RcptID As String
		Public RcptGB As String
		Public TRTYmd As String
		Public TRTSymd As String
		Public TRTEymd As String
		Public InsureType As String
		Public InsureTypeCD As String
		Public DeptNM As String
		Public DeptCD As String
		Public DoctorNM As String
		Public DoctorNumber As String
		Public TRTAmt01 As String
		Public TRTAmt02 As String
		Public PATAMT As String
		Public KiNapKumak As String
		Public DCKumak As String
		Public DCSayu As String
		Public MisuKumak As String
		Public MisuSayu As String
		Public AmtToPay As String
		Public PayAmt As String
		Public OwnAmt As String
		Public ChungKumak As String
		Public All100 As String
		Public SpcAmt As String
		Public BigupKumak As String
		Public UpLimitAmt As String
		Public SnAuto As String
		Public SnSaup As String
		Public SnJymd As String
	End Structure

	''' <summary>
	''' The fields from gjin to gDRGS come in thirty-one runs of five: a base value followed by its
	''' Chung, All, Bigup and S variants, all held as text. Hsn2Code and Hsn2NM close the record.
	''' </summary>
	Friend Structure HistorySN2
		Public gjin As String
		Public gjinChung As String
		Public gjinAll As String
		Public gjinBigup As String
		Public gjinS As String
		Public gib As String
		Public gibChung As String
		Public gibAll As String
		Public gibBigup As String
		Public gibS As String
		Public gib1 As String
		Public gib1Chung As String
		Public gib1All As String
		Public gib1Bigup As String
		Public gib1S As String
		Public gib2 As String
		Public gib2Chung As String
		Public gib2All As String
		Public gib2bigup As String
		Public gib2S As String
		Public gdiet As String
		Public gdietChung As String
		Public gdietAll As String
		Public gdietBigup As String
		Public gdietS As String
		Public gtoyak1 As String
		Public gtoyak1Chung As String
		Public gtoyak1All As String
		Public gtoyak1Bigup As String
		Public gtoyak1S As String
		Public gtoyak2 As String
		Public gtoyak2Chung As String
		Public gtoyak2All As String
		Public gtoyak2Bigup As String
		Public gtoyak2S As String
		Public gJusa1 As String
		Public gJusa1Chung As String
		Public gJusa1All As String
		Public gJusa1Bigup As String
		Public gJusa1S As String
		Public gJusa2 As String
		Public gJusa2Chung As String
		Public gJusa2All As String
		Public gJusa2Bigup As String
		Public gJusa2S As String
		Public gMachi As String
		Public gMachiChung As String
		Public gMachiAll As String
		Public gMachiBigup As String
		Public gMachiS As String
		Public gsusul As String
		Public gsusulChung As String
		Public gsusulAll As String
		Public gsusulBigup As String
		Public gsusulS As String
		Public gLab As String
		Public gLabChung As String
		Public gLabAll As String
		Public gLabBigup As String
		Public gLabS As String
		Public gXray As String
		Public gXrayChung As String
		Public gXrayAll As String
		Public gXrayBigup As String
		Public gXrayS As String
		Public gXrayChiryo As String
		Public gXrayChiryoChung As String
		Public gXrayChiryoAll As String
		Public gXrayChiryoBigup As String
		Public gXrayChiryoS As String
		Public gJaeryo As String
		Public gJaeryoChung As String
		Public gJaeryoAll As String
		Public gJaeryoBigup As String
		Public gJaeryoS As String
		Public giHak As String
		Public giHakChung As String
		Public giHakAll As String
		Public giHakBigup As String
		Public giHakS As String
		Public gJong As String
		Public gJongChung As String
		Public gJongAll As String
		Public gJongBigup As String
		Public gJongS As String
		Public gBlood As String
		Public gBloodChung As String
		Public gBloodAll As String
		Public gBloodBigup As String
		Public gBloodS As String
		Public gHanMulri As String
		Public gHanMulriChung As String
		Public gHanMulriAll As String
		Public gHanMulriBigup As String
		Public gHAnMulriS As String
		Public gHanChupyak As String
		Public gHanChupyakChung As String
		Public gHanChupyakAll As String
		Public gHanChupyakBigup As String
		Public gHanChupyakS As String
		Public gCt As String
		Public gCtChung As String
		Public gCtAll As String
		Public gCtBigup As String
		Public gCtS As String
		Public gMRI As String
		Public gMRIChung As String
		Public gMRIAll As String
		Public gMRIBigup As String
		Public gMRIS As String
		Public gPet As String
		Public gPetChung As String
		Public gPetAll As String
		Public gPetBigup As String
		Public gPetS As String
		Public gSono As String
		Public gSonoChung As String
		Public gSonoAll As String
		Public gSonoBigup As String
		Public gSonoS As String
		Public gKita As String
		Public gKitaChung As String
		Public gKitaAll As String
		Public gKitaBigup As String
		Public gKitaS As String
		Public gBo As String
		Public gBoChung As String
		Public gBoAll As String
		Public gBoBigup As String
		Public gBoS As String
		Public gBelow As String
		Public gBelowChung As String
		Public gBelowAll As String
		Public gBelowBigup As String
		Public gBelowS As String
		Public gNp As String
		Public gNpChung As String
		Public gNpAll As String
		Public gNpBigup As String
		Public gNpS As String
		Public gLdrgChong As String
		Public gLdrgChongChung As String
		Public gLdrgChongAll As String
		Public gLdrgChongBigup As String
		Public gLdrgChongS As String
		Public gWdrg As String
		Public gWdrgChung As String
		Public gWdrgAll As String
		Public gWdrgBigup As String
		Public gWdrgS As String
		Public gDRG As String
		Public gDRGChung As String
		Public gDRGAll As String
		Public gDRGBigup As String
		Public gDRGS As String
		Public Hsn2Code As String
		Public Hsn2NM As String
	End Structure

	''' <summary>
	''' All fifteen members carry the Sl prefix and are Strings, so unit price, count, days and
	''' amounts default to Nothing rather than zero.
	''' </summary>
	Friend Structure HistorySN3
		Public SlCodeNM As String
		Public SlCode As String
		Public SlSugaCD As String
		Public SlEdiCD As String
		Public SlItemNM As String
		Public SlUnitPrice As String
		Public SlItemCnt As String
		Public SlDays As String
		Public SlInsType As String
		Public SlCalcAmt As String
		Public SlOwnAmt As String
		Public SlInsurerAmt As String
		Public SlAllOwnAmt As String
		Public SlSpcAmt As String
		Public SlSpcExAmt As String
	End Structure

	''' <summary>
	''' All twenty-two members are Strings, including Auto and the dose figures, so nothing here is
	''' checked as a number or a date.
	''' </summary>
	Friend Structure HistorySN4
		Public Auto As String
		Public InSureTypeCD As String
		Public InSureTypeNM As String
		Public PatId As String
		Public PatNM As String
		Public BirthYmd As String
		Public PatSex As String
		Public TrtYmd As String
		Public HospNM As String
		Public HospCD As String
		Public HospTel As String
		Public HospFax As String
		Public HospEmail As String
		Public DiagCD As String
		Public DoctorNM As String
		Public DoctorNo As String
		Public EdiCD As String
		Public DrugNM As String
		Public DoseAmtOnce As String
		Public DoseCntPerDay As String
		Public DaysOfDose As String
		Public Method As String
	End Structure

	Friend Structure HistorySN5
		Public clAuto As String
		Public clSaup As String
		Public clForm As String
		Public clNum As String
		Public clChart As String
		Public clYmd As String
		Public clDoctorNM As String
		Public clDoctorCD As String
		''' <summary>
		''' The two arrays start as Nothing and must be allocated before use. Copying a HistorySN5
		''' copies only the array references, so both copies share the same elements.
		''' </summary>
		Public cldxCD() As String
		Public cldxNM() As String
		Public clOpinion As String
	End Structure

End Module
