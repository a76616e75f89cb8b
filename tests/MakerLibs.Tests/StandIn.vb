Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Runs one of the Python stand-ins in stubs/ on a free 127.0.0.1 port, recording into a
''' temporary folder, until disposed.
''' </summary>
Public Class StandIn
    Implements IDisposable

    ''' <summary>
    ''' The port is chosen before the script starts and is handed to it on its command line.
    ''' </summary>
    Public ReadOnly Port As Integer
    Public ReadOnly OutPath As String
    Private ReadOnly Proc As Process

    Public Sub New(Script As String)
        Dim Root As String = AppDomain.CurrentDomain.BaseDirectory
        ' Starting at the test binaries' folder, the loop climbs parent folders until one contains
        ' stubs.
        Do Until Directory.Exists(Path.Combine(Root, "stubs"))
            Root = Path.GetDirectoryName(Root.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Port = FreePort()
        OutPath = Path.Combine(Path.GetTempPath(), "makerlibs-" & Guid.NewGuid.ToString("N"))
        ' The command line is the quoted script path, the port and the quoted output folder.
        Dim Info As New ProcessStartInfo("python3", """" & Path.Combine(Root, "stubs", Script) & """ " & Port & " """ & OutPath & """")
        Info.UseShellExecute = False
        Info.RedirectStandardOutput = True
        Proc = Process.Start(Info)
        ' The constructor blocks until the script's first line of output is "ready", so no test
        ' connects before it listens.
        Assert.Equal("ready", Proc.StandardOutput.ReadLine())
    End Sub

    Public Shared Function FreePort() As Integer
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim FoundPort As Integer = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
        Return FoundPort
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The process is waited for before the folder is deleted, so the script no longer writes
        ' into it.
        If Not Proc.HasExited Then Proc.Kill()
        Proc.WaitForExit()
        Proc.Dispose()
        If Directory.Exists(OutPath) Then Directory.Delete(OutPath, True)
    End Sub
End Class
