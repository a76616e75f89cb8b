Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports RedFishApiStandard
Imports RedfishApiStandardClasses
Imports Xunit

' Runs RedfishApiClass against the redfish-bmc stand-in (stubs/redfish-bmc) on a free port of 127.0.0.1.
Public Class RedfishApiClassTests
    Implements IDisposable

    Private ReadOnly StandIn As Process
    Private ReadOnly Host As String

    Public Sub New()
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port As Integer = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
        Host = "127.0.0.1:" & Port
        Dim Root As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test binaries' directory until an ancestor holding a "stubs" folder is
        ' found. Host and port are fixed before this, so only the script path depends on it.
        Do Until Directory.Exists(Path.Combine(Root, "stubs"))
            Root = Path.GetDirectoryName(Root.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        ' The script path is quoted in case it contains spaces. The credentials given here, admin
        ' and secret, are what the tests below log in with or deliberately get wrong.
        Dim Info As New ProcessStartInfo("python3", """" & Path.Combine(Root, "stubs", "redfish-bmc", "redfish_bmc.py") & """ " & Port & " --user admin --password secret")
        Info.UseShellExecute = False
        StandIn = Process.Start(Info)
        ' Polls up to 100 times at 100 ms, about 10 s in all, until a connection is accepted. If
        ' none ever is, the loop ends quietly and the tests fail on their first request.
        For i As Integer = 1 To 100
            Try
                Using Client As New TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StandIn.Kill()
        StandIn.WaitForExit()
    End Sub

    <Fact>
    Public Sub DiscoversRootServiceAndChassisList()
        ' The calls are chained: the root service supplies the Chassis link, the list is built
        ' from that root, and each entry's odataid is fetched on its own.
        Dim Api As New RedfishApiClass(Host, "admin", "secret", RedfishApiClass.HTTPProtocol.http, 5, False)

        Dim RootResult As RedfishRootserviceResult = Api.redfishDiscoverRootService()
        Assert.True(RootResult.Status, RootResult.StatusText)
        Assert.Equal("/redfish/v1/Chassis", RootResult.Root.Chassis.odataid)

        Dim ChassisResult As RedfishChassisListResult = Api.redfishDiscoverChassisList(RootResult.Root)
        Assert.True(ChassisResult.Status, ChassisResult.StatusText)
        Assert.Equal("SN0001", ChassisResult.ChassisList.Single().SerialNumber)

        Dim ByUri As RedfishChassisResult = Api.redfishGetChassisByChassisURI(ChassisResult.ChassisList(0).odataid)
        Assert.Equal("RackMount", ByUri.Chassis.ChassisType)
        Assert.Equal("EC1A 1BB", ByUri.Chassis.Location.PostalAddress.PostalCode)
    End Sub

    <Fact>
    Public Sub WrongPasswordFailsChassisListButNotOpenRoot()
        Dim Api As New RedfishApiClass(Host, "admin", "wrong", RedfishApiClass.HTTPProtocol.http, 5, False)

        ' The root is expected to load even with a wrong password. Only the authenticated chassis
        ' list fails, and the raw fetch exposes the HTTP 401 as ResponseCode.
        Dim RootResult As RedfishRootserviceResult = Api.redfishDiscoverRootService()
        Assert.True(RootResult.Status)

        Dim ChassisResult As RedfishChassisListResult = Api.redfishDiscoverChassisList(RootResult.Root)
        Assert.False(ChassisResult.Status)
        Assert.Equal("Error in redfishDiscoveryChassisList - No Redfish Chassis list found", ChassisResult.StatusText)

        Dim Raw As RedFishData = Api.getRedfishJsonData("/redfish/v1/Chassis/1")
        Assert.False(Raw.Status)
        Assert.Equal("401", Raw.ResponseCode)
    End Sub

End Class
