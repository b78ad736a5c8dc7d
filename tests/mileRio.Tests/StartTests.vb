Imports System.Net.Sockets

<Collection("Program")>
Public Class StartTests

    <Fact>
    Public Sub StartRegistersAutostartOpensFirewallListensAndLaunchesTheGateway()
        Dim autostart = XElement.Load(ProgramFixture.RunKeyValues).Elements("value").Single(Function(v) v.@name = "MediHome")
        Assert.Equal(Path.Combine(ProgramFixture.Bin, "mileRio.exe"), autostart.Value)
        Assert.Matches("localport: +20101", ProgramFixture.Run("netsh", "advfirewall firewall show rule name=20101"))
        Using New TcpClient("127.0.0.1", 18001)
        End Using
        Using New TcpClient("127.0.0.1", 20101)
        End Using
        Dim launched = File.ReadAllText(Path.Combine(ProgramFixture.Bin, "MEDIHOME", "launcher.log"))
        Assert.Contains("--CMD=LAUNCH --COMP_ID=1002 --COMP_PASS=1002 --CUST_ID=12345678 --PRG_ID=MediGW --_API_SVR=127.0.0.1:18080 --_GW_CONN_GB=RELAY_SVR", launched)
    End Sub

End Class

''' <summary>A start whose SuClient.ini has no database address.</summary>
<Collection("Alone")>
Public Class BlankDatabaseAddressTests

    <Fact>
    Public Sub BlankDatabaseAddressShowsTheCodesMessage()
        Dim folder = Path.Combine(Path.GetTempPath(), "mileRio-blank-ini")
        Directory.CreateDirectory(folder)
        For Each f In Directory.GetFiles(ProgramFixture.Bin)
            File.Copy(f, Path.Combine(folder, Path.GetFileName(f)), True)
        Next
        File.WriteAllLines(Path.Combine(folder, "SuClient.ini"), {"[0002]", "02=", "04=cs2002", "05=4", "106=3306"})
        Using program = ProgramFixture.Start(folder)
            Try
                Assert.True(ProgramFixture.CloseMessageBox())
            Finally
                If Not program.HasExited Then program.Kill()
            End Try
        End Using
    End Sub

End Class

<CollectionDefinition("Alone")>
Public Class AloneCollection
End Class
