Imports System.Globalization

''' <summary>
''' One test a job for reports, schedules, statistics, the chart cache and the file calls, through
''' the running server's Remoting API as the admin console calls it.
''' </summary>
<Collection("Server")>
Public Class ReportTests
    ''' <summary>
    ''' Tag written into report tokens, descriptions, chart titles, schedule descriptions and a user
    ''' name, so each test can find the rows, files and mail it produced. The user profile test also
    ''' uses it as the profile file name.
    ''' </summary>
    Private Const Marker As String = "obtatests-jrep"
    ''' <summary>
    ''' Comes from the Server collection fixture, so every test here runs against the one server
    ''' started once. Any configuration a test changes has to be put back for the tests that follow.
    ''' </summary>
    Private ReadOnly Server As ServerFixture

    Public Sub New(Fixture As ServerFixture)
        Server = Fixture
    End Sub

    <Fact>
    Public Sub Dataset_ReturnsRows_AndReportIsWrittenToReports()
        ' Severity 3 must map to exactly one row named Error. TotalRecords is a Long, hence 1L.
        Dim Rows As DataSetData = Server.Manager.GetDataset("SELECT severityname FROM severitytypes WHERE severity = 3")
        Assert.True(Rows.Status, Rows.StatusText)
        Assert.Equal(1L, Rows.TotalRecords)
        Assert.Equal("Error", Rows.Data.Tables(0).Rows(0)("severityname"))

        ' An empty SQLCreateQuery leaves only SQLQuery to run. The fresh GUID names the output
        ' file, so files left by earlier runs cannot satisfy the checks below.
        Dim Report As New ReportData With {.ReportToken = Marker, .ReportGuid = Guid.NewGuid.ToString, .ReportDescription = Marker,
            .SQLQuery = "SELECT COUNT(*) AS n FROM severitytypes", .SQLCreateQuery = ""}
        Dim Result As DataSetData = Server.Manager.GetDataSetReport(Report)

        Assert.True(Result.Status, Result.StatusText)
        ' The report is expected at reports/<guid>.xml beside the server's binaries. Its text must
        ' contain the marker carried in ReportToken and ReportDescription.
        Dim ReportFile As String = Path.Combine(Server.Folder, "reports", Report.ReportGuid & ".xml")
        Assert.True(File.Exists(ReportFile), ReportFile)
        Assert.Contains(Marker, File.ReadAllText(ReportFile))
    End Sub

    <Fact>
    Public Sub Dataset_CountsTheGroupsOfAGroupedSelect_AndATableNamedWithGroup()
        ' Reads a table whose name contains "group". The grouped select that follows must report
        ' the number of groups in TotalRecords, not the number of underlying rows.
        Dim Groups As DataSetData = Server.Manager.GetDataset("SELECT id, description FROM devicegroups ORDER BY id")
        Assert.True(Groups.Status, Groups.StatusText)

        Dim Grouped As DataSetData = Server.Manager.GetDataset("SELECT severity > 3 AS high, COUNT(*) AS n FROM severitytypes GROUP BY high ORDER BY high")
        Assert.True(Grouped.Status, Grouped.StatusText)
        ' The condition severity > 3 splits severitytypes into a false group and a true group, so
        ' two groups are expected.
        Assert.Equal(2L, Grouped.TotalRecords)
    End Sub

    <Fact>
    Public Sub ChartOnlyMailedReport_WritesItsDataFile()
        ' The table is off and only the chart is on, yet mailing with AttachDataFile must still
        ' produce a data file. The select reads no table, so the literal marker must turn up in
        ' the CSV.
        Dim Report As New ReportData With {.ReportToken = Marker, .ReportGuid = Guid.NewGuid.ToString, .ChartTitle = Marker & " chart",
            .SQLQuery = "SELECT 'obtatests-chartonly' AS marker, 3 AS n", .SQLCreateQuery = "",
            .EnableTable = False, .EnableChart = True, .EnableMailReport = True, .AttachDataFile = True}

        Assert.True(Server.Manager.GetDataSetReport(Report).Status)
        ' The search covers every subfolder of reports, matching on the GUID prefix. The test
        ' therefore does not depend on which folder each kind of output is written to.
        Dim Written As String() = Directory.GetFiles(Path.Combine(Server.Folder, "reports"), Report.ReportGuid & ".*", SearchOption.AllDirectories)
        Assert.Contains(Written, Function(f) f.EndsWith(".png"))
        Assert.Contains(Written, Function(f) f.EndsWith(".csv") AndAlso File.ReadAllText(f).Contains("obtatests-chartonly"))
    End Sub

    <Fact>
    Public Sub Schedule_UpdateServerStatistics_RunNow_CountsTodayIntoStatisticsRow()
        ' OpenAlerts is first set to -1, which no count can produce. A later match therefore
        ' proves the schedule rewrote the row.
        Server.Sql("UPDATE statisticstoday SET OpenAlerts = -1")
        ' AddSchedule makes the schedule due a day ahead, so here it runs only through
        ' RunnowSchedule.
        Dim Id As String = AddSchedule(ScheduleActions.getstatistics, Nothing)
        Try
            Assert.True(Server.Manager.RunnowSchedule(Id))

            ' Polls for up to 20 seconds until today's row holds the number of alerts created
            ' since midnight. The poll allows for the work finishing after RunnowSchedule has
            ' returned.
            Assert.True(ServerFixture.WaitFor(Function() Server.Sql("SELECT COUNT(*) FROM statisticstoday WHERE OpenAlerts = " &
                "(SELECT COUNT(*) FROM alerts WHERE timecreated >= UNIX_TIMESTAMP(CURDATE()))") = 1, 20))
        Finally
            ' Deleted in Finally so that a failed assertion does not leave a schedule on the
            ' shared server.
            Server.Manager.DeleteSchedule(Id)
        End Try
    End Sub

    <Fact>
    Public Sub ReportSchedule_RunNow_MailsReportToUser_AndWritesReportFiles()
        ' A folder unique to this run, where the receiver script is expected to write each mail as
        ' an .eml file.
        Dim MailFolder As String = Path.Combine(Path.GetTempPath(), Marker & "-mail-" & Guid.NewGuid.ToString("N"))
        ' A loopback port that was free when probed; it becomes the receiver's port.
        Dim SmtpPort As Integer = ServerFixture.FreePort()
        ' The current SMTPServer value is kept so that Finally can restore the shared server's
        ' configuration.
        Dim Configuration As ServerConfigurationClass = Server.Manager.getServerConfiguration()
        Dim OldSmtp As String = Configuration.SMTPServer
        Dim User As String = Marker & "-user"
        ' Removes a user left by an earlier run, so that UsrMgmtAddUser below can succeed.
        Server.Sql("DELETE FROM users WHERE username = @p", User)
        ' The script gets the port and the quoted folder as arguments. PythonServer's constructor
        ' waits for the script's ready line. End Using stops the script only after Finally has
        ' restored the configuration.
        Using Smtp As New PythonServer(ServerFixture.RepoFile("stubs", "smtpreceiver", "smtpreceiver.py"), SmtpPort & " """ & MailFolder & """")
            Configuration.SMTPServer = "127.0.0.1:" & SmtpPort
            Server.Manager.SaveServerConfiguration(Configuration)
            ' Stays Nothing until a schedule exists, so Finally deletes a schedule only if one was
            ' added.
            Dim Id As String = Nothing
            Try
                Assert.True(Server.Manager.UsrMgmtAddUser(User, "x", "Obta", "Tests", "jrep@example.com", "", 1, False))
                Dim Report As New ReportData With {.ReportToken = Marker, .ReportGuid = Guid.NewGuid.ToString, .ChartTitle = Marker & " report",
                    .SQLQuery = "SELECT 'obtatests-row' AS marker, 3 AS n", .SQLCreateQuery = "", .PredefinedTime = PredefinedReportTime.Today,
                    .EnableTable = True, .EnableChart = True, .EnableMailReport = True, .AttachDataFile = True, .ScheduleReport = True}
                ' Recipients are listed by user name. The mail check below shows the name was
                ' resolved to the user's mail address given at creation.
                Report.MailRecepienst.Add(User)
                ' The report travels as the schedule's data, under the InstantReport action.
                Id = AddSchedule(ScheduleActions.InstantReport, Report)

                Assert.True(Server.Manager.RunnowSchedule(Id))

                ' Checking Directory.Exists first keeps GetFiles from throwing while the folder
                ' has not been created. The poll waits up to 30 seconds for the first .eml file.
                Assert.True(ServerFixture.WaitFor(Function() Directory.Exists(MailFolder) AndAlso Directory.GetFiles(MailFolder, "*.eml").Length > 0, 30), "mail at the SMTP stand-in")
                Dim Mail As String = File.ReadAllText(Directory.GetFiles(MailFolder, "*.eml")(0))
                Assert.Contains("jrep@example.com", Mail)
                ' The chart title set on the report must appear in the mail text.
                Assert.Contains(Marker & " report", Mail)
                ' Besides sending the mail, the run must leave the table as HTML, the chart as PNG
                ' and the data as CSV under reports.
                Dim Written As String() = Directory.GetFiles(Path.Combine(Server.Folder, "reports"), Report.ReportGuid & ".*", SearchOption.AllDirectories)
                Assert.Contains(Written, Function(f) f.EndsWith(".html"))
                Assert.Contains(Written, Function(f) f.EndsWith(".png"))
                Assert.Contains(Written, Function(f) f.EndsWith(".csv") AndAlso File.ReadAllText(f).Contains("obtatests-row"))
            Finally
                ' Restores everything whether or not the assertions passed: schedule, SMTP
                ' setting, user and mail folder.
                If Id IsNot Nothing Then Server.Manager.DeleteSchedule(Id)
                Configuration.SMTPServer = OldSmtp
                Server.Manager.SaveServerConfiguration(Configuration)
                Server.Sql("DELETE FROM users WHERE username = @p", User)
                If Directory.Exists(MailFolder) Then Directory.Delete(MailFolder, True)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SyslogTraffic_IsCountedPerSecond_AndWrittenAsServerStatisticsRow()
        ' Start reaches one minute back, so a statistics row stamped shortly before the datagrams
        ' still counts.
        Dim Start As Long = DateTimeOffset.UtcNow.ToUnixTimeSeconds() - 60
        ' Counts are compared with the total taken before sending, because other tests in the
        ' collection also send syslog.
        Dim Before As Long = Server.Manager.getServerStats().TotalEventsToday
        For i As Integer = 1 To 3
            ' PRI 13 with a BSD-style timestamp. The invariant culture keeps the month
            ' abbreviation English whatever the machine's locale.
            Server.SendSyslog("127.0.0.1", "<13>" & Date.Now.ToString("MMM dd HH:mm:ss", CultureInfo.InvariantCulture) & " obtatests: statistics " & i)
        Next

        Assert.True(ServerFixture.WaitFor(Function() Server.Manager.getServerStats().TotalEventsToday >= Before + 3, 10), "events counted")
        ' getSyslogGraphData is cast to an array of per-second counts; any non-zero entry shows
        ' the traffic was counted.
        Assert.True(ServerFixture.WaitFor(Function() CType(Server.Manager.getSyslogGraphData(), Long()).Any(Function(n) n > 0), 10), "per-second count")
        Dim ServerID As String = Server.Manager.getServerConfiguration().ServerID
        ' Polls for up to 75 seconds, far longer than the checks above, for a row with at least
        ' the three datagrams since Start for this server's ID.
        Assert.True(ServerFixture.WaitFor(Function() Server.Sql("SELECT COUNT(*) FROM serverstatistics WHERE serverid = @p AND stattype = 2 " &
            "AND statdata >= 3 AND datetime >= " & Start, ServerID) > 0, 75), "server statistics row (type 2: syslog writes)")
    End Sub

    <Fact>
    Public Sub DashboardCacheEntry_IsComputed_AndServed()
        ' The stored report collection is read, extended and saved back whole, so existing reports
        ' stay. The cache entry refers to the new report by its token.
        Dim Reports As ReportDataCollection = Server.Manager.OpenReportDataCollection()
        Reports.Add(New ReportData With {.ReportToken = Marker & "-chart", .SQLCreateQuery = "",
            .SQLQuery = "SELECT 'obtatests-chart' AS marker, COUNT(*) AS n FROM severitytypes WHERE severity = 3"})
        Assert.True(Server.Manager.SaveReportDataCollection(Reports))
        ' The cache entry names the report through ChartToken. The returned ID is the key that
        ' getChartCacheData and RemoveDashboardObjectFromCacheList take.
        Dim Id As String = Server.Manager.AddDashboardObjectToCacheList(New ChartCacheConf With {.ChartToken = Marker & "-chart",
            .PredefinedTimerange = PredefinedReportTime.Today, .UpdateTimeRange = DashboardReportQueryInterval._5min})
        Try
            Assert.NotNull(Id)
            Dim Cached As ReportData = Nothing
            ' The lambda stores each fetch in Cached, so the assertions below read the same result
            ' that ended the wait.
            Assert.True(ServerFixture.WaitFor(Function()
                                                  Cached = Server.Manager.getChartCacheData(Id)
                                                  Return Cached IsNot Nothing
                                              End Function, 30), "chart in cache")
            Assert.Equal("obtatests-chart", Cached.Data.Data.Tables(0).Rows(0)("marker"))
            ' Convert.ToInt64 lets the check hold whichever integer type the driver returns for
            ' COUNT(*).
            Assert.Equal(1L, Convert.ToInt64(Cached.Data.Data.Tables(0).Rows(0)("n")))
        Finally
            Server.Manager.RemoveDashboardObjectFromCacheList(Id)
        End Try
    End Sub

    <Fact>
    Public Sub UserProfile_UnknownGetsItsName_SavedIsReadBackFromItsFile()
        ' A profile is stored as <name>.xml in the configured UserProfilePath. Deleting it first
        ' makes the first load the unknown-user case.
        Dim ProfileFile As String = Path.Combine(Server.Manager.getServerConfiguration().UserProfilePath, Marker & ".xml")
        File.Delete(ProfileFile)
        ' With no file present, loading returns a profile named after the requested user.
        Assert.Equal(Marker, Server.Manager.loadRemoteUserProfile(Marker).Username)
        ' The saved Username differs from the key it is saved under. Reading it back therefore
        ' shows the name came from the file, not from the key.
        Assert.True(Server.Manager.saveRemoteUserProfile(Marker, New UserProfile With {.Username = Marker & "-saved"}))
        Assert.True(File.Exists(ProfileFile))
        Assert.Equal(Marker & "-saved", Server.Manager.loadRemoteUserProfile(Marker).Username)
    End Sub

    ''' <summary>A schedule due in a day, added through the API; its ID as getSchedules lists it.</summary>
    Private Function AddSchedule(Action As ScheduleActions, Data As Object) As String
        ' The unique description is the only handle for finding the new schedule in getSchedules.
        ' Single fails if there is no match or more than one.
        Dim Description As String = Marker & "-" & Guid.NewGuid.ToString("N")
        ' Repeats daily starting tomorrow, so it does not fire on its own during the run.
        Dim Settings As New ScheduleSettings With {.Description = Description, .Action = Action, .Every = 1, .Interval = ScheduleInterval.Daily,
            .ScheduleDatetimeType = ScheduleDateTimeType.ByDateTime, .StartdateTime = Date.Now.AddDays(1)}
        If Data IsNot Nothing Then Settings.ScheduleData.Add(Data)
        Assert.True(Server.Manager.AddSchedule(Settings).Status)
        Return Server.Manager.getSchedules().Cast(Of ScheduleSettings).Single(Function(s) s.Description = Description).ScheduleSettingsID
    End Function
End Class
