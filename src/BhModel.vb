''' <summary>
''' One insurance row (bh) of a patient, as bhInsert writes it.
''' </summary>
Public Structure BhModel
    Public chart As String
    Public chymd As String
    Public wjauto As Integer
    Public yuhyung As String
    Public saupkiho As String
    Public kwange As String
    Public piboname As String
    Public pibojumin As String
    Public jungno As String
    Public okymd As String
    Public jongbl As String
    Public upchemyung As String
    Public sungkiho As String
    Public sagoymd As String
    Public acceptno As String
    Public vouchno As String
End Structure
