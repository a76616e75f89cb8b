Imports System.Net
Imports System.Net.Sockets
Imports MySql.Data.MySqlClient

''' <summary>
''' The server started in-process as ObtaViaService.OnStart starts it (ServerBase.StartServer on a
''' background thread), beside the ObtaVia.exe copy in the test output with its shipped
''' configuration (MariaDB database logging on 127.0.0.1, granted device 127.0.0.1), and a
''' Remoting proxy of its admin API.
''' </summary>
Public Class ServerFixture
    Public Const TestUser As String = "obtatests-user"
    Public Const TestDevice As String = "127.0.0.4"
    Public ReadOnly Folder As String = Path.GetDirectoryName(GetType(ServerBase).Assembly.Location)
    Public ReadOnly Manager As ISyslogServerManager

    Public Sub New()
        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE")) Then
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(Path.GetTempPath(), "obtavia-tests-eventlog"))
        End If
        Assert.True(File.Exists(Path.Combine(Folder, "serverconfiguration.cfg")), "shipped configuration beside ObtaVia.exe")
        ' What the tests look for starts absent.
        File.Delete(Path.Combine(Folder, "notgranted.xml"))
        Sql("DELETE FROM srcdstforensics WHERE device = INET_ATON('127.0.0.1') AND eventtag = '106023'")
        Sql("DELETE FROM users WHERE username = @p", TestUser)
        Sql("DELETE FROM devices WHERE ipaddress IN (@p, INET_ATON(@p))", TestDevice)

        Dim Server As New Thread(AddressOf New ServerBase().StartServer)
        Server.SetApartmentState(ApartmentState.MTA)
        Server.IsBackground = True
        Server.Start()
        Assert.True(WaitFor(AddressOf RemotingPortAnswers, 90), "Remoting port 3897 answers")
        Manager = CType(Activator.GetObject(GetType(ISyslogServerManager), "tcp://127.0.0.1:3897/ObtaVia.soap"), ISyslogServerManager)
    End Sub

    Private Function RemotingPortAnswers() As Boolean
        Try
            Using Client As New TcpClient
                Client.Connect("127.0.0.1", 3897)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>One syslog datagram to the server's UDP 514, sent from the given local address.</summary>
    Public Sub SendSyslog(FromAddress As String, Line As String)
        Using Client As New UdpClient(New IPEndPoint(IPAddress.Parse(FromAddress), 0))
            Dim Data As Byte() = Text.Encoding.ASCII.GetBytes(Line)
            Client.Send(Data, Data.Length, "127.0.0.1", 514)
        End Using
    End Sub

    ''' <summary>Lines to the server's TCP 1470 on the machine's own address, sent from the given local address.</summary>
    Public Sub SendTcpSyslog(FromAddress As String, Lines As String)
        Using Client As New TcpClient(New IPEndPoint(IPAddress.Parse(FromAddress), 0))
            Client.Connect(Dns.GetHostEntry(Dns.GetHostName).AddressList.First(Function(a) a.AddressFamily = AddressFamily.InterNetwork), 1470)
            Dim Data As Byte() = Text.Encoding.ASCII.GetBytes(Lines)
            Client.GetStream.Write(Data, 0, Data.Length)
        End Using
    End Sub

    ''' <summary>Runs a statement (or a count) on the server's database; @p is the one parameter.</summary>
    Public Function Sql(Statement As String, Optional Parameter As Object = Nothing) As Long
        Using Connection As New MySqlConnection("server=127.0.0.1;user id=logging;password=logging;database=logging")
            Connection.Open()
            Using Command As New MySqlCommand(Statement, Connection)
                Command.Parameters.AddWithValue("@p", Parameter)
                If Statement.StartsWith("SELECT") Then Return Convert.ToInt64(Command.ExecuteScalar())
                Return Command.ExecuteNonQuery()
            End Using
        End Using
    End Function

    Public Shared Function WaitFor(Check As Func(Of Boolean), Seconds As Integer) As Boolean
        Dim Until As DateTime = DateTime.Now.AddSeconds(Seconds)
        Do
            If Check() Then Return True
            Thread.Sleep(500)
        Loop While DateTime.Now < Until
        Return Check()
    End Function

    ''' <summary>A free TCP port on 127.0.0.1 for a stand-in.</summary>
    Public Shared Function FreePort() As Integer
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim FoundPort As Integer = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
        Return FoundPort
    End Function

    ''' <summary>A file of the repository (the folder holding stubs/), by its path parts.</summary>
    Public Shared Function RepoFile(ParamArray Parts As String()) As String
        Dim Root As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(Root, "stubs"))
            Root = Path.GetDirectoryName(Root.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return Path.Combine({Root}.Concat(Parts).ToArray())
    End Function
End Class

''' <summary>A Python server on 127.0.0.1 until disposed; Arguments after the script.</summary>
Public Class PythonServer
    Implements IDisposable
    Private ReadOnly Proc As Process

    Public Sub New(Script As String, Arguments As String)
        Dim Info As New ProcessStartInfo("/usr/bin/python3", """" & Script & """ " & Arguments)
        Info.UseShellExecute = False
        Info.RedirectStandardOutput = True
        Proc = Process.Start(Info)
        Assert.Equal("ready", Proc.StandardOutput.ReadLine())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Proc.HasExited Then Proc.Kill()
        Proc.WaitForExit()
        Proc.Dispose()
    End Sub
End Class

<CollectionDefinition("Server")>
Public Class ServerCollection
    Implements ICollectionFixture(Of ServerFixture)
End Class
