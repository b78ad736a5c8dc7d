' Stand-in for the Medihome gateway launcher HWN.Launcher.exe that mileRio's Server_Load (src/Server.vb) starts.
' It launches nothing: it appends the date-time and its arguments, as received, to launcher.log beside itself.
Module Launcher

    Function Main(args() As String) As Integer
        Dim logFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "launcher.log")
        File.AppendAllText(logFile, $"{Now:yyyy-MM-dd HH:mm:ss} {String.Join(" ", args)}{Environment.NewLine}")
        Return 0
    End Function

End Module
