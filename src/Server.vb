Imports ConvenientLib.MessageSocket
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports System.Data.SqlClient
Imports pelnodexModCommon
Imports pelnodexModCommon.modCommon
Imports pelnodexVarSetup
Imports pelnodexMiddleware.Exceptions

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Server
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared field that keeps the named mutex referenced for as long as the process runs, so the
    ''' single-instance check made in the constructor stays in force after Sub New returns.
    ''' </summary>
    Private Shared appMutex As Mutex
    ''' <summary>
    ''' Socket server created in ListenClickServer; its receive callback is set only after Start has
    ''' been called.
    ''' </summary>
    Private _server As SocketServer
    ''' <summary>
    ''' Replaced at the end of the constructor by the record built from ModMedihome.UsrR.
    ''' </summary>
    Friend CurrentUser As clsVarSetup.userRecord = New clsVarSetup.userRecord

    Private clsMedihome As New clsMedihome
    ''' <summary>
    ''' Filled by clsMedihome.RequestGetJoinSvcYn in Server_Load. It stays empty when Load returns
    ''' early or the PC is not the listening one.
    ''' </summary>
    Public RequestGetJoinSvc As String = ""
    Private ServerStatus As Boolean
    Private ServerTrying As Boolean
    Private _listener As TcpListener
    Private Clients As New List(Of TcpClient)
    Private SnHistory1 As modServer.HistorySN = New modServer.HistorySN
    Private SnHistory2 As modServer.HistorySN2 = New modServer.HistorySN2
    Private SnHistory3 As modServer.HistorySN3 = New modServer.HistorySN3
    Private SnHistory4 As modServer.HistorySN4 = New modServer.HistorySN4
    Private SnHistory5 As modServer.HistorySN5 = New modServer.HistorySN5
    Private mhte As Boolean = False
    Private SdRecords() As ModMedihome.SdRecord
    Private SnRecords() As ModMedihome.SnRecord
    Private SnbRecord As ModMedihome.snbRecord
    Private BatchInfo As ModMedihome.snb2Record
    Friend ChartInfo As ModMedihome.snChartInfoRecord
    Private imgFileNm As String
    Private syncContext As SynchronizationContext
    Private components As System.ComponentModel.IContainer
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents NotifyIcon1 As NotifyIcon
    Friend WithEvents MenuStrip As ContextMenuStrip
    Friend WithEvents 종료ToolStripMenuItem As ToolStripMenuItem


    ''' <summary>
    ''' The constructor runs in a fixed order: single-instance check, global exception hook,
    ''' designer setup, SuClient.ini settings, database connection, startup registry entries and
    ''' finally the user record. Everything after the mutex check relies on this process being the
    ''' only instance.
    ''' </summary>
    Sub New()
        Dim createdNew As Boolean
        ' The mutex is requested with initial ownership. createdNew is False when another process
        ' already holds this name, and End then stops this copy before any form or database work
        ' is done.
        appMutex = New Mutex(True, "mileRioUnique", createdNew)
        If Not createdNew Then End

        Dim GEI As New GlobalExceptionInjector
        ' The lambda is not run here. WKSREC(1).Yoyangno is read each time the exception handler
        ' calls GetYkiho, so it reflects values loaded later in startup.
        GEI.GetYkiho = Function() WKSREC(1).Yoyangno
        Dim MyException As New GlobalException(GEI)
        ' 이 호출은 Windows Form 디자이너에 필요합니다.
        InitializeComponent()

        ' SuClient.ini is read from the executable's folder. Keys 02, 04, 05 and 106 fill the
        ' WSREC fields used to build the connection below.
        Dim sFile$ = Application.StartupPath & "\SuClient.ini"
        WSREC.UserDir = SuClientReadToString("02", sFile)
        ' A blank value only shows a message. Construction goes on, and DBCONLOAD is still called
        ' with the blank value.
        If Trim(WSREC.UserDir) = "" Then
            Msg("Client Setup 데이터베이스 IP를 확인하세요.")
        End If

        WSREC.DBDir = SuClientReadToString("04", sFile)
        ' A blank database name falls back to cs2002, which every later My_SELECT and My_EXECUTE
        ' on this form receives as WSREC.DBDir.
        If Trim(WSREC.DBDir) = "" Then
            WSREC.DBDir = "cs2002"
        End If
        WSREC.DBEtc = SuClientReadToString("05", sFile)
        WSREC.Setup248 = SuClientReadToString("106", sFile)

        ' Opens myCon, the local connection that all later queries and updates in this form use.
        DBCONLOAD(WSREC.DBEtc, myCon, WSREC.UserDir, WSREC.Setup248, "csuser", "<DB_PASSWORD>")

        ' The Run-key upkeep only happens on a PC flagged as a user with gubun 0. The same pair of
        ' conditions decides in Server_Load whether the listeners and launcher start.
        If WSREC.MedihomeUsePC = "Y" And WSREC.MedihomePCgubun = "0" Then
            Dim strKeyPath As String = "HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Run"
            Dim strKeyPathL As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Run"
            Dim regKey As Microsoft.Win32.RegistryKey = Nothing

            ' strKeyPath begins with the HKEY_CURRENT_USER prefix, so regKey is the current user's
            ' Run key opened for writing, with the prefix removed to give the relative subkey
            ' path.
            If strKeyPath.StartsWith("HKEY_CURRENT_USER") Then
                '키가 HKEY_CURRENT_USER로 시작할 경우
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(strKeyPath.Replace("HKEY_CURRENT_USER\", ""), True)
            ElseIf strKeyPathL.StartsWith("HKEY_LOCAL_MACHINE") Then
                regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strKeyPathL.Replace("HKEY_LOCAL_MACHINE\", ""), True)
            End If

            ' The same current-user Run key is opened a second time as software. The Using block
            ' disposes this handle, and regKey is closed separately at the end.
            Using software As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\windows\CurrentVersion\Run", True) '자동 시작 프로그램 관련 registry가 있는 위치
                ' When no MediHome value exists yet, installing() writes one that points at this
                ' executable.
                If software.GetValue("MediHome") Is Nothing Then
                    installing()
                Else
                    ' Collects every value named MediHome found in regKey. The duplicate handling
                    ' below only runs when more than one is found.
                    Dim EDLst As New List(Of String)
                    For Each rVNM As String In regKey.GetValueNames()
                        If rVNM = "MediHome" Then
                            EDLst.Add(regKey.GetValue("MediHome").ToString)
                        End If
                    Next
                    ' The first collected entry is kept as BASEKEY. Each later entry is stored
                    ' under a numbered MediHome_Disabled name with a leading "#", and MediHome is
                    ' then rewritten with BASEKEY.
                    If EDLst.Count > 1 Then
                        Dim BASEKEY As String = EDLst(0)
                        For iDel = 1 To EDLst.Count - 1
                            software.SetValue("MediHome_Disabled" & iDel, "#" & EDLst(iDel))
                            software.DeleteValue("MediHome")
                        Next
                        software.SetValue("MediHome", BASEKEY)
                    End If
                End If
                software.Close()
            End Using
            ' The null-conditional call closes regKey only when OpenSubKey returned a key.
            ' OpenSubKey returns Nothing when the key does not exist.
            regKey?.Close()
        End If

        ' Builds a user with ID "z" and every permission flag set to "1", then makes it
        ' CurrentUser for this form.
        ModMedihome.UsrR.ID = "z"
        ModMedihome.UsrR.aInsert = "1"
        ModMedihome.UsrR.aDelete = "1"
        ModMedihome.UsrR.aSelect = "1"
        ModMedihome.UsrR.aUpdate = "1"
        ModMedihome.UsrR.All = "1"
        Me.CurrentUser = ModMedihome.UsrR
    End Sub

    ''' <summary>
    ''' Reads the port from the third slash-separated field of CIport, for example "x/y/20300" gives
    ''' 20300. Fewer than three fields fall back to 20101. A blank CIport splits into one element,
    ''' so it also takes the default.
    ''' </summary>
    Private Sub OpenFireWall()
        Dim port As Integer
        Dim optArray = Split(ModMedihome.BaseListR.실손보험청구.CIport, "/")
        If optArray.Length > 2 AndAlso optArray(2) IsNot Nothing Then
            port = CInt(optArray(2))
        Else
            port = 20101
        End If
        ' When modCommon.OpenFirewallPort reports failure, netsh adds an inbound TCP allow rule
        ' named after the port. WaitForExit holds Server_Load until netsh has finished.
        If Not modCommon.OpenFirewallPort(port) Then
            Dim oProc As New Process()
            oProc.StartInfo.FileName = "netsh"
            oProc.StartInfo.Arguments = String.Format("advfirewall firewall add rule name=""{0}"" dir=in action=allow protocol=TCP localport={1} remoteport=any enable=yes", port, port)
            oProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            oProc.Start()
            oProc.WaitForExit()
        End If
    End Sub

    ''' <summary>
    ''' Writes the executable path to the current user's Run key only when no value is there, so the
    ''' program starts at logon. An existing value, even a different path, is left unchanged.
    ''' </summary>
    Public Sub installing()
        Dim strValue = CType(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "MediHome", Nothing), String)

        If strValue Is Nothing Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "MediHome", Application.ExecutablePath)
        End If
    End Sub


    ''' <summary>
    ''' Gives mileRio.lnk inside the current user's Startup folder, which is where CreateShortcut
    ''' saves its shortcut.
    ''' </summary>
    Private ReadOnly Property GetLnkPath As String
        Get
            '자동 시작 폴더의 바로가기 경로를 입력하면 된다.
            Dim startUpPath As String
            startUpPath = System.Environment.GetFolderPath(Environment.SpecialFolder.Startup)
            Return String.Format("{0}\mileRio.lnk", startUpPath)
        End Get
    End Property
    ''' <summary>
    ''' Saves a shortcut at GetLnkPath with a fixed target and working folder, then disposes the
    ''' controller.
    ''' </summary>
    Private Sub CreateShortcut()
        Dim obj As New ShortcutController(GetLnkPath) With {
        .Description = "",
        .Hotkey = "",
        .TargetPath = "c:\talnetro\bin\mileRio.exe",
        .WorkingDirectory = "c:\talnetro\bin",
        .Arguments = ""}
        obj.Save()
        obj.Dispose()
    End Sub

    Private Sub Server_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' BaseListDataRead must run first, because OpenFireWall and the rest of Load read
        ' ModMedihome.BaseListR. The firewall step runs whatever the MedihomeUsePC setting is.
        ModMedihome.BaseListDataRead()
        OpenFireWall()
        If WSREC.MedihomeUsePC = "Y" Then
            Dim strSQL As String
            Dim p As New Process

            Dim aryIP = Split(ModMedihome.BaseListR.실손보험청구.CIip, "/")
            ' The first CIip field is used directly as a prefix of "MEDIHOME\...", with no
            ' separator added. It therefore has to end with a path separator for the existence
            ' check to match.
            Dim APPPath = aryIP(0)
            Dim CIcenterCode = WKSREC(1).Yoyangno
            Dim svIP As String = ModMedihome.BaseListR.실손보험청구.IP
            ' The API port comes from the first CIport field, while OpenFireWall uses the third
            ' field.
            Dim svPort = Split(ModMedihome.BaseListR.실손보험청구.CIport, "/")(0)

            strSQL = " SELECT * FROM baselist WHERE bl_gubun = '실손보험청구' AND bl_code = 'CInsurance' "
            ' Without the baselist row for this setting, a message is shown and Load returns
            ' before any listener or launcher starts.
            If My_SELECT(myCon, strSQL, WSREC.DBDir).Rows.Count = 0 Then
                Msg("지원실관리에서 실손보험청구 설정을 추가해주세요!!")
                Exit Sub
            End If

            If WSREC.MedihomeUsePC = "Y" And WSREC.MedihomePCgubun = "0" Then
                ' Two listeners start. ListenMedihomeServer uses ComPort, and ListenClickServer
                ' uses Port on the same IP.
                ListenMedihomeServer(ModMedihome.BaseListR.실손보험청구.IP, CInt(ModMedihome.BaseListR.실손보험청구.ComPort))
                ListenClickServer()
                RequestGetJoinSvc = clsMedihome.RequestGetJoinSvcYn(WKSREC(1).Yoyangno)

                Dim MedihomeEXE As String = Path.Combine(ModMedihome.BaseListR.실손보험청구.Path, "MEDIHOME", "HWN.Launcher.exe")
                ' The launcher path is built from BaseListR Path, but existence is checked under
                ' BasePath or APPPath. If neither file exists, the launcher is not started.
                If My.Computer.FileSystem.FileExists($"{BasePath}\HWN.Launcher.exe") Or My.Computer.FileSystem.FileExists($"{APPPath}MEDIHOME\HWN.Launcher.exe") Then
                    ' Only the file name is given. With UseShellExecute True, WorkingDirectory is
                    ' the folder where the executable is looked up.
                    p.StartInfo.FileName = Path.GetFileName(MedihomeEXE)
                    Dim tmpArry = Split(ModMedihome.BaseListR.실손보험청구.CIcorpName, "/")
                    ' The second CIcorpName field picks the argument set: "1" gives the shorter
                    ' list, and any other value adds the relay-port and URL arguments. Without a
                    ' "/" in CIcorpName, no arguments are set and the launcher starts bare.
                    If tmpArry.Length > 1 Then
                        If tmpArry(1) = "1" Then
                            p.StartInfo.Arguments = $"--CMD=""LAUNCH"" --COMP_ID=""1002"" --COMP_PASS=""1002"" --CUST_ID=""{CIcenterCode}"" --PRG_ID=""MediGW"" --_API_SVR=""{svIP}:{svPort}"" --_GW_CONN_GB=""RELAY_SVR"" "
                        Else
                            p.StartInfo.Arguments = $"--CMD=""LAUNCH"" --COMP_ID=""1002"" --COMP_PASS=""1002"" --CUST_ID=""{CIcenterCode}"" --PRG_ID=""MediGW"" --_API_SVR=""{svIP}:{svPort}"" --_GW_CONN_GB=""RELAY_SVR"" --_RELAY_SVR_PORT=""18002"" --_WEBAPP_SVR_URL=""https://hwa.hiwebnet.kro.kr/api/v1/"" --__TEST_UPDATE_URL__=""https://update.hiwebnet.kro.kr/"" "
                        End If
                    End If
                    p.StartInfo.WorkingDirectory = Path.GetDirectoryName(MedihomeEXE)
                    p.StartInfo.UseShellExecute = True
                    p.Start()
                End If
            End If

        End If
    End Sub

    '────────────────────────────────────────
