' Declares plain data-transfer classes whose string properties Newtonsoft.Json maps to fixed JSON
' keys through JsonProperty attributes, so the attribute text, not the VB property name, sets the
' wire format. The classes hold no logic and share no state. MediHomeDto carries the widest set of
' fields, and KakaoDto's keys are all a subset of it. SmsDto and MHMiddleSunapDto each add a key
' that MediHomeDto does not have.
Option Strict Off
Option Explicit On

Imports Newtonsoft.Json


''' <summary>
''' Every property is a String and stays Nothing until it is set, so amounts, dates and flags travel
''' as text. Newtonsoft's default settings write unset properties as JSON null.
''' </summary>
Public Class MediHomeDto
    <JsonProperty("TITLE")> Public Property Title As String
    <JsonProperty("Yoyangno")> Public Property YoyangNo As String
    <JsonProperty("Chart")> Public Property Chart As String
    <JsonProperty("Jinchal")> Public Property Jinchal As String
    <JsonProperty("HPNcustom")> Public Property HPNCustom As String
    <JsonProperty("Result")> Public Property Result As String
    <JsonProperty("URL")> Public Property URL As String
    <JsonProperty("SMSgubun")> Public Property SMSgubun As String
    <JsonProperty("Request")> Public Property Request As String
    <JsonProperty("Gubun")> Public Property Gubun As String
    <JsonProperty("LinkCode")> Public Property LinkCode As String
    <JsonProperty("LinkArgs")> Public Property LinkArgs As String
    <JsonProperty("SunapGubun")> Public Property SunapGubun As String
    <JsonProperty("DeptCode")> Public Property DeptCode As String
    <JsonProperty("DrName")> Public Property DrName As String
    <JsonProperty("MisuGigan")> Public Property MisuGigan As String
    <JsonProperty("SunapKumak")> Public Property SunapKumak As String
    <JsonProperty("QRurl")> Public Property QRurl As String
    ''' <summary>
    ''' This maps to the key "HPnum", while SmsDto maps its PhoneNumber to "HPNnum". JSON from one
    ''' class will not fill the phone number in the other, so it must be copied by hand.
    ''' </summary>
    <JsonProperty("HPnum")> Public Property PhoneNumber As String
    <JsonProperty("HPnums")> Public Property HPnums As String
    <JsonProperty("Auto")> Public Property Auto As String
    <JsonProperty("snAuto")> Public Property snAuto As String
    <JsonProperty("Saup")> Public Property Saup As String
    <JsonProperty("PayID")> Public Property PayID As String
    <JsonProperty("AprvNo")> Public Property AprvNo As String
    <JsonProperty("Number")> Public Property Number As String
    <JsonProperty("AprvYmd")> Public Property AprvYmd As String
    <JsonProperty("Kumak")> Public Property Kumak As String
    ''' <summary>
    ''' The brackets escape the VB keyword Date. The JSON key is "Ymd".
    ''' </summary>
    <JsonProperty("Ymd")> Public Property [Date] As String

End Class
''' <summary>
''' The constructor is empty, so every property starts as Nothing.
''' </summary>
Public Class SmsDto
    Public Sub New()

    End Sub
#Region " SMS Field INFO(with DB Table)"
    <JsonProperty("TITLE")> Public Property Title As String
    <JsonProperty("Yoyangno")> Public Property YoyangNo As String
    <JsonProperty("Chart")> Public Property Chart As String
    <JsonProperty("HPNnum")> Public Property PhoneNumber As String
    <JsonProperty("Jinchal")> Public Property Jinchal As String
    <JsonProperty("SMSgubun")> Public Property SMSgubun As String
    <JsonProperty("HPNcustom")> Public Property HPNcustom As String
    <JsonProperty("Result")> Public Property Result As String
    <JsonProperty("URL")> Public Property URL As String
#End Region

End Class
''' <summary>
''' All six keys match MediHomeDto's spelling, so Kakao JSON can also be read into a MediHomeDto,
''' whose other properties stay Nothing.
''' </summary>
Public Class KakaoDto
    Public Sub New()

    End Sub
#Region " Kakao Field INFO(with DB Table)"
    <JsonProperty("TITLE")> Public Property Title As String
    <JsonProperty("Yoyangno")> Public Property YoyangNo As String
    <JsonProperty("Chart")> Public Property Chart As String
    <JsonProperty("Jinchal")> Public Property Jinchal As String
    <JsonProperty("SMSgubun")> Public Property SMSgubun As String
    <JsonProperty("HPNcustom")> Public Property HPNcustom As String
#End Region

End Class
Public Class MHMiddleSunapDto

    <JsonProperty("TITLE")> Public Property Title As String
    <JsonProperty("Chart")> Public Property Chart As String
    <JsonProperty("Suname")> Public Property Suname As String
    ''' <summary>
    ''' "YoyangNo" differs in case from "Yoyangno" in the other classes, so serialized output
    ''' differs. When reading, Newtonsoft falls back to a case-insensitive match, so either spelling
    ''' fills this property.
    ''' </summary>
    <JsonProperty("YoyangNo")> Public Property YoyangNo As String
    <JsonProperty("LinkArgs")> Public Property LinkArgs As String
    <JsonProperty("SunapGubun")> Public Property SunapGubun As String
    <JsonProperty("DeptCode")> Public Property DeptCode As String
    <JsonProperty("DrName")> Public Property DrName As String
    <JsonProperty("MisuGigan")> Public Property MisuGigan As String
    <JsonProperty("SunapKumak")> Public Property SunapKumak As String
    <JsonProperty("QRurl")> Public Property QRurl As String
    <JsonProperty("HPnums")> Public Property HPnums As String
    <JsonProperty("Auto")> Public Property Auto As String

End Class
