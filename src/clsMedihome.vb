Imports System.Net
Imports System.Text
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Client of the Medihome service (JSON over HTTP) at CIip's address and CIport's first part:
''' the clinic's join status, the patients' consent, the URLs the app opens, notices, and the
''' cancel of card payments made in the app.
''' </summary>
Public Class clsMedihome

    Public Class MediCardRecord
        Public Saup As String
        Public Chart As String
        Public PayID As String
        Public Kumak As String
        Public AprvNo As String
        Public Number As String
        Public snAuto As String
        Public AprvYmd As String
        Public Ymd As String
    End Class

    ''' <summary>Receives the service's answer to a notice.</summary>
    Public Delegate Sub MedihomeResult(Ymd As String, Time As String, Gubun As String, Chart As String, Suname As String, HP As String, Jinchal As String, SendYN As String)

    Private Function Post(path As String, body As Object) As JObject
        With ModMedihome.BaseListR.실손보험청구
            Using wc As New WebClient With {.Encoding = Encoding.UTF8}
                wc.Headers(HttpRequestHeader.ContentType) = "application/json"
                Return JObject.Parse(wc.UploadString($"http://{ .IP}:{Split(.CIport, "/")(0)}/{path}", JsonConvert.SerializeObject(body)))
            End Using
        End With
    End Function

    ''' <summary>The clinic's billing-notice and receipt services, as "YN/RY".</summary>
    Public Function RequestGetJoinSvcYn(YoyangNo As String) As String
        Dim answer = Post("join", New With {.YOYANGNO = YoyangNo})
        Return $"{answer("YN")}/{answer("RY")}"
    End Function

    ''' <summary>The patient's consent (AGREE_YN); "N" when none is recorded.</summary>
    Public Function RequestGetJoinSvcYnPatient(YoyangNo As String, Chart As String) As String
        Dim agree = Post("agree/get", New With {.YOYANGNO = YoyangNo, .CHART = Chart}).ToObject(Of ModMedihome.GetJoinSvc)()
        Return If(agree.AGREE_YN = "Y", "Y", "N")
    End Function

    Public Function RequestSetJoinSvcYn(YoyangNo As String, Chart As String, Request As String) As Task
        Return Task.Run(Sub() Post("agree/set", New With {.YOYANGNO = YoyangNo, .CHART = Chart, .AGREE_YN = Request}))
    End Function

    ''' <summary>The URL of the patient's page in the app.</summary>
    Public Function RequestURL(Chart As String, YoyangNo As String, Reissue As Boolean, LinkArgs As String) As String
        Return Post("url", New With {.YOYANGNO = YoyangNo, .CHART = Chart, .REISSUE = Reissue, .LINK_ARGS = LinkArgs})("URL").ToString()
    End Function

    ''' <summary>The URL where the patient pays an interim bill.</summary>
    Public Function RequestURLMidSunap(Chart As String, YoyangNo As String, LinkArgs As String, SunapGubun As String) As String
        Return Post("url", New With {.YOYANGNO = YoyangNo, .CHART = Chart, .LINK_ARGS = LinkArgs, .SUNAP_GUBUN = SunapGubun})("URL").ToString()
    End Function

    ''' <summary>
    ''' Sends a notice to the patient unless today's notice of that kind is already recorded in
    ''' mhalimresult; the service's answer goes to Result.
    ''' </summary>
    Public Sub RequestSendNotification(Gubun As Integer, Chart As String, YoyangNo As String, LinkCode As String, LinkArgs As String,
                                       Jinchal As String, HPNCustom As String, Result As MedihomeResult)
        Dim ymd = Date.Now.ToString("yyyyMMdd")
        Dim suname As String = "", hp As String = ""
        Using cmd As New MySqlCommand(" SELECT wj_suname, wj_hptel FROM wj WHERE wj_chart = @chart ", myCon)
            cmd.Parameters.AddWithValue("@chart", Chart)
            Using r = cmd.ExecuteReader()
                If r.Read() Then suname = r("wj_suname") & "" : hp = r("wj_hptel") & ""
            End Using
        End Using
        If MHLogRepositories.MHAlimSendYN(ymd, "", CStr(Gubun), Chart, suname, hp, Jinchal) = "Y" Then Exit Sub

        Dim answer = Post("notify", New With {.YOYANGNO = YoyangNo, .CHART = Chart, .GUBUN = Gubun, .LINK_CODE = LinkCode,
                                               .LINK_ARGS = LinkArgs, .JINCHAL = Jinchal, .HPN_CUSTOM = HPNCustom, .SUNAME = suname, .HP = hp})
        Result(ymd, "", CStr(Gubun), Chart, suname, hp, Jinchal, answer("SEND_YN").ToString())
    End Sub

    Public Sub InvokeMedihomeResult(Ymd As String, Time As String, Gubun As String, Chart As String, Suname As String, HP As String, Jinchal As String, SendYN As String)
        MHLogRepositories.SetMHalimResult(Ymd, Time, Gubun, Chart, Suname, HP, Jinchal, SendYN, 0)
    End Sub

    ''' <summary>
    ''' Cancels a card payment made in the app: "a_CancelDate/a_TrNo/a_Plan/a_Chart/a_Ymd/
    ''' a_Customer/a_result/a_resultMsg/a_sncode/a_Time", or "" when the service refuses.
    ''' </summary>
    Public Function MediCardCancelRequest(Card As MediCardRecord) As String
        Dim answer = Post("card/cancel", Card)
        If answer("RESULT").ToString() <> "OK" Then Return ""
        Return String.Join("/", New String() {answer("CANCEL_DT"), answer("TR_NO"), answer("PLAN"), answer("CHART"), answer("YMD"), answer("CUSTOMER"), answer("RESULT"), answer("RESULT_MSG"), answer("SN_CODE"), answer("TIME")})
    End Function

End Class
