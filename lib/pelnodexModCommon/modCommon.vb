Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports MySql.Data.MySqlClient

''' <summary>
''' The maker's common members: the clinic's settings, the database helpers and the patient
''' helpers (resident number, age, eligibility) that the program calls.
''' </summary>
Public Module modCommon

    ''' <summary>The key that encrypts resident numbers (wj_jumin, bh_pibojumin).</summary>
    Private Const JuminKey As String = "AES_KEY_PLACEHOLDER"

    ''' <summary>This workstation's settings: SuClient.ini, then table wssetup (ws_key = field name).</summary>
    Public Class WSRecord
        Public UserDir As String = ""
        Public DBDir As String = ""
        Public DBEtc As String = ""
        Public Setup248 As String = ""
        Public Setup61 As String = ""
        Public Setup99 As String = ""
        Public Setup219 As String = ""
        Public Setup220 As String = ""
        Public Setup221 As String = ""
        Public Setup222 As String = ""
        Public Setup237 As String = ""
        Public MisDir As String = ""
        Public JinryoDir As String = ""
        Public MedihomeUsePC As String = ""
        Public MedihomePCgubun As String = ""
        ''' <summary>Address of the health-insurance eligibility service.</summary>
        Public NhisUrl As String = ""
    End Class

    ''' <summary>One business unit (saup 01 to 04), from table saup (sa_&lt;field name&gt;).</summary>
    Public Class WKSRecord
        Public SaupNo As String = ""
        Public Daepyo As String = ""
        Public SangHo As String = ""
        Public Yoyangno As String = ""
        Public TelNo As String = ""
        Public FaxNo As String = ""
        Public EmailAddr As String = ""
        Public kSetup11 As String = ""
    End Class

    Public WSREC As New WSRecord
    Public WKSREC() As WKSRecord = {New WKSRecord, New WKSRecord, New WKSRecord, New WKSRecord, New WKSRecord}
    ''' <summary>The clinic's connection; an Object, so that DBCONLOAD's ByRef Object fills it at once.</summary>
    Public myCon As Object

    Public ReadOnly Property BasePath As String
        Get
            Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
        End Get
    End Property

    Public ReadOnly Property COMNAME As String
        Get
            Return Environment.MachineName
        End Get
    End Property

    ''' <summary>
    ''' Makes the clinic database current on the opened connection and, with ReadSetup, loads
    ''' WSREC's settings and the business units WKSREC(1..4).
    ''' </summary>
    Public Sub DatabaseConnection(con As MySqlConnection, ReadSetup As Boolean, ShowError As Boolean)
        Try
            con.ChangeDatabase(WSREC.DBDir)
            If Not ReadSetup Then Exit Sub
            For Each r As DataRow In My_SELECT(con, " SELECT ws_key, ws_value FROM wssetup ").Rows
                GetType(WSRecord).GetField(CStr(r("ws_key")))?.SetValue(WSREC, Trim(r("ws_value") & ""))
            Next
            For Each r As DataRow In My_SELECT(con, " SELECT * FROM saup WHERE sa_no BETWEEN 1 AND 4 ").Rows
                Dim unit As New WKSRecord
                For Each c As DataColumn In r.Table.Columns
                    GetType(WKSRecord).GetField(Mid(c.ColumnName, 4), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)?.SetValue(unit, Trim(r(c) & ""))
                Next
                WKSREC(CInt(r("sa_no"))) = unit
            Next
        Catch ex As MySqlException When ShowError
            Msg(ex.Message)
        End Try
    End Sub

    Public Function My_SELECT(con As MySqlConnection, sql As String, Optional db As String = "") As DataTable
        If db <> "" Then con.ChangeDatabase(db)
        Dim dt As New DataTable
        Using da As New MySqlDataAdapter(sql, con)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>Runs one statement; auto receives the key of a row it inserted.</summary>
    Public Function My_EXECUTE(con As MySqlConnection, sql As String, Optional db As String = "", Optional ByRef auto As Integer = 0) As Boolean
        If db <> "" Then con.ChangeDatabase(db)
        Using cmd As New MySqlCommand(sql, con)
            cmd.ExecuteNonQuery()
            auto = CInt(cmd.LastInsertedId)
        End Using
        Return True
    End Function

    ''' <summary>The first value of a query whose values @p0, @p1, … are passed as parameters.</summary>
    Private Function ParamScalar(con As MySqlConnection, sql As String, ParamArray values() As Object) As Object
        Using cmd As New MySqlCommand(sql, con)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>True when db.tableName exists, after creating it from its template when missing.</summary>
    Public Function TableExist(con As MySqlConnection, owner As String, db As String, tableName As String) As Boolean
        If CInt(ParamScalar(con, " SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = @p0 AND table_name = @p1 ", db, tableName)) > 0 Then Return True
        TableCreate(con, owner, db, tableName)
        Return True
    End Function

    ''' <summary>
    ''' Creates db.tableName like its template in database cstmpl: the name without its year or
    ''' month digits (sn2026 from sn, jr202612 from jr, brsmslist from brsmslist).
    ''' </summary>
    Public Sub TableCreate(con As MySqlConnection, owner As String, db As String, tableName As String)
        Dim template = tableName.TrimEnd("0"c, "1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c)
        My_EXECUTE(con, $" CREATE TABLE IF NOT EXISTS `{db}`.`{tableName}` LIKE cstmpl.`{template}` ")
    End Sub

    ''' <summary>The text before the first NUL, made safe inside a quoted SQL literal (gubun 0).</summary>
    Public Function GetStr(value As String, gubun As Integer) As String
        Dim s = Split(If(value, ""), vbNullChar)(0)
        Return If(gubun = 0, MySqlHelper.EscapeString(s), s)
    End Function

    Public Function Msg(text As String, Optional buttons As MessageBoxButtons = MessageBoxButtons.OK, Optional level As Integer = 0, Optional title As String = "") As DialogResult
        Return MessageBox.Show(text, title, buttons)
    End Function

    ''' <summary>Rounds half away from zero to digits places; cut truncates instead.</summary>
    Public Function RoundD(value As Double, Optional digits As Integer = 0, Optional cut As Boolean = False, Optional unit As String = "") As Double
        Dim f = Math.Pow(10, digits)
        Return If(cut, Math.Truncate(value * f) / f, Math.Round(value, digits, MidpointRounding.AwayFromZero))
    End Function

    ''' <summary>Length in bytes of the Korean ANSI code page (949), as SMS limits count it.</summary>
    Public Function HLen(value As String) As Integer
        Return Encoding.GetEncoding(949).GetByteCount(If(value, ""))
    End Function

    ''' <summary>True when the system firewall already holds a rule named after the port.</summary>
    Public Function OpenFirewallPort(port As Integer) As Boolean
        Try
            Using p = Process.Start(New ProcessStartInfo("netsh", $"advfirewall firewall show rule name={port}") With {
                                    .UseShellExecute = False, .RedirectStandardOutput = True, .CreateNoWindow = True})
                p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                Return p.ExitCode = 0
            End Using
        Catch ex As System.ComponentModel.Win32Exception
            Return False
        End Try
    End Function

    ''' <summary>Builds the SMS agent's SQL Server connection; it is opened when a row is sent.</summary>
    Public Function MSSQLConnection2(ByRef con As SqlConnection, server As String, database As String, uid As String, pwd As String) As Boolean
        If Trim(server) = "" Then Return False
        con.ConnectionString = $"Data Source={server};Initial Catalog={database};User ID={uid};Password={pwd};Connect Timeout=5"
        Return True
    End Function

    ''' <summary>The SQL expression that stores an (already escaped) value encrypted like wj_jumin.</summary>
    Public Function Encryptsql(value As String) As String
        Return $"HEX(AES_ENCRYPT('{value}', '{JuminKey}'))"
    End Function

    ''' <summary>The patient's resident number, decrypted.</summary>
    Public Function juminseek(chart As String) As String
        Dim v = ParamScalar(myCon, $" SELECT AES_DECRYPT(UNHEX(wj_jumin), '{JuminKey}') FROM wj WHERE wj_chart = @p0 ", chart)
        Return If(TypeOf v Is Byte(), Encoding.Default.GetString(v), "")
    End Function

    ''' <summary>Birth date (yyyyMMdd) from a resident number; its 7th digit gives the century.</summary>
    Private Function BirthYmd(jumin As String) As String
        jumin = Replace(jumin, "-", "")
        If Len(jumin) < 7 Then Return ""
        Dim century = Choose(Val(Mid(jumin, 7, 1)) + 1, "18", "19", "19", "20", "20", "19", "19", "20", "20", "18")
        Return century & Left(jumin, 6)
    End Function

    ''' <summary>Age in full years on ymd; WeibInfo gets the sex (M or F) from the 7th digit.</summary>
    Public Function NaiGaesan2(ymd As String, jumin As String, ByRef WeibInfo As String) As String
        Dim birth = BirthYmd(jumin)
        If birth = "" Then Return ""
        WeibInfo = If(Val(Mid(Replace(jumin, "-", ""), 7, 1)) Mod 2 = 1, "M", "F")
        Dim age = Val(Left(ymd, 4)) - Val(Left(birth, 4))
        If Mid(ymd, 5, 4) < Mid(birth, 5, 4) Then age -= 1
        Return CStr(age)
    End Function

    ''' <summary>"1" for a newborn (fewer than 28 days old on ymd), else "0".</summary>
    Public Function BabyCheck(jumin As String, ymd As String) As String
        Dim birth = BirthYmd(jumin)
        If birth = "" Then Return "0"
        Dim days = (Date.ParseExact(ymd, "yyyyMMdd", Nothing) - Date.ParseExact(birth, "yyyyMMdd", Nothing)).TotalDays
        Return If(days >= 0 AndAlso days < 28, "1", "0")
    End Function

    ''' <summary>The mother's chart (wj_mother) and her birth date.</summary>
    Public Sub MotherSeek(chart As String, ByRef motherChart As String, ByRef motherYmd As String)
        motherChart = Trim(ParamScalar(myCon, " SELECT wj_mother FROM wj WHERE wj_chart = @p0 ", chart) & "")
        If motherChart <> "" Then motherYmd = BirthYmd(juminseek(motherChart))
    End Sub

    ''' <summary>"1" when the day's accounts of the business unit are closed (table magam), else "0".</summary>
    Public Function magamGubunSetting(saup As String, ymd As String) As String
        Return If(Trim(ParamScalar(myCon, " SELECT mg_check FROM magam WHERE mg_saup = @p0 AND mg_ymd = @p1 ", saup, ymd) & "") = "1", "1", "0")
    End Function

    ''' <summary>Asks the eligibility service (WSREC.NhisUrl); "" when it cannot be asked.</summary>
    Private Function AskNhis(service As String, ParamArray pairs() As String) As String
        Dim query As New StringBuilder
        For i = 0 To pairs.Length - 2 Step 2
            query.Append(If(i = 0, "?", "&")).Append(pairs(i)).Append("=").Append(Uri.EscapeDataString(If(pairs(i + 1), "")))
        Next
        Try
            Using wc As New WebClient With {.Encoding = Encoding.UTF8}
                Return Trim(wc.DownloadString(WSREC.NhisUrl.TrimEnd("/"c) & "/" & service & query.ToString()))
            End Using
        Catch ex As WebException
            Return ""
        End Try
    End Function

    ''' <summary>The person's public-servant injury (공상) code, or "" when none.</summary>
    Public Function GongsangSeek(jumin As String, name As String) As String
        Return AskNhis("gongsang", "jumin", jumin, "name", name)
    End Function

    ''' <summary>1 qualified, 2 qualified but not as a dependant, 0 not qualified or not answered.</summary>
    Public Function QualifySeek(jumin As String, name As String, saup As String, ykiho As String, ymd As String, jinchal As String,
                                babyFlag As String, motherYmd As String, motherChart As String, yuhyung As String) As Integer
        Return CInt(Val(AskNhis("qualify", "jumin", jumin, "name", name, "ykiho", ykiho, "ymd", ymd, "baby", babyFlag, "motherymd", motherYmd, "yuhyung", yuhyung)))
    End Function

    ''' <summary>"yuhyung/saupkiho/sisulkiho/jongbl/chart" of the person's insurance, or "".</summary>
    Public Function JagyokSeek(name As String, jumin As String) As String
        Dim answer = AskNhis("jagyok", "jumin", jumin, "name", name)
        If answer = "" Then Return ""
        Return answer & "/" & Trim(ParamScalar(myCon, $" SELECT wj_chart FROM wj WHERE wj_jumin = HEX(AES_ENCRYPT(@p0, '{JuminKey}')) ", jumin) & "")
    End Function

End Module
