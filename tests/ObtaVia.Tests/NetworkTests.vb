Imports System.Globalization

''' <summary>
''' Notifications, live device tools and service monitors through the running server, against
''' servers on 127.0.0.1 that each test starts: the SMTP and webhook stand-ins of stubs/, local
''' web and FTP servers (netservers.py) and snmpd.
''' </summary>
<Collection("Server")>
Public Class NetworkTests
    ''' <summary>
    ''' The user created by NotificationReceivers as the SMS recipient. Its row is deleted before it
    ''' is added and again on disposal.
    ''' </summary>
    Private Const SmsUser As String = "obtatests-sms"
    ''' <summary>
    ''' The numeric form of this address is written out in Monitor.
    ''' </summary>
    Private Const MonitorDevice As String = "127.0.0.6"
    Private ReadOnly Server As ServerFixture

    Public Sub New(Fixture As ServerFixture)
        Server = Fixture
    End Sub

    <Fact>
    Public Sub NotificationsSetUpThroughApi_AreSaved_AndTestMessagesReachTheirServers()
        Dim Marker As String = "obtatests-" & Guid.NewGuid.ToString("N")
        ' Using ensures that Dispose puts the server's SMTP and SMS settings back even when an
        ' assertion fails.
        Using Receivers As New NotificationReceivers(Server, "SMSNOWHTTP")
            Assert.True(Server.Manager.CreateEmailNotification(True, Marker, "obtatests@example.com", "ops@example.com", "%DESCRIPTION%", "%EVENTDATA%"))
            Dim Slack As String = Receivers.Create(NotificationType.slack, "slack")
            Dim Teams As String = Receivers.Create(NotificationType.MSTeams, "teams")
            ' Notifications are persisted to this XML file in the server folder, so the marker and
            ' the new Slack notification's ID must appear in it.
            Dim Saved As String = File.ReadAllText(Path.Combine(Server.Folder, "notificationsettings.xml"))
            Assert.Contains(Marker, Saved)
            Assert.Contains(Slack, Saved)

            Assert.True(Server.Manager.SendSMTPTestMessage("obtatests@example.com", Marker, "SMTP test", "ops@example.com", Nothing))
            Assert.True(Server.Manager.TstSlackNotification(Slack, Marker & " slack").Status)
            Assert.True(Server.Manager.TstMSTeamsNotification(Teams, Marker & " teams").Status)
            Assert.True(Server.Manager.TstSMSNotification(SmsUser, Marker & " sms"))

            Assert.True(Receivers.MailArrived(Marker), "test mail at the SMTP server")
            Assert.True(Receivers.Posted("/slack", Marker & " slack"), "Slack webhook")
            Assert.True(Receivers.Posted("/teams", Marker & " teams"), "Teams webhook")
            ' The HTTP gateway's request holds the user's mobile number and the marker; Posted
            ' unescapes it before matching.
            Assert.True(Receivers.Posted("PhoneNumber=4512345678", Marker), "SMS over HTTP")
            ' An unknown notification ID gives a failed status instead of sending.
            Assert.False(Server.Manager.TstSlackNotification("no-such-notification", Marker).Status)
        End Using
    End Sub

    <Fact>
    Public Sub EventRuleWithNotifications_SendsMailSmsSlackAndTeams()
        Dim Marker As String = "obtatests-" & Guid.NewGuid.ToString("N")
        Using Receivers As New NotificationReceivers(Server, "SMSNEOSEC")
            ' The placeholders in the templates are filled in when the event fires, so every
            ' channel carries the marker from the syslog text.
            Dim Notifications As New ArrayList From {
                Receivers.Create(NotificationType.Email, "obtatests@example.com", "ops@example.com", "Alert %DESCRIPTION%", "%EVENTDATA% on %DEVICEIP%"),
                Receivers.Create(NotificationType.SMS, SmsUser, "%EVENTDATA%"),
                Receivers.Create(NotificationType.slack, "slack", "", "%EVENTDATA%"),
                Receivers.Create(NotificationType.MSTeams, "teams", "%EVENTDATA%", "%DESCRIPTION%")}
            ' A STDSYSLOG device keys its event rules on the severity; user.warning (PRI 12) is 4.
            Server.Manager.RemoveEventAction("127.0.0.1", "4")
            Server.Manager.AddEventAction("127.0.0.1", New mLogMessageEventAction With {
                .LogMessageName = "4", .EventDescription = "obtatests notified", .EventEnabled = True, .AlertEnabled = True,
                .EventNotificationEnabled = True, .EventNotificationArray = Notifications})
            Try
                ' PRI 12 is facility user (1) × 8 + severity warning (4). The invariant culture
                ' gives English month names in the timestamp.
                Server.SendSyslog("127.0.0.1", "<12>" & Date.Now.ToString("MMM dd HH:mm:ss", CultureInfo.InvariantCulture) & " obtatests: " & Marker)

                Assert.True(Receivers.MailArrived(Marker), "alert mail")
                Assert.True(Receivers.Posted("4512345678;", Marker), "SMS datagram")
                Assert.True(Receivers.Posted("/slack", Marker), "Slack post")
                Assert.True(Receivers.Posted("/teams", Marker), "Teams post")
            Finally
                ' Removed in Finally so the rule does not notify on later messages at that
                ' severity.
                Server.Manager.RemoveEventAction("127.0.0.1", "4")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub LiveTools_AnswerFromLocalHosts()
        Using Web As New WebServers()
            Dim DeviceID As String = Server.Manager.getDeviceSettings("127.0.0.1").DeviceID
            Assert.Contains("Success", Server.Manager.Ping("127.0.0.1", 1000, 64))
            Assert.Contains("Address: 127.0.0.1", Server.Manager.Traceroute("127.0.0.1", 1000, 5))
            ' The Value of the result carries the HTTP status code: 200 for the file that exists,
            ' 404 for the missing one.
            Assert.Equal(200, CInt(Server.Manager.getHTTPStatus(DeviceID, "127.0.0.1:" & Web.HttpPort & "/index.html").Value))
            Assert.Equal(404, CInt(Server.Manager.getHTTPStatus(DeviceID, "127.0.0.1:" & Web.HttpPort & "/missing").Value))
            ' The JSON path sensor.value reads 42 from data.json.
            Assert.Equal(42, CInt(Server.Manager.getHTTPJSONStatus(DeviceID, "HTTP", "127.0.0.1:" & Web.HttpPort & "/data.json", "sensor.value").Value))
            Assert.Equal("Up", Server.Manager.getTCPConnectStatus(DeviceID, "127.0.0.1", Web.HttpPort, 2000).Value)
            ' FreePort gives a port that nothing listens on, so the TCP check must report Down.
            Assert.Equal("Down", Server.Manager.getTCPConnectStatus(DeviceID, "127.0.0.1", ServerFixture.FreePort(), 2000).Value)
            ' This logs in to the FTP server on port 21 that WebServers starts.
            Assert.True(Server.Manager.getFTPStatus(DeviceID, "127.0.0.1", "obtatests", "obtatests", True, "/").Status)
            Assert.Contains("127.0.0.1", Server.Manager.GetIPAddressFromHostName("localhost"))
        End Using

        Dim Credential As New DeviceCredential With {.CommunityRead = "testread", .CommunityWrite = "testwrite", .ProtocolVersion = 2}
        Assert.Contains("NSSnmpInfo test agent", CStr(Server.Manager.SNMPMonitorTest("127.0.0.1", "testread", "", "1.3.6.1.2.1.1.1.0", 2).Value))
        ' GetNext from the sysDescr instance must return the next OID in the system group.
        Assert.Equal("1.3.6.1.2.1.1.2.0", Server.Manager.SNMPGetNext("127.0.0.1", "1.3.6.1.2.1.1.1.0", Credential).OID)
        Assert.Contains(Server.Manager.SNMPWalkSubtree2("127.0.0.1", "testread", 2, "1.3.6.1.2.1.1"), Function(w) w.OID = "1.3.6.1.2.1.1.5.0")
        ' Read before the write, so Finally can write the old location back even when an assertion
        ' fails.
        Dim OldLocation As String = CStr(Server.Manager.SNMPMonitorTest("127.0.0.1", "testread", "", "1.3.6.1.2.1.1.6.0", 2).Value)
        Try
            Assert.True(Server.Manager.SNMPWriteLocationToDevice("127.0.0.1", "testread", "testwrite", "obtatests-room").Status)
            Assert.Equal("obtatests-room", CStr(Server.Manager.SNMPMonitorTest("127.0.0.1", "testread", "", "1.3.6.1.2.1.1.6.0", 2).Value))
        Finally
            Server.Manager.SNMPWriteLocationToDevice("127.0.0.1", "testread", "testwrite", OldLocation)
        End Try
    End Sub

    <Fact>
    Public Sub PortMonitors_StoreValuesAndStatuses()
        Dim Left As DeviceSettings = Server.Manager.getDeviceSettings(MonitorDevice)
        If Left IsNot Nothing Then Server.Manager.DeleteDevice(Left.DeviceID, MonitorDevice)
        ' snmpdata rows are deleted before the monitors, because the subquery finds them through
        ' snmpmonitors.
        Server.Sql("DELETE FROM snmpdata WHERE id IN (SELECT id FROM snmpmonitors WHERE device = INET_ATON(@p))", MonitorDevice)
        Server.Sql("DELETE FROM snmpmonitors WHERE device = INET_ATON(@p)", MonitorDevice)
        ' The devices row is matched by the address both as text and as a number.
        Server.Sql("DELETE FROM devices WHERE ipaddress IN (@p, INET_ATON(@p))", MonitorDevice)
        Using Web As New WebServers()
            ' Added without an SNMP credential.
            Assert.True(Server.Manager.AddNewDevice(New DeviceSettings With {.IPAddress = MonitorDevice, .HostName = "obtatests-monitors", .DeviceType = "STDSYSLOG"}).State)
            Try
                ' The stand-in's certificate is self-signed: a PIX action (here one refused for its empty
                ' password) makes the process accept every certificate, as the server does from then on.
                Server.Manager.getPIXConfiguration("", "", "127.0.0.1")
                Dim Url As String = "127.0.0.1:" & Web.HttpPort
                ' Each key becomes part of the monitor's description ("obtatests web" and so on),
                ' which is how Stored finds the row.
                Dim Monitors As New Dictionary(Of String, SNMPMonitorConfiguration) From {
                    {"web", Monitor(MonitorType.WebPage, Url & "/index.html", "")},
                    {"missing", Monitor(MonitorType.WebPage, Url & "/missing", "")},
                    {"json", Monitor(MonitorType.WebPageJSON, Url & "/data.json", ",,,HTTP,sensor.value")},
                    {"decimal", Monitor(MonitorType.WebPageJSON, Url & "/data.json", ",,,HTTP,sensor.ratio")},
                    {"null", Monitor(MonitorType.WebPageJSON, Url & "/data.json", ",,,HTTP,sensor.state")},
                    {"secure", Monitor(MonitorType.SecureWebPage, "127.0.0.1:" & Web.HttpsPort & "/index.html", "")},
                    {"certificate", Monitor(MonitorType.HTTPS_Certificate_Expiry_Date, "127.0.0.1", ",,," & Web.HttpsPort)},
                    {"tcp", Monitor(MonitorType.TCPPORT, CStr(Web.HttpPort), "127.0.0.1")},
                    {"closed", Monitor(MonitorType.TCPPORT, CStr(ServerFixture.FreePort()), "127.0.0.1")},
                    {"mistyped", Monitor(MonitorType.WebPage, "127.0.0.1:80800/index.html", "")},
                    {"icmp", Monitor(MonitorType.WebPage_ICMP, "127.0.0.1", "")},
                    {"ftp", Monitor(MonitorType.FTP, "127.0.0.1", "obtatests,obtatests,FALSE,/")}}
                For Each Item In Monitors
                    Item.Value.Description = "obtatests " & Item.Key
                    Dim Added As SNMP_Data = Server.Manager.SNMPAddMonitor(Item.Value)
                    Assert.True(Added.Status, Item.Key & ": " & Added.StatusText)
                Next
                ' The statistics poll runs the port monitors of a device that is up, with no SNMP credential.
                Dim Settings As DeviceSettings = Server.Manager.getDeviceSettings(MonitorDevice)
                ' The device is saved as up with a 500 ms timeout and a one-minute statistics
                ' period, and that save starts the poll.
                Settings.Status = DeviceStatus.Up
                Settings.AvailabilityTimeout = 500
                Settings.StatisticsEnableSNMP = True
                Settings.SNMPStatisticsInterval = 1
                Server.Manager.SaveDeviceSettings(MonitorDevice, Settings)

                ' Up to 75 s, until every monitor has a non-empty status text, which means each
                ' one has been polled at least once.
                Assert.True(ServerFixture.WaitFor(Function() Monitors.Keys.All(Function(k) Stored(k, "m.statustext") <> ""), 75), "every monitor polled")
                Assert.StartsWith("200 OK", Stored("web", "m.statustext"))
                ' For page monitors, avgval holds the HTTP status code.
                Assert.Equal("200", Stored("web", "d.avgval"))
                Assert.Contains("(404)", Stored("missing", "m.statustext"))
                Assert.Equal("404", Stored("missing", "d.avgval"))
                ' A URL no request can be made for (port out of range) is a failed check: down.
                Assert.Equal("0", Stored("mistyped", "m.statusseverity"))
                Assert.Equal("42", Stored("json", "m.lastvalue"))
                Assert.Equal("17.5", Stored("decimal", "d.avgval"))
                ' A JSON null is a value the check read, not a failed check.
                Assert.Equal("OK", Stored("null", "m.statustext"))
                Assert.StartsWith("200 OK", Stored("secure", "m.statustext"))
                Assert.InRange(CInt(Stored("certificate", "m.lastvalue")), 29, 30)
                Assert.StartsWith("Expire in", Stored("certificate", "m.lasttextvalue"))
                Assert.Equal("Up", Stored("tcp", "m.statustext"))
                Assert.Equal("1", Stored("tcp", "d.avgval"))
                Assert.StartsWith("Down", Stored("closed", "m.statustext"))
                Assert.Equal("0", Stored("closed", "d.avgval"))
                Assert.Equal("OK", Stored("icmp", "m.statustext"))
                Assert.Equal("Up", Stored("ftp", "d.valuestr"))
            Finally
                ' Deleting the device in Finally also stops its statistics timer.
                Server.Manager.DeleteDevice(Server.Manager.getDeviceSettings(MonitorDevice).DeviceID, MonitorDevice)
            End Try
        End Using
    End Sub

    Private Function Monitor(Type As MonitorType, OID As String, WQL As String) As SNMPMonitorConfiguration
        ' 127 × 16777216 + 6 = 2130706438 is the numeric form of MonitorDevice. Every monitor here
        ' uses the agent type Agent_tcpPort.
        Return New SNMPMonitorConfiguration With {.Device = 127L * 16777216 + 6,
            .MonType = Type, .MonAgentType = MonitorAgentType.Agent_tcpPort, .OID = OID, .WQL = WQL, .Active = True, .Interval = 1}
    End Function

    ''' <summary>A column of the monitor's snmpmonitors row (m) or of its first snmpdata row (d), as text ("" while unset).</summary>
    Private Function Stored(Name As String, Column As String) As String
        ' Each call opens a connection of its own, so the WaitFor lambda can call it over and
        ' over.
        Using Connection As New MySql.Data.MySqlClient.MySqlConnection("server=127.0.0.1;user id=logging;password=logging;database=logging")
            Connection.Open()
            ' The LEFT JOIN still gives a row for a monitor with no data, with the d columns null.
            ' The ORDER BY and LIMIT take its earliest data row.
            Using Command As New MySql.Data.MySqlClient.MySqlCommand("SELECT " & Column & " FROM snmpmonitors m LEFT JOIN snmpdata d ON d.id = m.id " &
                    "WHERE m.device = INET_ATON(@d) AND m.description = @n ORDER BY d.timecollected LIMIT 1", Connection)
                Command.Parameters.AddWithValue("@d", MonitorDevice)
                Command.Parameters.AddWithValue("@n", "obtatests " & Name)
                Dim Value As Object = Command.ExecuteScalar()
                ' Null and DBNull become "", so WaitFor treats them as not yet polled. The
                ' invariant culture keeps decimals such as 17.5 with a point.
                Return If(Value Is Nothing OrElse IsDBNull(Value), "", Convert.ToString(Value, CultureInfo.InvariantCulture))
            End Using
        End Using
    End Function

    ''' <summary>HTTP, HTTPS and FTP over a folder holding index.html and data.json.</summary>
    Private Class WebServers
        Implements IDisposable
        ''' <summary>
        ''' Each instance takes free ports of its own for HTTP and HTTPS.
        ''' </summary>
        Public ReadOnly HttpPort As Integer = ServerFixture.FreePort()
        Public ReadOnly HttpsPort As Integer = ServerFixture.FreePort()
        ' The FTP monitor and test connect to port 21, the only port they know.
        Public ReadOnly FtpPort As Integer = 21
        Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "obtatests-web-" & Guid.NewGuid.ToString("N"))
        Private ReadOnly Servers As PythonServer

        Public Sub New()
            Directory.CreateDirectory(Folder)
            File.WriteAllText(Path.Combine(Folder, "index.html"), "<html>obtatests</html>")
            File.WriteAllText(Path.Combine(Folder, "data.json"), "{""sensor"": {""value"": 42, ""ratio"": 17.5, ""state"": null}}")
            ' The folder is quoted so that a temp path with spaces stays one argument.
            Servers = New PythonServer(ServerFixture.RepoFile("tests", "ObtaVia.Tests", "netservers.py"), """" & Folder & """ " & HttpPort & " " & HttpsPort & " " & FtpPort)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The servers are stopped before the folder holding their files is deleted.
            Servers.Dispose()
            Directory.Delete(Folder, True)
        End Sub
    End Class

    ''' <summary>
    ''' The SMTP and webhook stand-ins, the server's configuration pointed at them (SMTP server and
    ''' SMS gateway of the given type), a user with a mobile number; all undone when disposed.
    ''' </summary>
    Private Class NotificationReceivers
        Implements IDisposable
        Private ReadOnly Server As ServerFixture
        Private ReadOnly MailFolder As String = Path.Combine(Path.GetTempPath(), "obtatests-mail-" & Guid.NewGuid.ToString("N"))
        Private ReadOnly HookFile As String = Path.Combine(Path.GetTempPath(), "obtatests-hooks-" & Guid.NewGuid.ToString("N"))
        Private ReadOnly HookPort As Integer = ServerFixture.FreePort()
        Private ReadOnly Smtp, Hooks As PythonServer
        ''' <summary>
        ''' The server settings as they were before, which Dispose writes back.
        ''' </summary>
        Private ReadOnly OldSmtp, OldSmsType, OldSmsIP As String
        Private ReadOnly OldSmsPort As Integer
        ''' <summary>
        ''' IDs of the notifications made through Create, each deleted in Dispose.
        ''' </summary>
        Private ReadOnly Created As New List(Of String)

        Public Sub New(Fixture As ServerFixture, SmsType As String)
            Server = Fixture
            Dim SmtpPort As Integer = ServerFixture.FreePort()
            Smtp = New PythonServer(ServerFixture.RepoFile("stubs", "smtpreceiver", "smtpreceiver.py"), SmtpPort & " """ & MailFolder & """")
            Hooks = New PythonServer(ServerFixture.RepoFile("stubs", "webhookreceiver", "receiver.py"), HookPort & " """ & HookFile & """")
            Dim Config As ServerConfigurationClass = Server.Manager.getServerConfiguration()
            OldSmtp = Config.SMTPServer : OldSmsType = Config.SMSServerType : OldSmsIP = Config.SMSServerIP : OldSmsPort = Config.SMSServerPort
            Config.SMTPServer = "127.0.0.1:" & SmtpPort
            Config.SMSServerType = SmsType
            Config.SMSServerIP = "127.0.0.1"
            Config.SMSServerPort = HookPort
            Server.Manager.SaveServerConfiguration(Config)
            ' A leftover user is deleted first, so the add succeeds; the mobile number given here
            ' is what the SMS checks look for.
            Server.Sql("DELETE FROM users WHERE username = @p", SmsUser)
            Assert.True(Server.Manager.UsrMgmtAddUser(SmsUser, "s3cret", "Obta", "Sms", "sms@example.com", "4512345678", 1, False))
        End Sub

        ''' <summary>Creates a notification through the API; webhook paths become URLs of the receiver.</summary>
        Public Function Create(Type As NotificationType, ParamArray Settings As String()) As String
            Dim Params As New ArrayList(Settings)
            If Type = NotificationType.slack OrElse Type = NotificationType.MSTeams Then Params(0) = "http://127.0.0.1:" & HookPort & "/" & Settings(0)
            Dim Notification As New NotificationSettings With {.NotificationID = Guid.NewGuid.ToString, .Description = "obtatests " & Type.ToString,
                .Enabled = True, .Notification_Type = Type, .Notification_Settings = Params}
            Assert.True(Server.Manager.CreateNotification(Notification).Status)
            Created.Add(Notification.NotificationID)
            Return Notification.NotificationID
        End Function

        Public Function MailArrived(Text As String) As Boolean
            ' True once any .eml file in the mail folder contains the text, within 30 s. The
            ' Exists check covers the time before the folder exists.
            Return ServerFixture.WaitFor(Function() Directory.Exists(MailFolder) AndAlso
                Directory.GetFiles(MailFolder, "*.eml").Any(Function(f) File.ReadAllText(f).Contains(Text)), 30)
        End Function

        ''' <summary>Whether the receiver recorded a request or datagram holding both texts.</summary>
        Public Function Posted(Text1 As String, Text2 As String) As Boolean
            ' Each line is unescaped, so percent-encoded form values, such as the phone number in
            ' a query, still match.
            Return ServerFixture.WaitFor(Function() File.Exists(HookFile) AndAlso File.ReadAllLines(HookFile).Any(
                Function(l) Uri.UnescapeDataString(l).Contains(Text1) AndAlso Uri.UnescapeDataString(l).Contains(Text2)), 30)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each ID As String In Created
                Server.Manager.DeleteNotification(ID)
            Next
            ' Also deletes notifications whose description starts with "obtatests-", a prefix the
            ' Create descriptions ("obtatests " with a space) do not use.
            For Each Notification As NotificationSettings In Server.Manager.getNotificationSettingsCollection()
                If Notification.Description.StartsWith("obtatests-") Then Server.Manager.DeleteNotification(Notification.NotificationID)
            Next
            Dim Config As ServerConfigurationClass = Server.Manager.getServerConfiguration()
            ' Writes back the SMTP server and SMS gateway values saved by the constructor.
            Config.SMTPServer = OldSmtp : Config.SMSServerType = OldSmsType : Config.SMSServerIP = OldSmsIP : Config.SMSServerPort = OldSmsPort
            Server.Manager.SaveServerConfiguration(Config)
            Server.Sql("DELETE FROM users WHERE username = @p", SmsUser)
            ' The receivers are stopped before their mail folder and log file are deleted.
            Smtp.Dispose()
            Hooks.Dispose()
            If Directory.Exists(MailFolder) Then Directory.Delete(MailFolder, True)
            File.Delete(HookFile)
        End Sub
    End Class
End Class
