Imports System.Net.Sockets

''' <summary>
''' Shares the Program fixture, so the program here is the one its constructor started after
''' clearing the log, rules and Run key.
''' </summary>
<Collection("Program")>
Public Class StartTests

    <Fact>
    Public Sub StartRegistersAutostartOpensFirewallListensAndLaunchesTheGateway()
        ' Single fails unless exactly one Run key value is named MediHome, and that value must be
        ' the full path of mileRio.exe in the build folder.
        Dim autostart = XElement.Load(ProgramFixture.RunKeyValues).Elements("value").Single(Function(v) v.@name = "MediHome")
        Assert.Equal(Path.Combine(ProgramFixture.Bin, "mileRio.exe"), autostart.Value)
        ' The rule for the click port must list 20101 as its localport, with any number of spaces
        ' after the colon.
        Assert.Matches("localport: +20101", ProgramFixture.Run("netsh", "advfirewall firewall show rule name=20101"))
        ' Each connection that is refused throws and fails the test.
        Using New TcpClient("127.0.0.1", 18001)
        End Using
        Using New TcpClient("127.0.0.1", 20101)
        End Using
        Dim launched = File.ReadAllText(Path.Combine(ProgramFixture.Bin, "MEDIHOME", "launcher.log"))
        ' The launch arguments include the clinic number the fixture gave the service, and the
        ' service's address and port.
        Assert.Contains("--CMD=LAUNCH --COMP_ID=1002 --COMP_PASS=1002 --CUST_ID=12345678 --PRG_ID=MediGW --_API_SVR=127.0.0.1:18080 --_GW_CONN_GB=RELAY_SVR", launched)
    End Sub

End Class

''' <summary>A start whose SuClient.ini has no database address.</summary>
<Collection("Alone")>
Public Class BlankDatabaseAddressTests

    <Fact>
    Public Sub BlankDatabaseAddressShowsTheCodesMessage()
        ' A fixed temp folder, reused between runs; copied files overwrite what is there.
        Dim folder = Path.Combine(Path.GetTempPath(), "mileRio-blank-ini")
        Directory.CreateDirectory(folder)
        ' Only files at the top level of the build folder are copied, not its subfolders.
        For Each f In Directory.GetFiles(ProgramFixture.Bin)
            File.Copy(f, Path.Combine(folder, Path.GetFileName(f)), True)
        Next
        ' Replaces SuClient.ini with a [0002] section whose key 02 is empty.
        File.WriteAllLines(Path.Combine(folder, "SuClient.ini"), {"[0002]", "02=", "04=cs2002", "05=4", "106=3306"})
        Assert.True(StartShowsMessageBox(folder))
    End Sub

    ''' <summary>Starts a copy in folder: True when it shows a message box (closed here); the copy is ended.</summary>
    Public Shared Function StartShowsMessageBox(folder As String) As Boolean
        Using program = ProgramFixture.Start(folder)
            Try
                Return ProgramFixture.CloseMessageBox()
            Finally
                ' Finally ends the copy whether or not a box appeared; Using then releases the
                ' Process object.
                If Not program.HasExited Then program.Kill()
            End Try
        End Using
    End Function

End Class