#Region "건보공단자격조회 소스"

    ''' <summary>
    ''' Binds the socket server to the IP and Port from BaseListR and then attaches the receive
    ''' handler. Any failure is written to a log instead of stopping Load.
    ''' </summary>
    Private Sub ListenClickServer()
        Try
            _server = New SocketServer(ModMedihome.BaseListR.실손보험청구.IP, ModMedihome.BaseListR.실손보험청구.Port)
            _server.Start()

            ' The callback runs on the socket's thread. Me.Invoke runs the body synchronously on
            ' the UI thread, so OnReceiveMessageWithSocket can touch form state.
            _server.ReceiveMessageWithSocket = Sub(client, message)
                                                   Me.Invoke(Sub()
                                                                 ' InStr returns 0 when the text is absent. Messages
                                                                 ' containing 도착했습니다 are therefore dropped, and all
                                                                 ' others are passed on.
                                                                 If InStr(message, "도착했습니다") = 0 Then
                                                                     OnReceiveMessageWithSocket(client, message)
                                                                 End If
                                                             End Sub)
                                               End Sub

        Catch ex As Exception
            ' The log folder is created under BasePath if needed, and one file per day is named
            ' from yyyyMMdd. Opening the StreamWriter with True appends, so several failures on
            ' one day share a file.
            Dim logDir As String = "MediHomeErrLog"
            Dim logDirectory As String = System.IO.Path.Combine(BasePath, logDir)
            If Not System.IO.Directory.Exists(logDirectory) Then
                System.IO.Directory.CreateDirectory(logDirectory)
            End If

            ' 현재 날짜로 로그 파일 생성
            Dim currentDate As String = DateTime.Now.ToString("yyyyMMdd")
            Dim logFilePath As String = $"{logDirectory}\MHErrLog_{currentDate}.txt"

            Using writer As New StreamWriter(logFilePath, True)
                ' 로그 메시지 작성
                writer.WriteLine($"[{DateTime.Now}] - " & vbCrLf & $"서버오류 : {ex.Message}")
            End Using
        End Try

    End Sub

    ''' <summary>
    ''' Queues one message in the local brsmslist table with sms_click and sms_center both 'N', then
    ''' MHSMSSendData delivers every pending row, not only this one.
    ''' </summary>
    Private Sub MHSendSMS(ByVal TextStr As String, ByVal Chart As String, ByVal SuName As String, ByVal HPnums As String)

        ' A Nothing value becomes "" before escaping, so a missing chart, name or phone is stored
        ' as an empty string.
        Dim esc = Function(v As String) MySql.Data.MySqlClient.MySqlHelper.EscapeString(If(v, ""))
        Dim strSQL As String = $" INSERT INTO brsmslist (
                 sms_auto, sms_saup, sms_num, sms_jogun, sms_jogun1, sms_sendymd, sms_reserve,
                 sms_chart, sms_name, sms_hptel, sms_dup, sms_msg, sms_regymd, sms_sender, sms_sendtel, sms_click, sms_center) 
                 VALUES (
                 '', '01', '1', '', '', '{Format(Now, "yyyyMMddHHmmss")}', '1', 
                 '{esc(Chart)}', '{esc(SuName)}', '{esc(HPnums)}', '1', '{esc(TextStr)}', '{Format(Now, "yyyyMMddHHmmss")}', '{esc(WKSREC(1).SangHo)}', '{esc(WKSREC(1).TelNo)}', 'N', 'N' )"
        My_EXECUTE(myCon, strSQL, WSREC.DBDir)
        MHSMSSendData()
    End Sub

    ''' <summary>
    ''' Delivers pending brsmslist rows in two stages, first to the central MySQL server and then to
    ''' the SQL Server host. Each stage marks its own flag, so a row stuck at one stage is retried
    ''' on the next call.
    ''' </summary>
    Private Sub MHSMSSendData()

        Dim svCon As New MySql.Data.MySqlClient.MySqlConnection
        Dim HomeCon As New SqlConnection

        Dim dt As DataTable
        Dim strSQL As String
        Dim sqL As String
        Dim AutoSeq As Double
        Dim sArray As String() = Split(WSREC.Setup222, ",")
        ' Setup222 must hold at least two comma-separated fields, the SMS id and password. UBound
        ' below 1 means fewer than two, and nothing is sent.
        If UBound(sArray) < 1 Then
            Msg("SMS관련 설정(ServerSetup 159번)을 확인하세요")
            Exit Sub
        End If

        Dim mysms_id As String = sArray(0)
        Dim mysms_pass As String = sArray(1)

        If Not Server2Con(svCon) Then

            svCon = Nothing
            Exit Sub
        End If
        ' When the second connection fails, the already-open central connection is closed before
        ' returning.
        If Not MSSQLConnection2(HomeCon, WSREC.Setup220, Trim(WSREC.Setup221), mysms_id, mysms_pass) Then
            svCon.Close()
            HomeCon = Nothing
            Exit Sub
        End If

        Call TableExist(myCon, "", WSREC.DBDir, "brsmslist")
        ' Rows with either flag 'N' are picked. Trace for a row with sms_click 'Y' and sms_center
        ' 'N': MHSMSSend_Click returns True without inserting, sms_click is rewritten as 'Y', and
        ' only the center send is retried.
        strSQL = " SELECT * FROM brsmslist "
        strSQL += vbLf & " WHERE sms_click ='N' "
        strSQL += vbLf & " OR sms_center ='N' "
        dt = My_SELECT(myCon, strSQL)
        If dt.Rows.Count > 0 Then
            For Each dR As DataRow In dt.Rows

                ' sms_auto must convert to a number. CDbl throws on a non-numeric value and ends
                ' the loop for all later rows.
                AutoSeq = CDbl(dR.Item("sms_auto"))
                If MHSMSSend_Click(dR, svCon) Then

                    sqL = "UPDATE brsmslist SET "
                    sqL += vbCrLf & " sms_click ='Y' "
                    sqL += vbCrLf & " WHERE sms_auto = " & AutoSeq & " "
                    My_EXECUTE(myCon, sqL)

                    ' The center send is attempted only after the click stage succeeds in the same
                    ' pass.
                    If MHSMSSend_Center(dR, HomeCon) Then

                        sqL = "UPDATE brsmslist SET "
                        sqL += vbCrLf & " sms_center ='Y' "
                        sqL += vbCrLf & " WHERE sms_auto = " & AutoSeq & " "
                        My_EXECUTE(myCon, sqL)
                    End If
                End If
            Next
        End If
        dt = Nothing

        ' Each connection is closed only if it is still open, then released.
        If HomeCon.State = ConnectionState.Open Then
            HomeCon.Close()
        End If
        HomeCon = Nothing

        If svCon.State = ConnectionState.Open Then
            svCon.Close()
        End If
        svCon = Nothing

    End Sub

    ''' <summary>
    ''' Builds a MySQL connection string from a fixed port, the ini account and the chosen IP, and
    ''' opens it in the caller's connection object. Any exception from Open yields False, and the
    ''' caller then drops the object.
    ''' </summary>
    Private Function Server2Con(ByRef sCon As MySql.Data.MySqlClient.MySqlConnection) As Boolean
        Dim sFile$ = Application.StartupPath & "\SuClient.ini"
        Dim sPort As String = "3108"
        ' SuClient.ini keys 108 and 109 hold the central SMS server's account.
        Dim sUid As String = SuClientReadToString("108", sFile)
        Dim sPwd As String = SuClientReadToString("109", sFile)
        Dim sIP As String = "203.0.113.10"
        ' SuClient.ini key 107 points the central SMS server elsewhere; blank keeps the address above.
        Dim iniIP As String = SuClientReadToString("107", sFile)
        If Trim(iniIP) <> "" Then sIP = Trim(iniIP)

        Try
            Dim strConn As String = "SERVER=" & sIP & ";"
            strConn = strConn & "PORT=" & sPort & ";"
            strConn = strConn & "UID=" & sUid & ";"
            strConn = strConn & "PWD=" & sPwd & ";"
            strConn = strConn & "ALLOW USER VARIABLES=TRUE;"
            sCon.ConnectionString = strConn
            sCon.Open()
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    'SMS 전송
    Private Function MHMessageText(ByVal Chart As String, ByVal SuName As String, ByVal Jinchal As String,
                                 ByVal Doctor As String, ByVal MisuGigan As String, ByVal MisuKumak As Double, ByVal QRUrl As String, ByVal MedihomeUrl As String) As String
        MHMessageText = ""
        ' Two templates are used. These two Yoyangno values get the fixed text, and all others are
        ' built from WKSREC(1) fields. Chr(13) & Chr(10) is a CRLF line break.
        If WKSREC(1).Yoyangno = "35280263" Or WKSREC(1).Yoyangno = "10021111" Then

            MHMessageText = "건강하세요~ " & Chr(13) & Chr(10) &
            "샘플의원입니다." & Chr(13) & Chr(10) &
            $"{SuName}님의 20{MisuGigan} 입원치료비 안내입니다." & Chr(13) & Chr(10) &
            $"*입원치료비: {Format(MisuKumak, "#,###")}원" & Chr(13) & Chr(10) &
            $"계좌: 농협 000-0000-0000-00{Chr(13) & Chr(10)}예금주: 홍길동(샘플의원){Chr(13) & Chr(10)}(입금자 환자분 성함으로 입력){Chr(13) & Chr(10)}" &
            "*납부마감일: 매월 15일" & Chr(13) & Chr(10) &
            "*현금영수증 필요시 입금전 전화부탁드립니다." & Chr(13) & Chr(10) &
            $"*온라인 카드결제 바로가기(현대, 하나제외){Chr(13) & Chr(10)}{MedihomeUrl}{Chr(13) & Chr(10)}" &
            "*간병비는 별도안내입니다." & Chr(13) & Chr(10) &
            "*문의:000-000-0000"
        Else
            MHMessageText = $"건강하세요~ {WKSREC(1).SangHo}입니다.{Chr(13) & Chr(10)}" &
           $" ▶정산금액 : {Format(MisuKumak, "#,###")} 원{Chr(13) & Chr(10)}" &
           $" ▶정산기간 : {MisuGigan}{Chr(13) & Chr(10)}" &
           $" ▶진료과 및 의사 : {Jinchal} {Doctor}{Chr(13) & Chr(10)}" &
           $" ▶문의사항 : {WKSREC(1).TelNo}{Chr(13) & Chr(10)}"

            ' The QR line is added only when a link is passed. The payment link line is always
            ' appended.
            If QRUrl <> "" Then
                MHMessageText &= $" ▶QR코드 링크 : {QRUrl} {Chr(13) & Chr(10)}{Chr(13) & Chr(10)}"
            End If
            MHMessageText &= $" ▶온라인 결제 바로가기 : {MedihomeUrl} "

        End If
    End Function

    Private Function MHSMSSend_Click(ByVal dR As DataRow, ByVal svCon As MySql.Data.MySqlClient.MySqlConnection) As Boolean
        ' On Error Resume Next lets every line run even after an error. Err is not cleared along
        ' the way, so a failure anywhere before the check below also makes the function return
        ' False.
        On Error Resume Next

        MHSMSSend_Click = True

        Dim strSQL As String
        Dim sSaupNo As String
        ' Mid from position 5 drops the first four characters, for example "ABCD123" gives "123".
        Dim Brcd As String = Mid(WSREC.Setup219, 5)

        ' Only rows whose trimmed, upper-cased sms_click is "N" are sent. Others leave the
        ' function returning True, which lets the caller move on to the center stage.
        If UCase(Trim(dR("sms_click") & "")) <> "N" Then
            Exit Function
        End If

        sSaupNo = dR("sms_saup")

        ' A non-numeric sms_saup falls back to "01". Val("01") is 1, so WKSREC(1) supplies the
        ' sender fields.
        If Not IsNumeric(sSaupNo) Then
            sSaupNo = "01"
        End If

        With WKSREC(CInt(Val(sSaupNo)))
            ' REPLACE INTO means a row matching an existing key in smslist overwrites it instead
            ' of failing. sms_dup is inserted without quotes, so it must be numeric.
            strSQL = $" REPLACE INTO smslist ( sms_saupno, sms_daepyo, sms_sangho, sms_yoyangno, sms_branchno,
                    sms_sendymd, sms_reserve, sms_chart, sms_name, sms_hptel, sms_dup, sms_msg, 
                    sms_regymd, sms_sender, sms_sendtel )
                    VALUES( '{ .SaupNo}' ,'{ .Daepyo}' ,'{ .SangHo}' ,
                    '{ .Yoyangno }' , '{Brcd }' , '{ GetStr(CStr(dR("sms_sendymd") & ""), 0) }'  , '{ GetStr(CStr(dR("sms_reserve") & ""), 0) }' ,
                    '{ Trim(CStr(dR("sms_chart") & "")) }' , '{ GetStr(CStr(dR("sms_name") & ""), 0) }' , '{ GetStr(CStr(dR("sms_hptel") & ""), 0) }', { dR("sms_dup")}, '{ GetStr(CStr(dR("sms_msg") & ""), 0) }' ,
                    DATE_FORMAT(now(),'%Y%m%d%H%i%s'), '{ GetStr(CStr(dR("sms_sender") & ""), 0) }' , '{ GetStr(CStr(dR("sms_sendtel") & ""), 0) }') "

            ' The insert goes to the central server's cpm database through svCon, not through the
            ' local myCon.
            My_EXECUTE(svCon, strSQL, "cpm")
            ' A failed insert leaves the row unsent, so that the next send tries it again.
            If Err.Number <> 0 Then MHSMSSend_Click = False

        End With

        Exit Function

    End Function

#End Region
    '────────────────────────────────────────

End Class
