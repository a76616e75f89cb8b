Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports NSPIXActions
Imports PelbeVel
Imports Xunit

' Runs PIXActions against the pix-admin stand-in (stubs/pix-admin) on a free port of 127.0.0.1.
Public Class PIXActionsTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit constructs the class anew for each test and disposes it afterwards, so every test gets
    ''' its own pix_admin process and port.
    ''' </summary>
    Private ReadOnly StandIn As Process
    Private ReadOnly Port As Integer

    Public Sub New()
        ' Port 0 makes the system pick a free port. The listener is stopped so the script can bind
        ' that port.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
        Dim Root As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(Root, "stubs"))
            Root = Path.GetDirectoryName(Root.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Dim Info As New ProcessStartInfo("python3", """" & Path.Combine(Root, "stubs", "pix-admin", "pix_admin.py") & """ " & Port & " --user admin --password cisco")
        Info.UseShellExecute = False
        StandIn = Process.Start(Info)
        ' The script's port is probed up to 100 times, 100 ms apart, giving it about ten seconds
        ' to start listening.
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

    ''' <summary>
    ''' InitCredentials has to succeed before Host and Port are set.
    ''' </summary>
    Private Function Device() As PIXActions
        Dim obj As New PIXActions
        Assert.True(obj.InitCredentials("admin", "cisco"))
        obj.Host = "127.0.0.1"
        obj.Port = Port
        Return obj
    End Function

    ' Show, push with write memory and a refused login go through the server's API in
    ' ObtaVia.Tests (InfrastructureTests.PixActions_ShowVersionAndPushedLines_ThroughTheApi);
    ' here only the paths that test does not take.

    <Fact>
    Public Sub SwitchCommandGoesAsPathWordsAtLevel15()
        Assert.Contains("hostname pix", Device().CiscoSwitch_Show_Configuration())
    End Sub

    <Fact>
    Public Sub TwoImageUploadsStartedTogetherEachReachTheirFlashArea()
        Dim obj As PIXActions = Device()
        Dim Image As String = Path.GetTempFileName()
        Dim Pdm As String = Path.GetTempFileName()
        ' A VB array bound is its highest index, so Byte(1233) holds 1234 bytes and Byte(2344)
        ' holds 2345. These are the sizes show flash must report.
        File.WriteAllBytes(Image, New Byte(1233) {})
        File.WriteAllBytes(Pdm, New Byte(2344) {})

        ' Both pushes are issued back to back. The loop then polls show flash for up to about ten
        ' seconds, since the uploads may complete after these calls return.
        obj.PIX_Push_CiscoPIXImage(FlashFileArea.Image, Image)
        obj.PIX_Push_CiscoPIXImage(FlashFileArea.ASDM, Pdm)

        Dim Flash As String = ""
        For i As Integer = 1 To 100
            Flash = obj.PIX_CLI("show flash")
            If Flash.Contains("flash:image 1234 bytes") AndAlso Flash.Contains("flash:pdm 2345 bytes") Then Exit For
            Thread.Sleep(100)
        Next
        ' The temporary files are deleted before the assertions, so they are removed even when an
        ' assertion fails.
        File.Delete(Image)
        File.Delete(Pdm)
        Assert.Contains("flash:image 1234 bytes", Flash)
        Assert.Contains("flash:pdm 2345 bytes", Flash)
    End Sub

    <Fact>
    Public Sub FilePushSendsTheGivenFileToTheGivenUrl()
        Device()
        Dim Pdm As String = Path.GetTempFileName()
        File.WriteAllBytes(Pdm, New Byte(2344) {})
        ' No PIXActions member calls the push, so it is called on the module.
        Dim Push = GetType(PIXActions).Assembly.GetType("NSPIXActions.PIXCode").GetMethod("CiscoPIX_HTTPS_Push_File_Action")

        ' The method is Shared, so it is invoked with no target. The arguments are the upload URL,
        ' user, password and local file path.
        Dim Answer As String = CStr(Push.Invoke(Nothing, {"https://127.0.0.1:" & Port & "/flash/pdm", "admin", "cisco", Pdm}))
        File.Delete(Pdm)
        Assert.Contains("Writing 2345 bytes to flash:pdm", Answer)
    End Sub

    <Fact>
    Public Sub MissingPasswordAndRefusedLoginRaisePIXError()
        Dim obj As New PIXActions
        Dim Errors As New List(Of String)
        ' Only the routine names are collected, and the assertions compare those.
        AddHandler obj.PIXError, Sub(SubRoutine As String, Message As String) Errors.Add(SubRoutine)

        ' An empty password is refused locally and reported with the routine name InitCredentials.
        Assert.False(obj.InitCredentials("admin", ""))
        Assert.Equal({"InitCredentials"}, Errors)
        ' A wrong password passes InitCredentials. It is only refused when PIX_Show_Version logs
        ' in.
        Assert.True(obj.InitCredentials("admin", "wrong"))
        obj.Host = "127.0.0.1"
        obj.Port = Port
        obj.PIX_Show_Version()

        Assert.Contains("CiscoPIX_HTTPS_Action - Cert", Errors)
    End Sub

End Class