''' <summary>Starts with the sample's gateway setting changed, each in a copy of its own.</summary>
<Collection("Alone")>
Public Class GatewaySettingAtStartTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Reloading after each test restores the changed setting for whatever runs next.
        Db.Reload()
    End Sub

    Private Shared Sub Change(sql As String)
        Db.Reload()
        Db.Exec(sql)
        ' Sets NETSH_RULES here because no ProgramFixture serves these tests, and the started copy
        ' inherits this process's environment.
        Environment.SetEnvironmentVariable("NETSH_RULES", ProgramFixture.NetshRules)
        File.Delete(ProgramFixture.NetshRules)
    End Sub

    <Fact>
    Public Sub FirewallOpensTheConfiguredClickPort()
        ' bl_etc3 holds three ports separated by slashes. The third becomes the click port, 20102
        ' here instead of 20101, as the wait and the rule check show.
        Change("UPDATE baselist SET bl_etc3 = '18080/18001/20102' WHERE bl_code = 'CInsurance'")
        Using program = ProgramFixture.Start(ProgramFixture.Bin)
            Try
                ' Waiting for the port first means the firewall rule is checked only after the
                ' copy is listening.
                ProgramFixture.WaitForPort(20102)
                Assert.Matches("localport: +20102", ProgramFixture.Run("netsh", "advfirewall firewall show rule name=20102"))
            Finally
                If Not program.HasExited Then program.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub MissingGatewaySettingShowsTheCodesMessage()
        Change("DELETE FROM baselist WHERE bl_code = 'CInsurance'")
        Assert.True(BlankDatabaseAddressTests.StartShowsMessageBox(ProgramFixture.Bin))
    End Sub

End Class

''' <summary>The tray icon's menu of a copy started as the tests start it.</summary>
<Collection("Alone")>
Public Class TrayTests

    <Fact>
    Public Sub TrayMenuEndEndsTheProgramAndClosesItsPorts()
        ' Windows visible before the start; only windows that appear after it can be the
        ' program's.
        Dim before = Windows()
        ' Geometry of the window named exactly panel, which the icon must lie within.
        Dim panel = before(ProgramFixture.Run("xdotool", "search --onlyvisible --name ^panel$").Trim())
        Using program = ProgramFixture.Start(ProgramFixture.Bin)
            Try
                ProgramFixture.WaitForPort(18001)
                ProgramFixture.WaitForPort(20101)
                ' The icon is the program's window that the system tray (trayer's panel) holds.
                Dim icon = NewWindow(before, Function(g) g(0) >= panel(0) AndAlso g(0) < panel(0) + panel(2) AndAlso g(1) < panel(1) + panel(3))
                ' Taken after the icon appears, so the menu is the only window new since then.
                Dim shown = Windows()
                ' Right-clicks 12 px into the icon to open its menu.
                ProgramFixture.Run("xdotool", $"mousemove --window {icon} 12 12 click 3")
                Dim menu = NewWindow(shown, Function(g) True)
                ' Left-clicks 30 px across and 13 px down the menu; the item there must end the
                ' program within 15 s.
                ProgramFixture.Run("xdotool", $"mousemove --window {menu} 30 13 click 1")
                Assert.True(program.WaitForExit(15000))
                ' After exit, a connection to either port must be refused.
                For Each port In {18001, 20101}
                    Assert.Throws(Of SocketException)(Sub()
                                                          Using New TcpClient("127.0.0.1", port)
                                                          End Using
                                                      End Sub)
                Next
            Finally
                If Not program.HasExited Then program.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>The visible windows: id, then x, y, width and height.</summary>
    Private Shared Function Windows() As Dictionary(Of String, Integer())
        Dim list As New Dictionary(Of String, Integer())
        ' For each id, getwindowgeometry --shell prints lines such as X=, Y=, WIDTH= and HEIGHT=,
        ' and each value is parsed to an integer in that order.
        For Each id In Split(ProgramFixture.Run("xdotool", "search --onlyvisible .*").Trim(), vbLf)
            Dim g = Split(ProgramFixture.Run("xdotool", "getwindowgeometry --shell " & id), vbLf)
            list(id) = {"X=", "Y=", "WIDTH=", "HEIGHT="}.Select(Function(k) CInt(g.First(Function(l) l.StartsWith(k)).Substring(k.Length))).ToArray()
        Next
        Return list
    End Function

    ''' <summary>The first visible window, not among before, that fits; waits up to 15 s.</summary>
    Private Shared Function NewWindow(before As Dictionary(Of String, Integer()), fits As Func(Of Integer(), Boolean)) As String
        ' Takes a fresh snapshot every 200 ms, 75 times, so about 15 s, before throwing.
        For i = 1 To 75
            Dim found = Windows().FirstOrDefault(Function(w) Not before.ContainsKey(w.Key) AndAlso fits(w.Value)).Key
            If found IsNot Nothing Then Return found
            Threading.Thread.Sleep(200)
        Next
        Throw New TimeoutException("window")
    End Function

End Class

''' <summary>
''' Has no fixture, so each test starts its own copy. With parallelization off, collections run one
''' at a time, so the shared program is not holding the ports while these copies bind them.
''' </summary>
<CollectionDefinition("Alone")>
Public Class AloneCollection
End Class
