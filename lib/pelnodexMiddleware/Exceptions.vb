Imports System.IO
Imports System.Windows.Forms

Namespace Exceptions

    ''' <summary>
    ''' What the error log needs from the program: the clinic's care-institution number.
    ''' </summary>
    Public Class GlobalExceptionInjector
        Public Property GetYkiho As Func(Of String)
    End Class

    ''' <summary>
    ''' Writes every unhandled error of the program, with the clinic's number, to
    ''' MediHomeErrLog\ErrLog_yyyyMMdd.txt beside the program.
    ''' </summary>
    Public Class GlobalException
        Private ReadOnly injector As GlobalExceptionInjector

        Public Sub New(injector As GlobalExceptionInjector)
            Me.injector = injector
            AddHandler Application.ThreadException, Sub(s, e) Write(e.Exception)
            AddHandler AppDomain.CurrentDomain.UnhandledException, Sub(s, e) Write(TryCast(e.ExceptionObject, Exception))
        End Sub

        Private Sub Write(ex As Exception)
            Dim ykiho As String = ""
            Try
                ykiho = injector.GetYkiho.Invoke()
            Catch
            End Try
            Dim dir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MediHomeErrLog")
            Directory.CreateDirectory(dir)
            File.AppendAllText(Path.Combine(dir, $"ErrLog_{Date.Now:yyyyMMdd}.txt"), $"[{Date.Now}] {ykiho} {ex}{vbCrLf}")
        End Sub
    End Class

End Namespace
