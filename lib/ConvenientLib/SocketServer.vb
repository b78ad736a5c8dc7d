Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace MessageSocket

    ''' <summary>
    ''' Listens for the reception desks. Every message a desk sends (one UTF-8 text per send) is
    ''' handed, with the desk's socket for the answer, to ReceiveMessageWithSocket.
    ''' </summary>
    Public Class SocketServer
        Private ReadOnly listener As TcpListener

        Public Property ReceiveMessageWithSocket As Action(Of Socket, String)

        Public Sub New(ip As String, port As Integer)
            listener = New TcpListener(IPAddress.Parse(ip), port)
        End Sub

        Public Sub Start()
            listener.Start()
            Call New Thread(AddressOf AcceptLoop) With {.IsBackground = True}.Start()
        End Sub

        Private Sub AcceptLoop()
            Do
                Dim client = listener.AcceptSocket()
                Call New Thread(Sub() Receive(client)) With {.IsBackground = True}.Start()
            Loop
        End Sub

        Private Sub Receive(client As Socket)
            Dim buffer(65535) As Byte
            Try
                Do
                    Dim n = client.Receive(buffer)
                    If n = 0 Then Exit Do
                    ReceiveMessageWithSocket?.Invoke(client, Encoding.UTF8.GetString(buffer, 0, n))
                Loop
            Catch ex As Exception
            End Try
            client.Close()
        End Sub
    End Class

End Namespace
