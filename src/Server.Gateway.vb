' Serves a TCP endpoint, polls a MySQL table on a timer, and queues SMS rows, with helpers for SQL
' Server message inserts, print pages and history records. ListenMedihomeServer must run on the UI
' thread: it captures that thread's SynchronizationContext, starts the listener and Timer1, then
' queues Handler_Client. Handler_Client chains one accept after another and passes each request to
' Handler_ReadData_MH on that context. Each Timer1 tick reads today's unsent MedihomeURL rows,
' asks clsMedihome for a URL, and writes it as a brsmslist row through SendURL. MHSMSSend_Center
' copies a brsmslist-style row into an MMS_MSG or SC_TRAN table.
Imports mileRio.modServer
Imports pelnodexModCommon.modCommon
Imports ConvenientLib.db
Imports System.Drawing.Printing
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.Net
Imports System.IO
Imports System.Drawing
Imports System.Net.Http
Imports pelnodexMiddleware
Imports MySql
Imports MySql.Data.MySqlClient
Imports System.Threading
Imports pelnodexLogs.modLogs

Partial Public Class Server
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True when the row is inserted or when sms_center is not "N", which skips the insert.
    ''' It returns False when Setup219 has fewer than three comma fields or when anything raises an
    ''' error.
    ''' </summary>
    Private Function MHSMSSend_Center(dR As DataRow, msCon As SqlClient.SqlConnection) As Boolean
        ' Any runtime error, including a failed SQL insert, jumps to SendSMS_Err, so the caller
        ' only sees False and never an exception.
        On Error GoTo SendSMS_Err
        MHSMSSend_Center = False
        If dR("sms_center") = "N" Then
            Dim strSQL As String
            Dim tr_sendstat As String = ""
            Dim msgkey As String

            ' sms_reserve "1" gives etc1 "N", "2" gives "Y", and any other value leaves it empty.
            If dR("sms_reserve") = "1" Then
                tr_sendstat = "N"
            ElseIf dR("sms_reserve") = "2" Then
                tr_sendstat = "Y"
            End If
            ' The third comma field of Setup219 is the id stored with every message. With only two
            ' fields, Exit Function leaves the result at False.
            Dim Sms_Info() As String = Split(WSREC.Setup219, ",")
            If UBound(Sms_Info) < 2 Then Exit Function
            msgkey = Sms_Info(2)

            ' Messages whose HLen exceeds 90 go to MMS_MSG with a 20-character subject. Shorter
            ' ones go to SC_TRAN.
            If HLen(Trim(dR("sms_msg") & "")) > 90 Then
                strSQL = " INSERT INTO MMS_MSG (SUBJECT,PHONE,CALLBACK,STATUS,REQDATE,MSG,FILE_CNT,FILE_PATH1, EXPIRETIME, id, etc1, etc2) "
                strSQL = strSQL & " VALUES (@subject,  @phone, "
                strSQL = strSQL & " @callback, "
                strSQL = strSQL & " '0', "
                ' Reserve "1" uses the server's current time. Otherwise the stored send time is
                ' converted with style 21.
                If Trim(dR("sms_reserve") & "") = "1" Then
                    strSQL = strSQL & "  GetDate(), "
                Else
                    strSQL = strSQL & " CONVERT(datetime, @reqdate, 21), "
                End If

                strSQL = strSQL & " @msg, "
                strSQL = strSQL & " 0, "
                strSQL = strSQL & " null, "
                strSQL = strSQL & " '43200', "
                strSQL = strSQL & " @id, "
                strSQL = strSQL & " @etc1, "
                strSQL = strSQL & " @etc2 ); "
                ' Hyphens are stripped from both numbers, so "12-34" is stored as "1234". The time
                ' is formatted from the numeric sms_sendymd, so a 14-digit yyyyMMddHHmmss value
                ' becomes "yyyy-MM-dd HH:mm:ss". An empty value gives all zeros.
                MSSQLExecuteWithParams(msCon, strSQL,
                    New SqlClient.SqlParameter("@subject", Microsoft.VisualBasic.Left(Trim(dR("sms_msg") & ""), 20)),
                    New SqlClient.SqlParameter("@phone", Replace(dR("sms_hptel") & "", "-", "")),
                    New SqlClient.SqlParameter("@callback", Replace(dR("sms_sendtel") & "", "-", "")),
                    New SqlClient.SqlParameter("@reqdate", Format(Val(Trim(dR("sms_sendymd") & "")), "0000-00-00 00:00:00")),
                    New SqlClient.SqlParameter("@msg", dR("sms_msg") & ""),
                    New SqlClient.SqlParameter("@id", msgkey & ""),
                    New SqlClient.SqlParameter("@etc1", tr_sendstat),
                    New SqlClient.SqlParameter("@etc2", dR("sms_name") & ""))
            Else
                ' SC_TRAN takes the formatted send time as a string in every case, whatever
                ' sms_reserve holds.
                strSQL = "INSERT INTO SC_TRAN (TR_SENDDATE, TR_ID, TR_SENDSTAT, TR_MSGTYPE," &
                        "TR_PHONE, TR_CALLBACK ,TR_MSG, TR_ETC1, TR_ETC2) VALUES "

                strSQL = strSQL & "(@senddate, "
                strSQL = strSQL & " @id,"
                strSQL = strSQL & " '0',"
                strSQL = strSQL & " '0',"
                strSQL = strSQL & " @phone,"
                strSQL = strSQL & " @callback,"
                strSQL = strSQL & " @msg, "
                strSQL = strSQL & " @etc1, "
                strSQL = strSQL & " @etc2 );"
                MSSQLExecuteWithParams(msCon, strSQL,
                    New SqlClient.SqlParameter("@senddate", Format(Val(dR("sms_sendymd") & ""), "0000-00-00 00:00:00")),
                    New SqlClient.SqlParameter("@id", msgkey & ""),
                    New SqlClient.SqlParameter("@phone", Replace(dR("sms_hptel") & "", "-", "")),
                    New SqlClient.SqlParameter("@callback", Replace(dR("sms_sendtel") & "", "-", "")),
                    New SqlClient.SqlParameter("@msg", dR("sms_msg") & ""),
                    New SqlClient.SqlParameter("@etc1", tr_sendstat),
                    New SqlClient.SqlParameter("@etc2", dR("sms_name") & ""))
            End If
        End If



        MHSMSSend_Center = True
        On Error GoTo 0
        Exit Function


' The error path also resets error handling before returning False.
SendSMS_Err:
        On Error GoTo 0
        MHSMSSend_Center = False
    End Function

    ''' <summary>
    ''' Opens the connection only if it is closed and leaves it open for the caller. Only the
    ''' command is disposed.
    ''' </summary>
    Private Sub MSSQLExecuteWithParams(msCon As SqlClient.SqlConnection, query As String, ParamArray params() As SqlClient.SqlParameter)
        If msCon.State <> ConnectionState.Open Then msCon.Open()
        Using cmd As New SqlClient.SqlCommand(query, msCon)
            cmd.Parameters.AddRange(params)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Adds one to the counter kept as text in snb_etc3. For example, "4" becomes "5", and a
    ''' non-numeric value counts as 0 and becomes "1".
    ''' </summary>
    Private Sub SendCountAdd(Auto As Integer)
        Dim Query As String
        Query = String.Format(" SELECT snb_etc3 FROM snbatch WHERE snb_auto = {0}", Auto)
        Dim dt As DataTable
        dt = My_SELECT(myCon, Query, WSREC.DBDir)
        Dim iSendCnt As Integer
        ' With no matching row the count starts at 1, but the UPDATE then matches no row, so
        ' nothing is stored.
        If dt.Rows.Count = 0 Then
            iSendCnt = 1
        Else
            iSendCnt = Val(dt.Rows(0)("snb_etc3"))
            iSendCnt = iSendCnt + 1
        End If
        Query = String.Format(" UPDATE snbatch SET snb_etc3 = '{0}' WHERE snb_auto = {1} ", iSendCnt, Auto)
        My_EXECUTE(myCon, Query, WSREC.DBDir)
    End Sub

    ''' <summary>
    ''' Does nothing while ServerStatus is already True. ServerTrying stays True for the whole
    ''' start-up, and Handler_Client checks it.
    ''' </summary>
    Public Sub ListenMedihomeServer(hostName As String, hostPort As Integer)
        If Not ServerStatus Then
            ServerTrying = True
            Try
                ' Handler_Client later uses this context to run request handling on the thread
                ' that called here. Called from a thread with no context, it is Nothing and every
                ' request fails inside Handler_Client's Catch.
                syncContext = SynchronizationContext.Current


                ' IPAddress.Parse accepts only a literal address. A host name throws, leaves
                ' ServerStatus False and keeps Timer1 stopped.
                Dim Host As IPAddress = IPAddress.Parse(hostName)
                _listener = New System.Net.Sockets.TcpListener(Host, hostPort)
                _listener.Start()

                ServerStatus = True
                Timer1.Start()

                System.Threading.ThreadPool.QueueUserWorkItem(Sub() Handler_Client(syncContext))
            Catch ex As Exception
                ServerStatus = False
            End Try
            ServerTrying = False
        End If
    End Sub

    ''' <summary>
    ''' Each call blocks for one connection, handles exactly one request and reply, then closes the
    ''' socket.
    ''' </summary>
    Public Sub Handler_Client(ByVal syncContext As System.Threading.SynchronizationContext)
        Using client As Net.Sockets.TcpClient = _listener.AcceptTcpClient
            ' The next accept is queued before this request is processed, so connections are
            ' served one after another on pool threads. The chain only continues if start-up has
            ' finished.
            If Not ServerTrying Then
                System.Threading.ThreadPool.QueueUserWorkItem(Sub() Handler_Client(syncContext))
            End If

            Clients.Add(client)
            Dim data As Byte()
            Dim listenData As String = Nothing
            Dim stream As Net.Sockets.NetworkStream = client.GetStream()
            Dim bytes(4095) As Byte
            Try
                ' A single read of at most 4096 bytes. Anything the client sends beyond that first
                ' read is not seen. A connection reset while reading ends here in the Catch.
                Dim i As Int32 = stream.ReadAsync(bytes, 0, bytes.Length).Result

                If i > 0 Then
                    listenData = System.Text.Encoding.UTF8.GetString(bytes, 0, i)
                    ' Only payloads that begin with "{" are processed. Any other payload gets no
                    ' reply and the connection simply closes.
                    If Microsoft.VisualBasic.Left(listenData, 1) = "{" Then
                        Dim result As String = Nothing
                        ' Send blocks this pool thread until Handler_ReadData_MH finishes on the
                        ' captured context. That code can then touch the form's state without
                        ' extra locking.
                        syncContext.Send(Sub()
                                             result = Handler_ReadData_MH(listenData)
                                         End Sub, Nothing)
                        ' An empty result means no reply is written before the close.
                        If result <> "" Then
                            ' get msg Byte[]
                            data = System.Text.Encoding.UTF8.GetBytes(result)
                            ' send msg Byte[]
                            stream.Write(data, 0, data.Length)
                        End If
                    End If
                Else
                    ' A zero-byte read means the peer sent nothing before closing its side. It is
                    ' answered with the fixed error message.
                    Dim sendError As String
                    sendError = ""
                    Call ErrorData(sendError)
                    data = System.Text.Encoding.UTF8.GetBytes(sendError)
                    stream.Write(data, 0, data.Length)
                End If
            Catch ex As Exception

            End Try
            stream.Close()
            client.Close()
        End Using
    End Sub


    ''' <summary>
    ''' Builds the message from the configured CIGWdrive text or the default text, followed by the
    ''' URL, and looks up the patient by chart. It returns silently when no patient row exists.
    ''' </summary>
    Private Sub SendURL(URL As String, Chart As String)
        Dim Query As String
        Dim dt As DataTable
        Dim sms_name As String = "" '수신자명
        Dim sms_hptel As String = "" '수신핸드폰번호
        Dim sms_msg As String

        If BaseListR.실손보험청구.CIGWdrive <> "" Then
            sms_msg = BaseListR.실손보험청구.CIGWdrive & vbCrLf & "URL :" & URL
        Else
            sms_msg = "모바일 실손보험청구를 위한 모바일웹에 접속하시려면 URL을 터치해주세요! " & vbCrLf & " URL : " & URL
        End If
        Query = String.Format(" SELECT wj_suname, wj_hptel FROM wj WHERE wj_chart = '{0}' ", MySqlHelper.EscapeString(Chart))
        dt = My_SELECT(myCon, Query, WSREC.DBDir)
        If dt.Rows.Count = 0 Then Exit Sub

        If Trim(dt.Rows(0)("wj_hptel")) = "" Then
            ' The box pumps messages: the timer waits while it is open, so that no tick takes the
            ' same row again.
            Timer1.Stop()
            Msg("환자의 핸드폰번호가 없습니다. 확인해주세요!!", MessageBoxButtons.OK, 1, "")
            Timer1.Start()
            Exit Sub
        End If

        sms_name = dt.Rows(0)("wj_suname")
        sms_hptel = dt.Rows(0)("wj_hpTel")

        ' The row has sms_reserve '1' and sms_center 'N', the values MHSMSSend_Center tests: it
        ' handles only 'N' rows and sends reserve "1" rows immediately. Both timestamps are the
        ' current time as yyyyMMddHHmmss.
        Query = " insert into brsmslist "
        Query = Query & " (sms_auto, sms_saup, sms_num, sms_jogun, sms_jogun1, sms_sendymd, sms_reserve"
        Query = Query & " , sms_chart, sms_name, sms_hptel, sms_dup, sms_msg, sms_regymd, sms_sender, sms_sendtel, sms_click, sms_center)"
        Query = Query & " VALUES"
        Query = Query & " ("
        Query = Query & " '', "
        Query = Query & " '01', "
        Query = Query & " '1', "
        Query = Query & " '', '', "
        Query = Query & " '" & Format(Now, "yyyyMMddHHmmss") & "', "
        Query = Query & " '1', "
        Query = Query & " '" & MySqlHelper.EscapeString(Chart) & "', "
        Query = Query & " '" & MySqlHelper.EscapeString(sms_name) & "', "
        Query = Query & " '" & MySqlHelper.EscapeString(sms_hptel) & "', "
        Query = Query & " '1', "
        Query = Query & " '" & MySqlHelper.EscapeString(sms_msg) & "', "
        Query = Query & " '" & Format(Now, "yyyyMMddHHmmss") & "',"
        Query = Query & " '" & WKSREC(1).SangHo & "', "
        Query = Query & " '" & WKSREC(1).TelNo & "', "
        Query = Query & " 'N',"
        Query = Query & " 'N'"

        Query = Query & ")"


        My_EXECUTE(myCon, Query, WSREC.DBDir)

    End Sub

    ''' <summary>
    ''' Builds a fixed JSON error object stamped with the current time to the ten-thousandth of a
    ''' second.
    ''' </summary>
    Private Sub ErrorData(ByRef sendError As String)
        Dim timeStamp As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss:ffff")
        sendError = "{ "
        sendError &= """RESULT"":""ERROR"", "
        sendError &= """TITLE"":""죄송합니다."", "
        sendError &= """MESSAGE"":""오류가 발생했습니다."", "
        sendError &= """MESSAGE_DEBUG"":""0으로 나눌 수 없습니다."", "
        sendError &= """TIME_STAMP"":""" & timeStamp & """ "
        sendError &= "} "

        ' The marker after the JSON ends the reply, so the receiver can tell where the data stops.
        sendError &= "<_HWN_HWA_DATA_EOF_>"
    End Sub
    ''' <summary>
    ''' Runs on the UI thread, so the table check, the URL requests and the SMS inserts all block
    ''' the form while they run.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Dim Query As String
        Dim todayYmd As String = DateTime.Now.ToString("yyyyMMdd")
        ' mhte makes the existence check and CREATE TABLE run only on the first tick after it is
        ' False.
        If mhte = False Then
            If IsTableExists(WSREC.DBDir, "MedihomeURL") = False Then

                Query = " CREATE TABLE MedihomeURL ( "
                Query = Query & " mdh_auto DOUBLE NOT NULL AUTO_INCREMENT, "
                Query = Query & " mdh_yoyangkiho VARCHAR(8) NOT NULL, "
                Query = Query & " mdh_chart VARCHAR(8) NOT NULL, "
                Query = Query & " mdh_ymd VARCHAR(8) NOT NULL, "
                Query = Query & " mdh_send VARCHAR(2) NOT NULL DEFAULT '0', "

                Query = Query & " mdh_etc1 VARCHAR(255) NOt NULL, "
                Query = Query & " mdh_etc2 VARCHAR(255) NOt NULL, "
                Query = Query & " mdh_etc3 VARCHAR(255) NOt NULL, "
                Query = Query & " mdh_etc4 VARCHAR(255) NOt NULL, "
                Query = Query & " mdh_etc5 VARCHAR(255) NOt NULL, "

                Query = Query & " PRIMARY KEY (mdh_auto), "
                Query = Query & " INDEX mdhindex1(mdh_chart) "
                Query = Query & ")"

                Query = Query & " ENGINE=Aria, Row_Format=Page, Transactional=0 "
                My_EXECUTE(myCon, Query, WSREC.DBDir)

            End If
            mhte = True
        End If

        Dim dt As DataTable
        ' Only today's unsent rows are picked up. todayYmd is yyyyMMdd, which fits mdh_ymd VARCHAR(8).
        Query = " SELECT * FROM MedihomeURL WHERE mdh_ymd = '" & todayYmd & "' and mdh_send = '0' "
        dt = My_SELECT(myCon, Query, WSREC.DBDir)
        If dt.Rows.Count <> 0 Then
            For Each dR As DataRow In dt.Rows
                Dim chartCD As String = dR("mdh_chart")
                Dim yysgKiho As String = dR("mdh_yoyangkiho")
                Dim Auto As Integer = dR("mdh_auto")
                Dim URL As String
                ' The row is marked sent after SendURL whatever it did. A chart with no patient
                ' row or no phone is therefore not retried.
                URL = clsMedihome.RequestURL(chartCD, yysgKiho, False, Nothing)
                SendURL(URL, chartCD)
                Query = " UPDATE MedihomeURL SET mdh_send = '1' WHERE mdh_auto = " & Auto & " "
                My_EXECUTE(myCon, Query, WSREC.DBDir)
            Next
        End If
        dt = Nothing

    End Sub

    ''' <summary>
    ''' True when jcbasictime holds at least one row. It reads the whole table only to count.
    ''' </summary>
    Private Function jcBasicTimeExist() As Boolean
        Dim dt As DataTable
        Dim Query As String
        Query = " SELECT * FROM jcbasictime"
        dt = My_SELECT(myCon, Query, WSREC.DBDir)

        If dt.Rows.Count <> 0 Then
            jcBasicTimeExist = True
        Else
            jcBasicTimeExist = False
        End If
    End Function

    ''' <summary>
    ''' PrintPage handler that draws the image named by imgFileNm from the mediPrt folder under
    ''' BasePath at the page origin. HasMorePages stays False, so it prints one page.
    ''' </summary>
    Private Sub PrintImageYS(sender As Object, e As PrintPageEventArgs)

        ' Using disposes the image after drawing, which releases the file handle that
        ' Image.FromFile holds.
        Using img As Image = Image.FromFile(BasePath & "\mediPrt\" & imgFileNm)
            e.Graphics.DrawImage(img, 0, 0)
        End Using

    End Sub

    ''' <summary>
    ''' Copies one joined history row into a new HistorySN5, converting the issue date and splitting
    ''' the diagnosis lists.
    ''' </summary>
    Private Function Hsn5ReadFromDr(dR As DataRow) As HistorySN5
        Dim hsn5 As New HistorySN5

        hsn5.clAuto = dR("cl_auto")
        hsn5.clSaup = dR("cl_saup")
        hsn5.clForm = dR("cl_form")
        hsn5.clNum = dR("cl_num")
        hsn5.clChart = dR("cl_chart")
        ' cl_balhang is read as yyyyMMdd and rewritten with dashes as yyyy-MM-dd.
        hsn5.clYmd = Microsoft.VisualBasic.Left(dR("cl_balhang"), 4) & "-" & Mid(dR("cl_balhang"), 5, 2) & "-" & Mid(dR("cl_balhang"), 7, 2)

        hsn5.clDoctorNM = dR("cl_doctorname")
        hsn5.clDoctorCD = dR("cl_meonheo")

        ' Codes and names are split on carriage returns into two arrays that match by index, so
        ' "X" & Chr(13) & "Y" gives {"X", "Y"}.
        hsn5.cldxCD = Microsoft.VisualBasic.Split(dR("dxCD"), Convert.ToChar(13))
        hsn5.cldxNM = Microsoft.VisualBasic.Split(dR("dxNM"), Convert.ToChar(13))

        hsn5.clOpinion = dR("Opinion")
        Hsn5ReadFromDr = hsn5
    End Function

End Class
