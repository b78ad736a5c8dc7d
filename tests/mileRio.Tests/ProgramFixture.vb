Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program as its start brings it up (mono mileRio.exe in its folder, with the stand-ins on
''' PATH), on a fresh sample database; ended when the tests of its collection are done.
''' </summary>
Public Class ProgramFixture
    Implements IDisposable

    ''' <summary>
    ''' Found once by walking up from the test output folder. Every other path here is built from
    ''' it.
    ''' </summary>
    Public Shared ReadOnly Root As String = FindRoot()
    Public Shared ReadOnly Bin As String = Path.Combine(Root, "src", "bin", "Debug", "net48")
    Public Shared ReadOnly NetshRules As String = Path.Combine(Path.GetTempPath(), "mileRio-tests.netsh-rules")
    ''' <summary>Where Mono keeps the values of HKCU's Run key.</summary>
    Public Shared ReadOnly RunKeyValues As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile),
        ".mono/registry/CurrentUser/software/microsoft/windows/currentversion/run/values.xml")
    ''' <summary>
    ''' The process the constructor starts; Dispose ends it when the tests of the collection are
    ''' done.
    ''' </summary>
    Public Program As Process

    Public Sub New()
        ' The reload and Prepare's settings must come before Start, because the program reads them
        ' as it starts.
        Db.Reload()
        Prepare()
        ' The log, the rules file and the Run key values are removed first, so the start tests see
        ' only what this start writes.
        File.Delete(Path.Combine(Bin, "MEDIHOME", "launcher.log"))
        File.Delete(NetshRules)
        Environment.SetEnvironmentVariable("NETSH_RULES", NetshRules)
        File.Delete(RunKeyValues)
        ' The service gets the clinic number before the program starts, since the launch arguments
        ' checked in the start tests carry it.
        Service("join/set", New With {.YOYANGNO = "12345678", .YN = "Y", .RY = "N"})
        Program = Start(Bin)
        ' The constructor returns only once both the gateway port and the click port accept
        ' connections.
        WaitForPort(18001)
        WaitForPort(20101)
    End Sub

    ''' <summary>Settings a collection needs before the program reads them at its start.</summary>
    Protected Overridable Sub Prepare()
    End Sub

    Public Shared Function Start(folder As String) As Process
        Dim info As New ProcessStartInfo("mono", "mileRio.exe") With {.WorkingDirectory = folder, .UseShellExecute = False}
        ' Puts the stubs folder, then the program's MEDIHOME folder, ahead of the inherited PATH
        ' (joined with ':'), so commands the program runs by name are found there first.
        ' LD_LIBRARY_PATH does the same for native libraries. MONO_IOMAP=all lets Mono resolve
        ' Windows-style paths regardless of case and separators.
        info.EnvironmentVariables("PATH") = Path.Combine(Root, "stubs") & ":" & Path.Combine(Bin, "MEDIHOME") & ":" & Environment.GetEnvironmentVariable("PATH")
        info.EnvironmentVariables("LD_LIBRARY_PATH") = Path.Combine(Root, "stubs")
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Program.HasExited Then Program.Kill()
        ' Kill only begins termination; waiting makes sure the process and its ports are gone
        ' before another collection starts its own copy.
        Program.WaitForExit()
    End Sub

    Private Shared Function FindRoot() As String
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(dir, "mileRio.slnx"))
            ' Trimming the trailing slash makes GetDirectoryName return the parent rather than the
            ' same folder.
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Return dir
    End Function

    ''' <summary>
    ''' Makes up to 100 connection attempts, 200 ms apart after each refusal, so about 20 s, then
    ''' throws a TimeoutException naming the port. A connection that opens is closed at once.
    ''' </summary>
    Public Shared Sub WaitForPort(port As Integer)
        For i = 1 To 100
            Try
                Using New TcpClient("127.0.0.1", port)
                End Using
                Return
            Catch ex As SocketException
                Threading.Thread.Sleep(200)
            End Try
        Next
        Throw New TimeoutException("port " & port)
    End Sub

    ''' <summary>Sends one request line to the gateway port and reads the reply to its end.</summary>
    Public Shared Function Gateway(request As Object) As String
        Using c As New TcpClient("127.0.0.1", 18001) With {.ReceiveTimeout = 30000}
            Dim s = c.GetStream()
            ' A string request is sent as it stands and any other object as its JSON, with no
            ' newline added.
            Dim b = Encoding.UTF8.GetBytes(If(TypeOf request Is String, request, JsonConvert.SerializeObject(request)))
            s.Write(b, 0, b.Length)
            ' ReadToEnd returns only when the program closes the connection, which marks the end
            ' of each reply. The 30 s receive timeout bounds the wait.
            Return New StreamReader(s, Encoding.UTF8).ReadToEnd()
        End Using
    End Function

    ''' <summary>The DATA of a gateway reply that must be OK.</summary>
    Public Shared Function Data(request As Object) As JToken
        Dim reply = Gateway(request)
        ' The reply must end with the EOF marker, which is removed before parsing. A RESULT other
        ' than OK fails the calling test instead of returning.
        Assert.EndsWith("<_HWN_HWA_DATA_EOF_>", reply)
        Dim answer = JObject.Parse(reply.Replace("<_HWN_HWA_DATA_EOF_>", ""))
        Assert.Equal("OK", CStr(answer("RESULT")))
        Return answer("DATA")
    End Function

    ''' <summary>Sends one desk message to the click port; "" when no answer comes within wait ms.</summary>
    Public Shared Function Desk(message As Object, Optional wait As Integer = 8000) As String
        Using c As New TcpClient("127.0.0.1", 20101) With {.ReceiveTimeout = wait}
            Dim b = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(message))
            c.GetStream().Write(b, 0, b.Length)
            ' The array bound is inclusive, so the buffer holds 65536 bytes, and a single Read
            ' returns whatever arrives first.
            Dim buffer(65535) As Byte
            Try
                Return Encoding.UTF8.GetString(buffer, 0, c.GetStream().Read(buffer, 0, buffer.Length))
            Catch ex As IOException
                ' A receive timeout surfaces as an IOException and yields "".
                Return ""
            End Try
        End Using
    End Function

    ''' <summary>Calls the Medihome service stand-in (POST, JSON).</summary>
    Public Shared Function Service(path As String, Optional body As Object = Nothing) As JObject
        Using wc As New WebClient With {.Encoding = Encoding.UTF8}
            ' Only "state" is fetched with GET; any other path is POSTed with the body serialised
            ' to JSON.
            If path = "state" Then Return JObject.Parse(wc.DownloadString("http://127.0.0.1:18080/state"))
            Return JObject.Parse(wc.UploadString("http://127.0.0.1:18080/" & path, JsonConvert.SerializeObject(body)))
        End Using
    End Function

    ''' <summary>Presses OK on the program's message box; False when none appears within 15 s.</summary>
    Public Shared Function CloseMessageBox() As Boolean
        For i = 1 To 75
            ' The 75 tries 200 ms apart make the 15 s. The search matches only windows named
            ' exactly OK, and the first id listed receives the Return key.
            Dim ids = Run("xdotool", "search --onlyvisible --name ^OK$").Trim()
            If ids <> "" Then
                Run("xdotool", "key --window " & Split(ids, vbLf)(0) & " Return")
                Return True
            End If
            Threading.Thread.Sleep(200)
        Next
        Return False
    End Function

    Public Shared Function Run(file As String, args As String) As String
        Using p = Process.Start(New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' Reads all output before waiting, so a child that fills the pipe cannot block. A
            ' non-zero exit code gives "", so callers treat a failed search as no match.
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return If(p.ExitCode = 0, output, "")
        End Using
    End Function

    Public Shared ReadOnly Property Today As String
        Get
            ' Read from the clock on each use, as yyyyMMdd.
            Return Date.Now.ToString("yyyyMMdd")
        End Get
    End Property
End Class

''' <summary>
''' Every class marked Collection("Program") shares one ProgramFixture, created before its first
''' test and disposed after its last.
''' </summary>
<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class

''' <summary>The clinic's database as the tests read and change it (csuser over TCP).</summary>
Public Class Db
    Public Shared Sub Reload()
        ' The script path is single-quoted for bash, and a non-zero exit fails the test.
        Using p = Process.Start("bash", $"'{Path.Combine(ProgramFixture.Root, "tests", "mileRio.Tests", "reload.sh")}'")
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    Public Shared Function Table(sql As String, ParamArray values() As Object) As DataTable
        Using con As New MySqlConnection("SERVER=127.0.0.1;PORT=3306;UID=csuser;PWD=<DB_PASSWORD>;DATABASE=cs2002")
            con.Open()
            Dim cmd As New MySqlCommand(sql, con)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim dt As New DataTable
            dt.Load(cmd.ExecuteReader())
            Return dt
        End Using
    End Function

    Public Shared Function Scalar(sql As String, ParamArray values() As Object) As Object
        Dim dt = Table(sql, values)
        ' Gives Nothing for an empty result; otherwise the first column of the first row.
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0)(0))
    End Function

    ''' <summary>The values of the only row of a query, as text.</summary>
    Public Shared Function Values(sql As String, ParamArray args() As Object) As String()
        ' Single fails unless the query returns exactly one row.
        Return Table(sql, args).Rows.Cast(Of DataRow).Single().ItemArray.Select(Function(v) CStr(v)).ToArray()
    End Function

    Public Shared Sub Exec(sql As String, ParamArray values() As Object)
        ' Reuses Table for statements without result rows; the empty table is dropped.
        Table(sql, values)
    End Sub
End Class
