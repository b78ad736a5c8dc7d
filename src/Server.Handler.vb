Partial Public Class Server

    Friend Function Handler_ReadData_MH(listenData As String) As String
        Return ""
    End Function

    Private Sub OnReceiveMessageWithSocket(client As Net.Sockets.Socket, message As String)
        ClientReceive(client, message)
    End Sub

    Private Function youngsuCall(snPR As ModMedihome.snBPayRecord, stbR As ModMedihome.stbRecord, slbR() As ModMedihome.slbRecord, User As pelnodexVarSetup.clsVarSetup.userRecord,
                                 halbu As String, snbAuto As Double, sunapkumak As Double, Retcd As String, AprvNo As String, AprvYmd As String, AprvTime As String,
                                 AprvAmt As String, AcquireCD As String, Vanretmsg As String, DcAmt As String, PayID As String, ByRef Bdy As Double) As Boolean
        Return False
    End Function

End Class
