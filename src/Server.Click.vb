Imports System.Text
Imports System.Threading
Imports mileRio.clsMedihome

Imports pelnodexMiddleware
Imports pelnodexModCommon
Imports pelnodexModCommon.CacheManager
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports pelnodexLogs
Imports MySql.Data.MySqlClient


Imports pelnodexCalculateStructure.clsCalculateStructure

Partial Public Class Server
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Parses one JSON message from a desk and branches on its TITLE. The reply is sent as UTF-8 on
    ''' the same socket at the end. RequestSetSvcYN and SendNotification leave reply empty. The
    ''' opt-out return and the MHMidSunapSMSsend branch leave before the send, so nothing is written
    ''' back.
    ''' </summary>
    Private Async Sub ClientReceive(client As Net.Sockets.Socket, jsonData As String)
        Dim joPat As JObject = JObject.Parse(jsonData)
        Dim joBuild As New JObject
        ' A message without TITLE gets Nothing from SelectToken, so ToString throws here before
        ' any reply.
        Dim cTitle = joPat.SelectToken("TITLE").ToString

        Dim ClassMedihome As New clsMedihome

        Dim reply As String = ""
        If cTitle = "SendSMSData" Or cTitle = "SendKakao" Then
            Dim YoyangNo As String = ""
            Dim FChart As String = ""
            Dim FJinchal As String = ""
            Dim HpnCustom As String = ""
            Dim SMSgubun As Integer
            Dim patientURL As String = ""
            If cTitle = "SendSMSData" Then
                Dim DTO_SMS As SmsDto = JsonConvert.DeserializeObject(Of SmsDto)(jsonData)
                YoyangNo = DTO_SMS.YoyangNo
                FChart = DTO_SMS.Chart
                FJinchal = DTO_SMS.Jinchal
                HpnCustom = DTO_SMS.HPNcustom
            ElseIf cTitle = "SendKakao" Then
                Dim DTO_Kakao As KakaoDto = JsonConvert.DeserializeObject(Of KakaoDto)(jsonData)
                SMSgubun = DTO_Kakao.SMSgubun
                FChart = DTO_Kakao.Chart
                YoyangNo = DTO_Kakao.YoyangNo
                FJinchal = DTO_Kakao.Jinchal
                HpnCustom = DTO_Kakao.HPNcustom
            End If

            ' RequestGetJoinSvcYn answers "YN/RY". An answer with no "/" throws at the RY index
            ' below.
            Dim MyJoinArray As String() = Split(ClassMedihome.RequestGetJoinSvcYn(YoyangNo), "/")
            Dim YN = MyJoinArray(0)
            Dim RY = MyJoinArray(1)
            Dim joinCase As String

            ' "Y/N" and "Y/Y" give case 1, "N/Y" gives case 2, and every other pair gives case 0.
            If YN = "Y" And RY = "N" Then
                joinCase = "1"
            ElseIf YN = "N" And RY = "Y" Then
                joinCase = "2"
            ElseIf YN = "N" And RY = "N" Then
                joinCase = "0"
            ElseIf YN = "Y" And RY = "Y" Then
                joinCase = "1"
            Else
                joinCase = "0"
            End If
            Dim myLink As String = ""

            ' Every joinCase value is covered, so SMSgubun and myLink are always set here for both
            ' titles. Case 1 gives 6 with HPN_0006, case 2 gives 7 with HPN_0008, and case 0 gives
            ' 0 with no link.
            Select Case joinCase
                Case "0"
                    SMSgubun = 0
                    myLink = ""
                Case "1"
                    SMSgubun = 6 '청구서
                    myLink = "HPN_0006"
                Case "2"
                    SMSgubun = 7 '영수증
                    myLink = "HPN_0008"
            End Select

            Dim agreeYN As String
            ' A patient answer of "N" ends the handler without sending any reply to the desk.
            If ClassMedihome.RequestGetJoinSvcYnPatient(YoyangNo, FChart) = "N" Then
                Return
            Else
                agreeYN = "Y"
                patientURL = ClassMedihome.RequestURL(FChart, YoyangNo, False, Nothing)
            End If

            If cTitle = "SendSMSData" Then
                ' For SendSMSData nothing is sent from here. The reply carries the link, URL and
                ' SMSgubun back to the desk.
                Dim objSMS As New With {.TITLE = "SendSMSData", .Result = agreeYN, .HPNnum = myLink, .URL = patientURL, .Chart = FChart, .YoyangNo = YoyangNo, .Jinchal = FJinchal, .SMSgubun = SMSgubun, .HPNcustom = HpnCustom}
                reply = JsonConvert.SerializeObject(objSMS, Formatting.Indented)
            ElseIf cTitle = "SendKakao" Then
                ' For SendKakao the notification is requested here. If that call throws, reply
                ' stays "" and an empty reply is sent.
                Try
                    ClassMedihome.RequestSendNotification(SMSgubun, FChart, YoyangNo, myLink, "", FJinchal, HpnCustom, AddressOf ClassMedihome.InvokeMedihomeResult)

                    Dim ObjSaveSent = New With {.TITLE = "SendKakao", .YoyangNo = YoyangNo, .Chart = FChart, .Jinchal = FJinchal, .SMSgubun = SMSgubun, .HPNCustom = HpnCustom}
                    reply = JsonConvert.SerializeObject(ObjSaveSent, Formatting.Indented)
                Catch ex As Exception
                End Try
            End If


        ElseIf cTitle = "NewLoad" Then
            joBuild.Add("TITLE", "NewLoad")
            ' RequestGetJoinSvc's value goes into Result.
            joBuild.Add("Result", RequestGetJoinSvc)
            reply = joBuild.ToString
        ElseIf cTitle = "RequestSetSvcYN" Then
            Dim Yoyangno = joPat.SelectToken("Yoyangno").ToString
            Dim Chart = joPat.SelectToken("Chart").ToString
            Dim Request = joPat.SelectToken("Request").ToString

            ' The Await resumes before the final send, which writes the still-empty reply.
            Await ClassMedihome.RequestSetJoinSvcYn(Yoyangno, Chart, Request)
        ElseIf cTitle = "SendNotification" Then
            Dim SMSgubun = joPat.SelectToken("Gubun").ToString
            Dim FChart = joPat.SelectToken("Chart").ToString
            Dim YoyangNo = joPat.SelectToken("Yoyangkiho").ToString
            Dim LinkCode = joPat.SelectToken("LinkCode").ToString
            Dim LinkArgs = joPat.SelectToken("LinkArgs").ToString
            Dim FJinChal = joPat.SelectToken("Jinchal").ToString
            Dim HpnCustom = joPat.SelectToken("HPNCustom").ToString
            ' Val turns the Gubun text into a number, so "7" gives 7 and non-numeric text gives 0.
            ClassMedihome.RequestSendNotification(CInt(Val(SMSgubun)), FChart, YoyangNo, LinkCode, LinkArgs, FJinChal, HpnCustom, AddressOf ClassMedihome.InvokeMedihomeResult)
        ElseIf cTitle = "MHMidSunapSMSsend" Then
            Dim data As MHMiddleSunapDto = JsonConvert.DeserializeObject(Of MHMiddleSunapDto)(jsonData)
            Dim vChart As String = data.Chart
            Dim vSuname As String = data.Suname
            Dim vYoyangno As String = data.YoyangNo
            Dim vLinkArgs As String = data.LinkArgs
            Dim vSunapGubun As String = data.SunapGubun
            Dim vDeptCode As String = data.DeptCode
            Dim vDrName As String = data.DrName
            Dim vMisuGigan As String = data.MisuGigan
            Dim vSunapkumak As String = data.SunapKumak
            Dim vQRurl As String = data.QRurl
            Dim vHPnums As String = data.HPnums
            Dim vAuto As String = data.Auto
            ' The steps run in this order: fetch the payment URL, build the text around it, send
            ' the SMS, then add one to snb_etc3 of snbatch row vAuto.
            Dim vUrl As String = ClassMedihome.RequestURLMidSunap(vChart, vYoyangno, vLinkArgs, vSunapGubun)   '수납
            Dim vClaimSms As String = MHMessageText(vChart, vSuname, vDeptCode, vDrName, vMisuGigan, Val(vSunapkumak), vQRurl, vUrl) '수납문자 생성
            MHSendSMS(vClaimSms, vChart, vSuname, vHPnums) '문자 발송하기
            SendCountAdd(CInt(Val(vAuto))) '건수 증가
            ' Leaves before the reply is sent, so the desk gets no answer for this title.
            Exit Sub
        ElseIf cTitle = "MediCardCancelRequest" Then
            Dim FMediCardRecord As New MediCardRecord
            FMediCardRecord.Saup = joPat.SelectToken("Saup").ToString
            FMediCardRecord.Chart = joPat.SelectToken("Chart").ToString
            FMediCardRecord.PayID = joPat.SelectToken("PayID").ToString
            FMediCardRecord.Kumak = joPat.SelectToken("Kumak").ToString
            FMediCardRecord.AprvNo = joPat.SelectToken("AprvNo").ToString
            FMediCardRecord.Number = joPat.SelectToken("Number").ToString
            FMediCardRecord.snAuto = joPat.SelectToken("snAuto").ToString
            FMediCardRecord.AprvYmd = joPat.SelectToken("AprvYmd").ToString
            FMediCardRecord.Ymd = joPat.SelectToken("Ymd").ToString

            ' The answer is "/"-separated in the layout given on the next line. An empty first
            ' field means the cancellation did not succeed.
            Dim Myarray() As String = Split(ClassMedihome.MediCardCancelRequest(FMediCardRecord), "/")
            If Myarray(0) <> "" Then
                'a_CancelDate/a_TrNo/a_Plan/a_Chart/a_Ymd/a_Customer/a_result/a_resultMsg/a_sncode/a_Time 
                Dim szSQL As String
                ' The parts at index 3, 4 and 5 are joined back with "/" to match mh_payid, so
                ' "A", "B" and "C" select 'A/B/C'. An answer with fewer than six parts throws
                ' here.
                szSQL = String.Format(" UPDATE medisunap 
    		           SET mh_aprvcancel = 1, mh_aprvccymd = '{0}' 
    		           WHERE mh_payid = '{1}' ", MySqlHelper.EscapeString(Myarray(0)), MySqlHelper.EscapeString(Myarray(3) & "/" & Myarray(4) & "/" & Myarray(5)))
                ' Passing DBDir switches myCon to the clinic database before the UPDATE runs.
                modCommon.My_EXECUTE(modCommon.myCon, szSQL, modCommon.WSREC.DBDir)
                ' Both outcomes answer with TITLE "snDeleteRequest", not the request's own title.
                joBuild.Add("TITLE", "snDeleteRequest")
                joBuild.Add("RESULT", "True")
                reply = joBuild.ToString
            Else
                joBuild.Add("TITLE", "snDeleteRequest")
                joBuild.Add("RESULT", "False")
                reply = joBuild.ToString
            End If


        End If
        ' An empty reply still reaches Send, as a zero-length array.
        Dim bytArr As Byte() = Encoding.UTF8.GetBytes(reply)
        client.Send(bytArr)
    End Sub

End Class
