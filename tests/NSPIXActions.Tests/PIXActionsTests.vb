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

    Private ReadOnly StandIn As Process
    Private ReadOnly Port As Integer

    Public Sub New()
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

    Private Function Device(Password As String) As PIXActions
        Dim obj As New PIXActions
        Assert.True(obj.InitCredentials("admin", Password))
        obj.Host = "127.0.0.1"
        obj.Port = Port
        Return obj
    End Function

    <Fact>
    Public Sub PushedLinesAreSavedAndShown()
        Dim obj As PIXActions = Device("cisco")
        Dim Lines As New ArrayList From {"hostname fw-test", "isakmp key secret address 192.0.2.9"}

        Dim Pushed As String = obj.PIX_Push_CLI(Lines, True)

        Assert.Contains("fw-test(config)# write memory", Pushed)
        Assert.DoesNotContain("<PRE>", Pushed)
        Assert.Equal(2, Lines.Count)
        Assert.Contains("hostname fw-test", obj.PIX_Write_Terminal())
        Assert.Contains("192.0.2.9", obj.PIX_Show_Crypto_ISAKMP())
        Assert.Contains("""outside"" is up", obj.PIX_Show_Interface())
        Assert.Contains("hostname fw-test", obj.CiscoSwitch_Show_Configuration())
    End Sub

    <Fact>
    Public Sub ImageUploadReachesFlash()
        Dim obj As PIXActions = Device("cisco")
        Dim Image As String = Path.GetTempFileName()
        File.WriteAllBytes(Image, New Byte(1233) {})

        obj.PIX_Push_CiscoPIXImage(FlashFileArea.Image, Image)

        Dim Flash As String = ""
        For i As Integer = 1 To 100
            Flash = obj.PIX_CLI("show flash")
            If Flash.Contains("flash:image 1234 bytes") Then Exit For
            Thread.Sleep(100)
        Next
        File.Delete(Image)
        Assert.Contains("flash:image 1234 bytes", Flash)
    End Sub

    <Fact>
    Public Sub WrongPasswordRaisesPIXError()
        Dim obj As PIXActions = Device("wrong")
        Dim Errors As New List(Of String)
        AddHandler obj.PIXError, Sub(SubRoutine As String, Message As String) Errors.Add(SubRoutine)

        Dim Result As String = obj.PIX_Show_Version()

        Assert.Contains("401", Result)
        Assert.Contains("CiscoPIX_HTTPS_Action - Cert", Errors)
        Assert.False(New PIXActions().InitCredentials("admin", ""))
    End Sub

End Class
