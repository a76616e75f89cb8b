Imports System.Net

''' <summary>
''' The monitor jobs on the granted device 127.0.0.1, whose snmpd answers to the community
''' testread: the console gives the device an SNMP credential and saves its settings, which starts
''' the device's timers (availability, statistics; first run 10 s after the start). Each test puts
''' the device's settings back, which stops the timers again.
''' </summary>
<Collection("Server")>
Public Class MonitorTests
    Private Const Device As String = "127.0.0.1"
    ''' <summary>No snmpd listens on this address, so the code's SNMP check sees it as down.</summary>
    Private Const SilentDevice As String = "127.0.0.6"
    Private Const CredentialID As String = "jmon-snmpd-testread"
    Private Const SysUpTime As String = "1.3.6.1.2.1.1.3.0"
    Private ReadOnly Server As ServerFixture
    Private ReadOnly DeviceNumber As Long = INET_ATON(Device)

    ''' <summary>
    ''' xUnit builds a new instance for every test, so this runs before each one. Deleting the
    ''' credential first lets the create succeed even when an earlier run left it behind, and the
    ''' assert fails the test at once if the server refuses to create it.
    ''' </summary>
    Public Sub New(Fixture As ServerFixture)
        Server = Fixture
        Server.Manager.DeleteDeviceCredential(CredentialID)
        Assert.True(Server.Manager.CreateDeviceCredential(New DeviceCredential With {.ID = CredentialID, .Name = "snmpd on 127.0.0.1",
            .CredentialType = DeviceCredentialType.SNMP, .CommunityRead = "testread", .CommunityWrite = "testwrite", .ProtocolVersion = 2}))
    End Sub

    <Fact>
    Public Sub OidMonitor_AddedToDatabaseAndDevice_DuplicateRefused_DeleteRemovesBoth()
        ' The random suffix makes the description unique, so the SQL counts match only this test's
        ' row and a leftover monitor from another run cannot cause the duplicate refusal below.
        Dim Marker As String = "jmon-oid-" & Guid.NewGuid.ToString("N")
        Dim Added As SNMP_Data = Server.Manager.SNMPAddMonitor(UptimeMonitor(Marker))
        Assert.True(Added.Status, Added.StatusText)
        ' The server assigns the ID and returns the stored configuration in Value.
        Dim ID As Long = CType(Added.Value, SNMPMonitorConfiguration).MonitorID
        Try
            ' Checks the stored row by id, by numeric device, by OID and by description. The
            ' marker is bound as @p rather than concatenated into the query.
            Assert.Equal(1L, Server.Sql("SELECT COUNT(*) FROM snmpmonitors WHERE id = " & ID & " AND device = INET_ATON('127.0.0.1') AND oid = '" & SysUpTime & "' AND description = @p", Marker))
            ' A monitor that was added is also in the server's loaded list for the device, not
            ' only in the table.
            Assert.Contains(Server.Manager.getAllLoadedMonitors(Device).Cast(Of SNMPMonitorConfiguration), Function(m) m.MonitorID = ID)
            Assert.Equal(Marker, Server.Manager.SNMPgetMonitor(Device, CInt(ID)).Description)
            Assert.False(Server.Manager.SNMPAddMonitor(UptimeMonitor(Marker)).Status, "same monitor twice")
        Finally
            ' This is in Finally so the monitor is removed even when an assertion above fails. The
            ' delete's own result is still asserted.
            Assert.True(Server.Manager.SNMPDeleteMonitor(DeviceNumber, ID))
        End Try
        ' After the delete, the row is gone from snmpmonitors and the monitor is gone from the
        ' loaded list.
        Assert.Equal(0L, Server.Sql("SELECT COUNT(*) FROM snmpmonitors WHERE description = @p", Marker))
        Assert.False(Server.Manager.getMonitorLoadedExist(Device, CInt(ID)))
    End Sub

    <Fact>
    Public Sub OidMonitors_FoundByTheirOid_LastMinutesRowInLastHourHistory()
        Dim Marker As String = "jmon-byoid-" & Guid.NewGuid.ToString("N")
        ' Both monitors share the marker and differ only in OID, so the lookup by OID at the next
        ' step has to choose between them.
        Dim First As Long = CType(Server.Manager.SNMPAddMonitor(UptimeMonitor(Marker)).Value, SNMPMonitorConfiguration).MonitorID
        Dim Other As SNMPMonitorConfiguration = UptimeMonitor(Marker)
        Other.OID = "1.3.6.1.2.1.1.1.0"
        Dim Second As Long = CType(Server.Manager.SNMPAddMonitor(Other).Value, SNMPMonitorConfiguration).MonitorID
        Try
            ' The lookup by device and OID must return the sysUpTime monitor, not the one added
            ' second with the other OID.
            Assert.Equal(First, Server.Manager.SNMPGetMonitorByDevice(Device, SysUpTime).MonitorID)

            ' A row stamped 30 s before the current minute began lies within the last hour.
            If Date.Now.Second >= 55 Then Thread.Sleep(6000)
            ' After the wait above, the reading is taken at second 54 or earlier, or a few seconds
            ' into a new minute. For example, 10:15:57 becomes about 10:16:03.
            Dim Current As Date = Date.Now
            ' Seconds since 1970 of the current minute's start minus 30 s, reckoned from local
            ' time. At 10:16:03 this is the stamp of 10:15:30.
            Dim Stamp As Long = CLng((New Date(Current.Year, Current.Month, Current.Day, Current.Hour, Current.Minute, 0).AddSeconds(-30) - New Date(1970, 1, 1)).TotalSeconds)
            ' The data row is written straight into the table, so the report can be checked
            ' without waiting for a poll.
            Server.Sql("INSERT INTO snmpdata (timecollected, id, avgval) VALUES (" & Stamp & ", " & First & ", 42)")
            Dim History As ReportData = Server.Manager.getMonitorData(Device, CInt(First), PredefinedReportTime.LastHour)
            Assert.Contains(History.Data.Data.Tables(0).Rows.Cast(Of System.Data.DataRow), Function(r) CLng(r("timecollected")) = Stamp)
        Finally
            ' The cleanup asserts nothing, so every step runs even if one of them finds nothing to
            ' remove.
            Server.Sql("DELETE FROM snmpdata WHERE id IN (" & First & ", " & Second & ")")
            Server.Manager.SNMPDeleteMonitor(DeviceNumber, First)
            Server.Manager.SNMPDeleteMonitor(DeviceNumber, Second)
        End Try
    End Sub

    <Fact>
    Public Sub Availability_SnmpDeviceUp_SilentDeviceDownThenUpByPing()
        ' Kept so that Finally can write the device's settings back, which stops the timers this
        ' test starts.
        Dim Original As DeviceSettings = Server.Manager.getDeviceSettings(Device)
        Dim Silent As Long = INET_ATON(SilentDevice)
        ' Leftovers are removed first: a silent device from an earlier run, and its events, alerts
        ' and availability rows. This makes the exact counts of 1 below hold, and today's
        ' percentages count only this run's checks.
        Dim Existing As DeviceSettings = Server.Manager.getDeviceSettings(SilentDevice)
        If Existing IsNot Nothing Then Server.Manager.DeleteDevice(Existing.DeviceID, SilentDevice)
        Server.Sql("DELETE FROM events WHERE device = " & Silent)
        Server.Sql("DELETE FROM alerts WHERE alertsource = " & Silent)
        ' The main device's availability rows are cleared as well, so its figure for today can be
        ' exactly 100 %.
        Server.Sql("DELETE FROM availability WHERE device IN (" & Silent & ", " & DeviceNumber & ")")
        Try
            ' An SNMP check every minute against an address where nothing answers SNMP, with the
            ' credential set so that the check is actually tried.
            Dim Settings As New DeviceSettings With {.IPAddress = SilentDevice, .HostName = "jmon-silent", .DeviceType = "STDSYSLOG", .State = DeviceState.Enabled,
                .CredentialSNMP_ID = CredentialID, .AvailabilityMonitorEnable = True, .AvailabilityType = AvailabilityMonitor.SNMP, .AvailabilityMonitorInterval = 1}
            Assert.True(Server.Manager.AddNewDevice(Settings).State)
            ' Event actions for both timeout messages, with alerts turned on, so that the down and
            ' up transitions leave rows in events and alerts.
            For Each Tag As String In {"TIMEOUT_DOWN", "TIMEOUT_UP"}
                Server.Manager.AddEventAction(SilentDevice, New mLogMessageEventAction With {.LogMessageName = Tag, .EventEnabled = True, .AlertEnabled = True})
            Next
            ' Also starts the main device's SNMP availability checks, which give the 100 % figure
            ' at the end.
            DeviceUp(Original)

            ' Up to 45 s, which covers the first check 10 s after the timer starts. The count must
            ' be exactly 1, so one transition gives one alert.
            Assert.True(ServerFixture.WaitFor(Function() Server.Sql("SELECT COUNT(*) FROM alerts WHERE alertsource = " & Silent & " AND alertname = 'TIMEOUT_DOWN'") = 1, 45), "TIMEOUT_DOWN alert")
            Assert.Equal(1L, Server.Sql("SELECT COUNT(*) FROM events WHERE device = " & Silent & " AND logmessage = 'TIMEOUT_DOWN'"))
            ' The down state is checked both through the API and in the devices table, where
            ' status 0 is down.
            Assert.Equal(DeviceStatus.Down, Server.Manager.getDeviceSettings(SilentDevice).Status)
            Assert.Equal(1L, Server.Sql("SELECT COUNT(*) FROM devices WHERE ipaddress = " & Silent & " AND status = 0"))
            ' A failed check is stored as availability 0 with 100 % packet loss.
            Assert.True(ServerFixture.WaitFor(Function() Server.Sql("SELECT COUNT(*) FROM availability WHERE device = " & Silent & " AND availability = 0 AND packetloss = 100") > 0, 15), "availability row of the failed check")

            ' Checked by ping instead: 127.x answers ICMP. The timer is restarted by switching it off and on.
            Settings = Server.Manager.getDeviceSettings(SilentDevice)
            ' Saving with the check turned off stops the timer. The next save turns it back on
            ' with PING, so a new timer starts and its first check comes 10 s later.
            Settings.AvailabilityMonitorEnable = False
            Server.Manager.SaveDeviceSettings(SilentDevice, Settings)
            Settings.AvailabilityMonitorEnable = True
            Settings.AvailabilityType = AvailabilityMonitor.PING
            Server.Manager.SaveDeviceSettings(SilentDevice, Settings)
            ' Up to 30 s for the ping check to mark the device up again.
            Assert.True(ServerFixture.WaitFor(Function() Server.Manager.getDeviceSettings(SilentDevice).Status = DeviceStatus.Up, 30), "up by ping")
            Assert.True(ServerFixture.WaitFor(Function() Server.Sql("SELECT COUNT(*) FROM events WHERE device = " & Silent & " AND logmessage = 'TIMEOUT_UP'") = 1, 15), "TIMEOUT_UP event")
            Assert.True(ServerFixture.WaitFor(Function() Server.Sql("SELECT COUNT(*) FROM availability WHERE device = " & Silent & " AND availability = 100 AND packetloss = 0") > 0, 15), "availability row of the answered ping")

            ' The availability history through the API answers from the rows of the checks.
            Dim History As ReportData = Server.Manager.getDeviceAvailability(SilentDevice, PredefinedReportTime.Today)
            ' Status false means the report query failed; StatusText then gives the reason as the
            ' assertion message.
            Assert.True(History.Data.Status, History.Data.StatusText)
            Dim Rows = History.Data.Data.Tables(0).Rows.Cast(Of System.Data.DataRow)
            Assert.Contains(Rows, Function(r) CInt(r("availability")) = 0 AndAlso CInt(r("packetloss")) = 100)
            Assert.Contains(Rows, Function(r) CInt(r("availability")) = 100 AndAlso CInt(r("packetloss")) = 0)
            ' Today holds at least one failed check and one answered check, so the percentage must
            ' lie strictly between 0 and 100.
            Dim ByPercent As AvailabilityByDevice = Server.Manager.getDeviceAvailabilityByPercent(SilentDevice, PredefinedReportTime.Today)
            Assert.True(ByPercent.AvailabilityFailed >= 1 AndAlso ByPercent.AvailabilitySuccess >= 1 AndAlso ByPercent.AvailabilityPercent > 0 AndAlso ByPercent.AvailabilityPercent < 100,
                ByPercent.AvailabilityPercent & " % of " & ByPercent.TotalAvailability)
            ' The main device answered every SNMP check since its rows were cleared, so it must be
            ' exactly 100 %.
            Dim Up As AvailabilityByDevice = Server.Manager.getDeviceAvailabilityStatus(Device, PredefinedReportTime.Today)
            Assert.True(Up.TotalAvailability >= 1, "checks of the SNMP device")
            Assert.Equal(100.0, Up.AvailabilityPercent)
        Finally
            ' The check is turned off before the device is deleted so its timer stops. The null
            ' check covers the case where adding the device failed.
            Dim Settings As DeviceSettings = Server.Manager.getDeviceSettings(SilentDevice)
            If Settings IsNot Nothing Then
                Settings.AvailabilityMonitorEnable = False
                Server.Manager.SaveDeviceSettings(SilentDevice, Settings)
                Server.Manager.DeleteDevice(Settings.DeviceID, SilentDevice)
            End If
            ' Writing the original settings back stops the main device's availability timer again.
            Server.Manager.SaveDeviceSettings(Device, Original)
        End Try
    End Sub

    <Fact>
    Public Sub SnmpStatistics_WriteInterfaceAndMonitorRows_ReadBackThroughApi()
        Dim Original As DeviceSettings = Server.Manager.getDeviceSettings(Device)
        Dim Marker As String = "jmon-stats-" & Guid.NewGuid.ToString("N")
        Dim ID As Long
        Try
            DeviceUp(Original)
            ' Rediscovery fills the interface list that is read next. First throws if snmpd lists
            ' no interface called lo.
            Assert.NotNull(Server.Manager.SNMPReDiscoverAllInterfaces(Device))
            Dim Loopback As SNMP_Interface = Server.Manager.SNMPGetAllInterfacesByDeviceAsList(Device).First(Function(i) i.IfDescr = "lo")
            ' Marks the loopback interface so that the statistics poll collects its traffic.
            Assert.True(Server.Manager.SNMPAddStatisticsInterfaces(Device, New ArrayList From {
                New SNMP_InterfaceTraffic With {.InterfaceID = Loopback.IfIndex, .InterfaceName = "lo", .InterfaceType = SNMP_InterfaceType.Network, .CollectStats = True}}))
            ID = AddMonitorWithEventAction(UptimeMonitor(Marker))
            ' The newest existing traffic row (0 when there is none). The waits below count only
            ' rows written after this point, that is, by this test's polls.
            Dim Since As Long = Server.Sql("SELECT COALESCE(MAX(timecollected), 0) FROM snmpinterfacetraffic WHERE device = " & DeviceNumber & " AND interfaceid = " & Loopback.IfIndex)

            ' Started only after the interface and the monitor with its event action are in place,
            ' so the first run 10 s later finds them.
            StartStatistics()

            Assert.True(ServerFixture.WaitFor(Function() Server.Sql("SELECT COUNT(*) FROM snmpinterfacetraffic WHERE device = " & DeviceNumber &
                " AND interfaceid = " & Loopback.IfIndex & " AND timecollected > " & Since) > 0, 40), "interface statistics row")
            Assert.True(ServerFixture.WaitFor(Function() Server.Sql("SELECT COUNT(*) FROM snmpdata WHERE id = " & ID & " AND avgval > 0") > 0, 20), "monitor data row")
            ' Severity 1 is what a monitor read successfully gets here; the threshold test expects
            ' 2 and the agent ping test expects 0 for down.
            Assert.Equal(1L, Server.Sql("SELECT COUNT(*) FROM snmpmonitors WHERE id = " & ID & " AND statusseverity = 1 AND lastvalue > 0"))
            Assert.True(Server.Manager.getLatestMonitorData(CInt(ID)).avgval > 0)
            Assert.NotNull(Server.Manager.getLatestNetworkInterfaceTrafficData(Device, Loopback.IfIndex))
            ' The v2c device is not marked for 64-bit counters, so its 32-bit counters give the rates,
            ' from the second poll on (a minute after the first).
            Assert.True(ServerFixture.WaitFor(Function() Server.Sql("SELECT COUNT(*) FROM snmpinterfacetraffic WHERE device = " & DeviceNumber &
                " AND interfaceid = " & Loopback.IfIndex & " AND timecollected > " & Since & " AND ifinbps > 0 AND ifoutbps > 0") > 0, 80), "traffic rate from 32-bit counters")

            ' History through the report definitions shipped in mysqlreports.xml: the polled rows come back.
            Dim Polled As Long = Server.Sql("SELECT MAX(timecollected) FROM snmpdata WHERE id = " & ID)
            Dim MonitorHistory As ReportData = Server.Manager.getMonitorData(Device, CInt(ID), PredefinedReportTime.Today)
            Assert.True(MonitorHistory.Data.Status, MonitorHistory.Data.StatusText)
            Assert.Contains(MonitorHistory.Data.Data.Tables(0).Rows.Cast(Of System.Data.DataRow), Function(r) CLng(r("timecollected")) = Polled AndAlso CDbl(r("avgval")) > 0)
            Dim PolledTraffic As Long = Server.Sql("SELECT MAX(timecollected) FROM snmpinterfacetraffic WHERE device = " & DeviceNumber & " AND interfaceid = " & Loopback.IfIndex)
            ' Called with the type the interface is stored and listed with.
            Dim TrafficHistory As ReportData = Server.Manager.getInterfaceBPS(Device, Loopback.IfIndex, Loopback.InterfaceType, PredefinedReportTime.Today)
            Assert.True(TrafficHistory.Data.Status, TrafficHistory.Data.StatusText)
            Assert.Contains(TrafficHistory.Data.Data.Tables(0).Rows.Cast(Of System.Data.DataRow), Function(r) CLng(r("timecollected")) = PolledTraffic)
            Dim UnicastHistory As ReportData = Server.Manager.getInterfaceUnicast(Device, Loopback.IfIndex, Loopback.InterfaceType, PredefinedReportTime.Today)
            Assert.Contains(UnicastHistory.Data.Data.Tables(0).Rows.Cast(Of System.Data.DataRow), Function(r) CLng(r("timecollected")) = PolledTraffic AndAlso Not IsDBNull(r("ifinucastpkts")))
            ' Passes SNMP_InterfaceType.Interface as the type, and expects the polled stamp with
            ' availability 100.
            Dim InterfaceAvailability As ReportData = Server.Manager.getInterfaceAvailability(Device, Loopback.IfIndex, SNMP_InterfaceType.Interface, PredefinedReportTime.Today)
            Assert.True(InterfaceAvailability.Data.Status, InterfaceAvailability.Data.StatusText)
            Assert.Contains(InterfaceAvailability.Data.Data.Tables(0).Rows.Cast(Of System.Data.DataRow), Function(r) CLng(r("timecollected")) = PolledTraffic AndAlso CInt(r("availability")) = 100)
        Finally
            ' RemoveMonitor does nothing while ID is still 0, that is, when the test failed before
            ' a monitor was added.
            RemoveMonitor(ID)
            Server.Manager.SaveDeviceSettings(Device, Original)
        End Try
    End Sub

    <Fact>
    Public Sub MonitorOverThreshold_RaisesAlert()
        Dim Original As DeviceSettings = Server.Manager.getDeviceSettings(Device)
        Dim Marker As String = "jmon-threshold-" & Guid.NewGuid.ToString("N")
        Dim ID As Long
        Try
            DeviceUp(Original)
            Dim Monitor As SNMPMonitorConfiguration = UptimeMonitor(Marker)
            ' sysUpTime is positive on a running agent, so the test "greater than 0" is crossed at
            ' the first poll.
            Monitor.EnableThreshold = True
            Monitor.ThresholdCheckType = ThresholdCheckType.Greater_Than
            Monitor.ThresholdValue = 0
            ' Alerts are turned on for this monitor's event action, so crossing the threshold also
            ' writes an alert row.
            ID = AddMonitorWithEventAction(Monitor, AlertEnabled:=True)

            StartStatistics()

            ' The alert's description is the monitor's unique marker, so exactly one alert row
            ' matches.
            Assert.True(ServerFixture.WaitFor(Function() Server.Sql("SELECT COUNT(*) FROM alerts WHERE alertsource = " & DeviceNumber & " AND description = @p", Marker) = 1, 40), "threshold alert")
            Assert.True(ServerFixture.WaitFor(Function() Server.Sql("SELECT COUNT(*) FROM snmpmonitors WHERE id = " & ID & " AND statusseverity = 2") = 1, 10), "monitor status Threshold Reached")
        Finally
            RemoveMonitor(ID)
            Server.Manager.SaveDeviceSettings(Device, Original)
        End Try
    End Sub

    <Fact>
    Public Sub KempMemoryMonitor_PolledDirectly_StoresTheDevicesMemory()
        Dim Original As DeviceSettings = Server.Manager.getDeviceSettings(Device)
        Dim ID As Long
        Try
            ' A Kemp load balancer's memory is read from the objects snmpd answers too.
            Dim Settings As DeviceSettings = DeviceUp(Original)
            Settings.SNMP_SysObjectID = "1.3.6.1.4.1.12196.250.10"
            Server.Manager.SaveDeviceSettings(Device, Settings)
            ' The OID holds the keyword MEMORY rather than a numeric OID, with MonitorType.Memory.
            Dim Added As SNMP_Data = Server.Manager.SNMPAddMonitor(New SNMPMonitorConfiguration With {.Device = DeviceNumber, .OID = "MEMORY",
                .Description = "jmon-kemp-" & Guid.NewGuid.ToString("N"), .Active = True, .MonType = MonitorType.Memory, .MonAgentType = MonitorAgentType.SNMP, .Interval = 1})
            Assert.True(Added.Status, Added.StatusText)
            ID = CType(Added.Value, SNMPMonitorConfiguration).MonitorID

            StartStatistics()

            ' Waits for a successful read (severity 1) with a value other than zero.
            Assert.True(ServerFixture.WaitFor(Function() Server.Sql("SELECT COUNT(*) FROM snmpmonitors WHERE id = " & ID & " AND statusseverity = 1 AND lastvalue <> 0") = 1, 40), "memory read")
        Finally
            RemoveMonitor(ID)
            Server.Manager.SaveDeviceSettings(Device, Original)
        End Try
    End Sub

    <Fact>
    Public Sub SnmpDiscovery_FillsSystemGroup_ChangedNameRaisesDiscChanged()
        Dim Original As DeviceSettings = Server.Manager.getDeviceSettings(Device)
        Dim OldName As String = "jmon-old-" & Guid.NewGuid.ToString("N")
        Try
            Dim Settings As DeviceSettings = DeviceUp(Original)
            ' The system group fields are blanked and the name is set to a marker, so discovery
            ' has to write them again and finds the name changed.
            Settings.SNMPDiscoveryEnable = True
            Settings.SNMP_SysObjectID = ""
            Settings.SNMP_SysDescr = ""
            Settings.SNMP_SysName = OldName
            Server.Manager.SaveDeviceSettings(Device, Settings)
            ' Removed before it is added, so exactly one DISC_CHANGED action exists.
            Server.Manager.RemoveEventAction(Device, "DISC_CHANGED")
            Server.Manager.AddEventAction(Device, New mLogMessageEventAction With {.LogMessageName = "DISC_CHANGED", .EventEnabled = True, .AlertEnabled = True})

            Assert.True(Server.Manager.SNMPDiscovery(Device))

            Dim Found As DeviceSettings = Server.Manager.getDeviceSettings(Device)
            Assert.Equal("NSSnmpInfo test agent", Found.SNMP_SysDescr)
            Assert.StartsWith("1.3.6.1.4.1.8072.", Found.SNMP_SysObjectID)
            ' The agent reports the host's name as sysName; case is ignored in the comparison.
            Assert.Equal(Environment.MachineName, Found.SNMP_SysName, ignoreCase:=True)
            Assert.Equal("net-snmp", Found.DeviceVendor)
            ' The system group as the console's device view reads it, by device and by address.
            Assert.Equal("NSSnmpInfo test agent", Server.Manager.getSNMPInfoByDeviceID(Found.DeviceID)?.SysDescription)
            Assert.Equal("NSSnmpInfo test agent", Server.Manager.getSNMPInfo(Device, "testread", 2)?.SysDescription)
            ' Discovery also writes the device's profile file under the server folder, named after
            ' the address.
            Assert.Contains("NSSnmpInfo test agent", File.ReadAllText(Path.Combine(Server.Folder, "profiles", Device & "_devconf.xml")))
            ' The DISC_CHANGED event text holds the old name, matched with LIKE and % on both
            ' sides.
            Assert.True(ServerFixture.WaitFor(Function() Server.Sql("SELECT COUNT(*) FROM events WHERE device = " & DeviceNumber &
                " AND logmessage = 'DISC_CHANGED' AND event LIKE @p", "%" & OldName & "%") = 1, 15), "DISC_CHANGED event")
        Finally
            Server.Manager.RemoveEventAction(Device, "DISC_CHANGED")
            Server.Manager.SaveDeviceSettings(Device, Original)
        End Try
    End Sub

    <Fact>
    Public Sub DiscoverHostResources_CreatesMonitorsForDevice()
        Dim Original As DeviceSettings = Server.Manager.getDeviceSettings(Device)
        ' The highest monitor id before discovery (0 when the table is empty). Monitors created by
        ' discovery are then the ones with a larger id.
        Dim Before As Long = Server.Sql("SELECT COALESCE(MAX(id), 0) FROM snmpmonitors")
        Try
            Dim Settings As DeviceSettings = Server.Manager.getDeviceSettings(Device)
            Settings.CredentialSNMP_ID = CredentialID
            ' The statistics timer stays off while the host resources are discovered.
            Settings.StatisticsEnableSNMP = False
            Server.Manager.SaveDeviceSettings(Device, Settings)

            Assert.True(Server.Manager.DiscoverHostResources(Device))

            Assert.True(Server.Sql("SELECT COUNT(*) FROM snmpmonitors WHERE device = " & DeviceNumber & " AND id > " & Before) > 0)
            Assert.Contains(Server.Manager.getAllLoadedMonitors(Device).Cast(Of SNMPMonitorConfiguration), Function(m) m.MonitorID > Before)
        Finally
            ' Deleting through the API unloads the monitors from the server. The SQL after it
            ' removes any rows that are still left for the device.
            For Each Monitor As SNMPMonitorConfiguration In Server.Manager.getAllLoadedMonitors(Device).Cast(Of SNMPMonitorConfiguration).Where(Function(m) m.MonitorID > Before).ToList
                Server.Manager.SNMPDeleteMonitor(DeviceNumber, Monitor.MonitorID)
            Next
            Server.Sql("DELETE FROM snmpmonitors WHERE device = " & DeviceNumber & " AND id > " & Before)
            Server.Manager.SaveDeviceSettings(Device, Original)
        End Try
    End Sub

    <Fact>
    Public Sub AgentPingResultDown_MonitorAndStateStoredDown()
        Dim Marker As String = "jmon-agentping-" & Guid.NewGuid.ToString("N")
        ' An ICMP monitor reported by an agent (WSA); its OID field holds the pinged address.
        Dim Added As SNMP_Data = Server.Manager.SNMPAddMonitor(New SNMPMonitorConfiguration With {.Device = DeviceNumber, .OID = "127.0.0.9", .Description = Marker,
            .Active = True, .MonType = MonitorType.ICMP, .MonAgentType = MonitorAgentType.WSA, .Interval = 1})
        Assert.True(Added.Status, Added.StatusText)
        Dim Monitor As SNMPMonitorConfiguration = CType(Added.Value, SNMPMonitorConfiguration)
        Try
            ' The agent reports its pings through the agent service: first answered, then not.
            Dim Agent As New AgentService
            ' UTC seconds since 1970. The second report is stamped 60 s later, so it is the newer
            ' of the two.
            Dim Stamp As Long = CLng((Date.UtcNow - New Date(1970, 1, 1)).TotalSeconds)
            Agent.Agent_AddNetworkMonitorData(Stamp, "", DeviceNumber, Monitor, New SNMP_Data With {.MonitorStatus = True, .Status = True, .Value = "Up", .StatusText = "Success"})
            Agent.Agent_AddNetworkMonitorData(Stamp + 60, "", DeviceNumber, Monitor, New SNMP_Data With {.MonitorStatus = True, .Status = False, .Value = "Down", .StatusText = "TimedOut", .DataLoss = 100})

            ' After the unanswered ping, the monitor's row is stored with severity 0, which is
            ' down.
            Assert.Equal(1L, Server.Sql("SELECT COUNT(*) FROM snmpmonitors WHERE id = " & Monitor.MonitorID & " AND statusseverity = 0"))
            Dim Loaded As SNMPMonitorConfiguration = Server.Manager.getAllLoadedMonitors(Device).Cast(Of SNMPMonitorConfiguration).First(Function(m) m.MonitorID = Monitor.MonitorID)
            ' The loaded monitor's PORTSTATE bucket holds the text of the latest report, "Down".
            Assert.Equal("Down", Loaded.DataBuckets.First(Function(b) b.Key = "PORTSTATE").TextVal)
        Finally
            Server.Sql("DELETE FROM snmpdata WHERE id = " & Monitor.MonitorID)
            Server.Manager.SNMPDeleteMonitor(DeviceNumber, Monitor.MonitorID)
        End Try
    End Sub

    <Fact>
    Public Sub InterfaceEnableDisable_RefusedByDevice_ReturnTheDevicesReason()
        Dim Original As DeviceSettings = Server.Manager.getDeviceSettings(Device)
        Try
            Dim Settings As DeviceSettings = Server.Manager.getDeviceSettings(Device)
            Settings.CredentialSNMP_ID = CredentialID
            Server.Manager.SaveDeviceSettings(Device, Settings)
            ' snmpd has no interface 999999 and refuses the write of its ifAdminStatus.
            For Each Result As SNMP_Data In {Server.Manager.SNMPEnableNetworkInterface(Device, 999999), Server.Manager.SNMPDisableNetworkInterface(Device, 999999)}
                Assert.NotNull(Result)
                Assert.False(Result.Status)
                Assert.Contains("noCreation", Result.StatusText)
            Next
        Finally
            Server.Manager.SaveDeviceSettings(Device, Original)
        End Try
    End Sub

    ''' <summary>
    ''' Gives the device the SNMP credential and an SNMP availability check each minute, as the
    ''' console saves them; the first check (10 s after the timer starts) marks it up.
    ''' </summary>
    Private Function DeviceUp(Original As DeviceSettings) As DeviceSettings
        ' Status is set to Down before saving, so the wait below can only pass once a check has
        ' marked the device up. Statistics stay off, so only the availability timer starts.
        Dim Settings As DeviceSettings = Server.Manager.getDeviceSettings(Device)
        Settings.CredentialSNMP_ID = CredentialID
        Settings.Status = DeviceStatus.Down
        Settings.AvailabilityMonitorEnable = True
        Settings.AvailabilityType = AvailabilityMonitor.SNMP
        Settings.AvailabilityMonitorInterval = 1
        Settings.StatisticsEnableSNMP = False
        Server.Manager.SaveDeviceSettings(Device, Settings)
        ' 30 s covers the first check, which comes 10 s after the timer starts.
        Assert.True(ServerFixture.WaitFor(Function() Server.Manager.getDeviceSettings(Device).Status = DeviceStatus.Up, 30), "device up by SNMP")
        Assert.True(Server.Sql("SELECT COUNT(*) FROM devices WHERE ipaddress = " & DeviceNumber & " AND status = 1") > 0)
        Return Server.Manager.getDeviceSettings(Device)
    End Function

    ''' <summary>Starts the statistics timer with a one-minute period; its first run comes after 10 s.</summary>
    Private Sub StartStatistics()
        Dim Settings As DeviceSettings = Server.Manager.getDeviceSettings(Device)
        Settings.StatisticsEnableSNMP = True
        Settings.SNMPStatisticsInterval = 1
        ' Saving the settings is what starts the timer. Callers call this last, after their
        ' monitors are in place.
        Server.Manager.SaveDeviceSettings(Device, Settings)
    End Sub

    Private Function UptimeMonitor(Description As String) As SNMPMonitorConfiguration
        ' A one-minute custom SNMP monitor on sysUpTime, whose value is positive while the agent
        ' runs.
        Return New SNMPMonitorConfiguration With {.Device = DeviceNumber, .OID = SysUpTime, .Description = Description, .Active = True,
            .MonType = MonitorType.SNMP_Custom, .MonAgentType = MonitorAgentType.SNMP, .Interval = 1}
    End Function

    ''' <summary>A monitor's values are stored, and its threshold checked, through its event action SNMPMONITOR_id.</summary>
    Private Function AddMonitorWithEventAction(Monitor As SNMPMonitorConfiguration, Optional AlertEnabled As Boolean = False) As Long
        Dim Added As SNMP_Data = Server.Manager.SNMPAddMonitor(Monitor)
        Assert.True(Added.Status, Added.StatusText)
        Dim ID As Long = CType(Added.Value, SNMPMonitorConfiguration).MonitorID
        ' The event action's name joins SNMPMONITOR_ and the id; for id 57 it is SNMPMONITOR_57.
        ' It raises alerts only when AlertEnabled is set.
        Server.Manager.AddEventAction(Device, New mLogMessageEventAction With {.LogMessageName = "SNMPMONITOR_" & ID, .EventEnabled = True, .AlertEnabled = AlertEnabled})
        Return ID
    End Function

    Private Sub RemoveMonitor(ID As Long)
        ' 0 is the default value of the callers' ID, left when no monitor was added; then there is
        ' nothing to remove.
        If ID = 0 Then Return
        Server.Manager.RemoveEventAction(Device, "SNMPMONITOR_" & ID)
        Server.Manager.SNMPDeleteMonitor(DeviceNumber, ID)
    End Sub

    Private Shared Function INET_ATON(Address As String) As Long
        Dim Bytes As Byte() = IPAddress.Parse(Address).GetAddressBytes()
        Return (CLng(Bytes(0)) << 24) Or (CLng(Bytes(1)) << 16) Or (CLng(Bytes(2)) << 8) Or Bytes(3)
    End Function
End Class
