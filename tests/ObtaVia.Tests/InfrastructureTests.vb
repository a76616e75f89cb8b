Imports System.Xml.Serialization

''' <summary>
''' Infrastructure jobs through the running server's Remoting API: VMware inventory and control,
''' network scan, services baselines, scheduled maintenance, PIX/ASA actions, log archive.
''' </summary>
<Collection("Server")>
Public Class InfrastructureTests
    ''' <summary>
    ''' LocalDevice is expected to exist on the server already and is reused and restored by these
    ''' tests. SecondDevice is created and deleted inside the tests that need it.
    ''' </summary>
    Private Const LocalDevice As String = "127.0.0.1"
    Private Const SecondDevice As String = "127.0.0.8"
    Private ReadOnly Server As ServerFixture

    ''' <summary>
    ''' xUnit hands every class in the Server collection the same fixture instance, so all tests
    ''' here share one running server and its database.
    ''' </summary>
    Public Sub New(Fixture As ServerFixture)
        Server = Fixture
    End Sub

    <Fact>
    Public Sub VMwareConfiguration_ConnectsListsAndPowersGuest_AndIsReadBackAtStart()
        ' Fixed IDs start with obtatests-, so CleanVMRows and the deletes below can find rows an
        ' interrupted run left behind.
        Dim CredentialID As String = "obtatests-vmcred"
        Dim ID As String = "obtatests-vcenter"
        ' Leftover credential and VM rows from an earlier run are removed first, so the creates
        ' below start from an empty state.
        Server.Sql("DELETE FROM credentials WHERE credentialid = @p", CredentialID)
        CleanVMRows()
        ' The configuration below refers to this credential through vmCredentialID.
        Assert.True(Server.Manager.CreateDeviceCredential(New DeviceCredential With {.ID = CredentialID, .Name = CredentialID,
            .CredentialType = DeviceCredentialType.VMware, .Username = "administrator@vsphere.local", .Password = "StandIn-vCenter-1", .Port = 443}), "credential")
        Dim Configuration As New vmInfrastructureConfiguration With {.vmInfrastructureID = ID, .Description = "obtatests vCenter", .Hostname = LocalDevice,
            .vmCredentialID = CredentialID, .vmInfrastructureType = vmInfrastructureType.VMwareVirtualCenter, .Enabled = True}
        ' Everything after creation sits inside Try. The Finally then removes both configurations,
        ' all obtatests VM rows and the credential even when an assert fails midway.
        Try
            Assert.True(Server.Manager.vm_AddvmInfrastructureConfiguration(Configuration), "configuration")
            ' The discovery calls below address this same connection by ID. StatusText becomes the
            ' assert message when connecting fails.
            Dim Connected As VMActionResult = Server.Manager.vm_ConnectVirtualInfrastructureConnectionToVirtualInfrastructure(ID)
            Assert.True(Connected.Status, Connected.StatusText)

            Dim Hosts As List(Of vmHost) = Server.Manager.vm_DiscoverHostsFromVirtualInfrastructureConnection(ID)
            Assert.NotEmpty(Hosts)
            Dim Guests As List(Of vmGuest) = Server.Manager.vm_DiscoverVMsFromVirtualInfrastructureConnection(ID)
            Assert.NotEmpty(Guests)
            ' Resource discovery writes rows that must match the lists just returned: one device
            ' row per guest and one host row per host. CLng makes the list counts comparable with
            ' Sql's Long result.
            Assert.True(Server.Manager.vm_DiscoverVirtualResourcesFromVirtualInfrastructureConnection(ID).Status)
            Assert.Equal(CLng(Guests.Count), Server.Sql("SELECT COUNT(*) FROM vminfrastructuredevice WHERE vminfrastructureid = @p", ID))
            Assert.Equal(CLng(Hosts.Count), Server.Sql("SELECT COUNT(*) FROM vminfrastructurehost WHERE vminfrastructureid = @p", ID))
            ' A stored host mapped to a device reads back as mapped.
            Dim StoredHost As vmInfrastructureHost = Server.Manager.vm_getInfrastructureHostsByVirtualInfrastructureID(ID).First()
            ' The host is mapped to an arbitrary device ID. The check then finds it by its
            ' instance UUID, not by that ID.
            StoredHost.DeviceID = "obtatests-esx"
            Assert.True(Server.Manager.vm_MapInfrastructureHostToDeviceID(StoredHost), "map host")
            Assert.True(Server.Manager.vm_checkIfInfrastructureHostIsMappedByInstanceUUID(StoredHost.vmInstanceUUID), "host mapped")
            ' The snapshot pass runs on the connection's own timer; it is called here as the timer calls it.
            GetType(ServerBase).Assembly.GetType("ObtaVia.mdDefaults").GetField("VirtualInfrastructureConnections").GetValue(Nothing).vmInfrastructure_DiscoverVirtualResourcesFromConnectionGuestSnapshots(ID)
            ' The reflection call just above reads the shared VirtualInfrastructureConnections
            ' field and invokes the snapshot pass late-bound on that object. After it, each of
            ' these four tables must hold at least one row for this ID.
            For Each Table As String In {"deviceguestnic", "datastore", "network", "snapshot"}
                ' The table name is the assert message, so a failure names the table that stayed
                ' empty.
                Assert.True(Server.Sql("SELECT COUNT(*) FROM vminfrastructure" & Table & " WHERE vminfrastructureid = @p", ID) > 0, Table)
            Next

            ' First throws if discovery found no powered-on guest, which stops the test before any
            ' power action.
            Dim Guest As vmGuest = Guests.First(Function(g) g.PowerState = "poweredOn")
            ' The stored guest row carries the power state discovery wrote.
            Assert.Equal("poweredOn", Server.Manager.vm_getInfrastructureDeviceByInstanceUUID(Guest.vmInstanceUUID).PowerState)
            ' Power off followed by power on leaves the guest as it was found. Each new state is
            ' read through the getter that takes the connection ID, unlike the stored-row lookup
            ' just above.
            Assert.True(Server.Manager.vm_PowerOffvmGuestByInstanceUUID(ID, Guest.vmInstanceUUID))
            Assert.Equal("poweredOff", Server.Manager.vm_getvmGuestByInstanceUUID(ID, Guest.vmInstanceUUID).PowerState)
            Assert.True(Server.Manager.vm_PowerOnvmGuestByInstanceUUID(ID, Guest.vmInstanceUUID))
            Assert.Equal("poweredOn", Server.Manager.vm_getvmGuestByInstanceUUID(ID, Guest.vmInstanceUUID).PowerState)

            ' A row as the API stored it is read back and connected by the start step.
            Server.Sql("INSERT INTO vminfrastructureconfiguration (vminfrastructureid, hostname, credentialid, vminfrastructuretype, enabled) " &
                "SELECT 'obtatests-atstart', hostname, credentialid, vminfrastructuretype, enabled FROM vminfrastructureconfiguration WHERE vminfrastructureid = @p", ID)
            ' InitVirtualInfrastructure is a shared method invoked by reflection with no
            ' arguments. Afterwards the copied obtatests-atstart row must be listed with
            ' ConnectionState true.
            GetType(ServerBase).Assembly.GetType("ObtaVia.vmInfrastructure").GetMethod("InitVirtualInfrastructure").Invoke(Nothing, Nothing)
            Assert.Contains(Server.Manager.vm_getvmInfrastructureConfigurationInfoList(), Function(c) c.vmInfrastructureID = "obtatests-atstart" AndAlso c.ConnectionState)
        Finally
            ' Return values are ignored here, so cleanup continues even when a configuration was
            ' never created, for example when an assert failed before the copy was inserted.
            Server.Manager.vm_DeletevmInfrastructureConfiguration(ID)
            Server.Manager.vm_DeletevmInfrastructureConfiguration("obtatests-atstart")
            ' CleanVMRows sweeps every vminfrastructure table by the obtatests- prefix, covering
            ' rows these deletes may not reach.
            CleanVMRows()
            Server.Manager.DeleteDeviceCredential(CredentialID)
        End Try
    End Sub

    <Fact>
    Public Sub VMHostRediscovery_WithItsConnectionGone_KeepsTheStoredHostNics()
        Dim ID As String = "obtatests-vmnics"
        ' Counts SecondDevice's stored interfaces. snmpinterfaces keys devices by the numeric
        ' INET_ATON form of the address.
        Dim Count As Func(Of Long) = Function() Server.Sql("SELECT COUNT(*) FROM snmpinterfaces WHERE device = INET_ATON(@p)", SecondDevice)
        ' Removes the device, interfaces and credential an earlier run may have left at
        ' SecondDevice and under this ID before recreating them.
        If Server.Manager.getDeviceSettings(SecondDevice) IsNot Nothing Then Server.Manager.DeleteDevice(Server.Manager.getDeviceSettings(SecondDevice).DeviceID, SecondDevice)
        Server.Sql("DELETE FROM snmpinterfaces WHERE device = INET_ATON(@p)", SecondDevice)
        Server.Manager.DeleteDeviceCredential(ID)
        Assert.True(Server.Manager.CreateDeviceCredential(New DeviceCredential With {.ID = ID, .Name = ID, .CredentialType = DeviceCredentialType.VMware,
            .Username = "administrator@vsphere.local", .Password = "StandIn-vCenter-1", .Port = 443}))
        Try
            ' The device is created with type VMHOST. State on the returned result reports whether
            ' it was added.
            Assert.True(Server.Manager.AddNewDevice(New DeviceSettings With {.IPAddress = SecondDevice, .HostName = ID, .DeviceType = "VMHOST"}).State)
            Assert.True(Server.Manager.vm_AddvmInfrastructureConfiguration(New vmInfrastructureConfiguration With {.vmInfrastructureID = ID, .Hostname = LocalDevice,
                .vmCredentialID = ID, .vmInfrastructureType = vmInfrastructureType.VMwareVirtualCenter, .Enabled = True}))
            Assert.True(Server.Manager.vm_ConnectVirtualInfrastructureConnectionToVirtualInfrastructure(ID).Status)
            Assert.True(Server.Manager.vm_DiscoverVirtualResourcesFromVirtualInfrastructureConnection(ID).Status)
            Dim Host As vmInfrastructureHost = Server.Manager.vm_getInfrastructureHostsByVirtualInfrastructureID(ID).First()
            ' The host is mapped to the DeviceID just created, so the device at SecondDevice is
            ' the mapped host.
            Host.DeviceID = Server.Manager.getDeviceSettings(SecondDevice).DeviceID
            Assert.True(Server.Manager.vm_MapInfrastructureHostToDeviceID(Host))
            ' The host's two NICs as an earlier rediscovery stored them.
            Server.Sql("INSERT INTO snmpinterfaces (device, nodeid, ifname, interfacetype) VALUES (INET_ATON(@p), 1, 'vmnic0', " & CInt(SNMP_InterfaceType.VMwareInterfaces) & "), " &
                "(INET_ATON(@p), 2, 'vmnic1', " & CInt(SNMP_InterfaceType.VMwareInterfaces) & ")", SecondDevice)

            ' The connection is removed; the host stays mapped, so its NIC lookup now fails.
            Assert.True(Server.Manager.vm_DeletevmInfrastructureConfiguration(ID))
            ' With its configuration deleted, rediscovery returns Nothing instead of a list. The
            ' two seeded vmnic rows must still be counted afterwards, so the failed lookup leaves
            ' stored interfaces untouched.
            Dim Rediscovered As List(Of SNMP_Interface) = Server.Manager.SNMPReDiscoverAllInterfacesReturnList(SecondDevice)
            Assert.Equal(2L, Count())
            Assert.Null(Rediscovered)
        Finally
            ' The ?. passes Nothing when the device was never created, so the remaining cleanup
            ' lines still run.
            Server.Manager.DeleteDevice(Server.Manager.getDeviceSettings(SecondDevice)?.DeviceID, SecondDevice)
            Server.Sql("DELETE FROM snmpinterfaces WHERE device = INET_ATON(@p)", SecondDevice)
            Server.Manager.vm_DeletevmInfrastructureConfiguration(ID)
            CleanVMRows()
            Server.Manager.DeleteDeviceCredential(ID)
        End Try
    End Sub

    <Fact>
    Public Sub NetworkScan_OverLocalRange_SavesWhatEachProbeFound()
        ' The Redfish BMC script listens on a free loopback port for the life of this Using block.
        ' The scan's Redfish credential points at that port.
        Using Bmc As New StandIn("redfish-bmc/redfish_bmc.py", "--user obtatests --password bmc-secret")
            ' The GUID suffix keeps this scan's settings and result files apart from any other
            ' run. The cleanup file pattern matches on it.
            Dim ScanID As String = "obtatests-" & Guid.NewGuid.ToString("N")
            Dim Settings As New DiscoverySettings With {.ID = ScanID, .useSNMP = True, .useRedfish = True, .SNMPTimeout = 2000, .ICMPTimeout = 1000,
                .StartIP = INET_ATON("127.0.0.1"), .EndIP = INET_ATON("127.0.0.2")}
            ' Both credentials go into the scan's list. The Redfish one reaches the script over
            ' HTTP at its port.
            Settings.Credentials.Add(New DeviceCredential With {.ID = "obtatests-snmp", .CredentialType = DeviceCredentialType.SNMP, .CommunityRead = "testread", .ProtocolVersion = 1})
            Settings.Credentials.Add(New DeviceCredential With {.ID = "obtatests-redfish", .CredentialType = DeviceCredentialType.Redfish,
                .Username = "obtatests", .Password = "bmc-secret", .Port = Bmc.Port, .AuthProtocol = "HTTP"})
            Try
                Assert.True(Server.Manager.Netscanner_SaveDiscoverySettings(Settings).Status)
                ' Reading EndIP back confirms the saved settings can be fetched by this ID before
                ' the scan starts.
                Assert.Equal(Settings.EndIP, Server.Manager.Netscanner_getDiscoverySettings(ScanID).EndIP)
                ' The start result is kept here and asserted only after the result file has
                ' appeared.
                Dim Started As ActionResult = Server.Manager.Netscanner_StartNetworkScan(ScanID)

                ' Polls until at least one result file exists for this ID, or WaitFor gives up at
                ' 60.
                Assert.True(ServerFixture.WaitFor(Function() Server.Manager.NetScanner_getAllNetworkScanFilesByID(ScanID).Count > 0, 60), "scan result file")
                Assert.True(Started.Status, "scan started")
                ' An ID with no saved settings must not start a scan.
                Assert.False(Server.Manager.Netscanner_StartNetworkScan("obtatests-none").Status, "unknown scan")
                Dim Found As DiscoveredDevicesCollection = Server.Manager.Netscanner_getLatestNetworkScanResults(ScanID)
                ' Discoveries needs Cast before LINQ. Single throws unless each address appears
                ' exactly once, so a missing or duplicated host fails here.
                Dim First As DiscoveredDevice = Found.Discoveries.Cast(Of DiscoveredDevice).Single(Function(d) d.IPAddress = INET_ATON("127.0.0.1"))
                Dim Second As DiscoveredDevice = Found.Discoveries.Cast(Of DiscoveredDevice).Single(Function(d) d.IPAddress = INET_ATON("127.0.0.2"))
                Assert.True(First.Active)
                Assert.True(First.SNMPSupport)
                Assert.Equal("NSSnmpInfo test agent", First.SNMP_SystemDescription)
                Assert.True(First.RedfishSupport)
                ' A Redfish hit records which credential from the list succeeded.
                Assert.Equal("obtatests-redfish", First.CredentialRedfish_ID)
                Assert.True(Second.Active)
                Assert.False(Second.SNMPSupport)
                Assert.False(Second.RedfishSupport)
            Finally
                Server.Manager.Netscanner_DeleteNetworkScan(ScanID)
                ' Result files are named networkscan_ followed by the ID, so this pattern selects
                ' only this run's files.
                For Each ScanFile As String In Directory.GetFiles(Path.Combine(Server.Folder, "Networkscan"), "networkscan_" & ScanID & "*")
                    File.Delete(ScanFile)
                Next
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ServicesDumps_AreListedDiffedAndTheirBaselineApproved()
        ' LocalDevice must already exist as a device, because its DeviceID names the baseline
        ' folder.
        Dim Device As DeviceSettings = Server.Manager.getDeviceSettings(LocalDevice)
        Dim DeviceFolder As String = Path.Combine(Server.Folder, "servicesbaselines", Device.DeviceID)
        ' Starting from an empty folder means the dump count below is exactly the two files
        ' written here.
        If Directory.Exists(DeviceFolder) Then Directory.Delete(DeviceFolder, True)
        Directory.CreateDirectory(DeviceFolder)
        Try
            ' Dumps and a baseline as a Windows host's earlier runs left them (taking them needs WMI).
            Dim Dump As New XmlSerializer(GetType(List(Of WindowsServiceInfo)))
            ' Old holds Spooler and Fax, new holds Spooler and W3SVC: one service added, one
            ' removed and one unchanged.
            Using Stream As FileStream = File.Create(Path.Combine(DeviceFolder, "old.servicesdump"))
                Dump.Serialize(Stream, New List(Of WindowsServiceInfo) From {New WindowsServiceInfo With {.Name = "Spooler"}, New WindowsServiceInfo With {.Name = "Fax"}})
            End Using
            Using Stream As FileStream = File.Create(Path.Combine(DeviceFolder, "new.servicesdump"))
                Dump.Serialize(Stream, New List(Of WindowsServiceInfo) From {New WindowsServiceInfo With {.Name = "Spooler"}, New WindowsServiceInfo With {.Name = "W3SVC"}})
            End Using
            Using Stream As FileStream = File.Create(Path.Combine(DeviceFolder, "obtatests.baseline"))
                ' The baseline file is named after its BaselineID, and ApprovalState is left at
                ' its default. The approval call below finds it by that ID.
                Call New XmlSerializer(GetType(WindowsServicesBaseline)).Serialize(Stream, New WindowsServicesBaseline With {.BaselineID = "obtatests", .DeviceID = Device.DeviceID, .BaselineDatetime = Date.Now})
            End Using

            Dim Dumps As List(Of WindowsServicesDumpHeaderFile) = Server.Manager.getAllWindowsServicesDumpfilesByDevice(Device.DeviceID)
            ' Only the two .servicesdump files are listed; the .baseline file in the same folder
            ' is not counted.
            Assert.Equal(2, Dumps.Count)
            ' Old is passed first and new second. W3SVC, only in new, comes back as Install; Fax,
            ' only in old, as Uninstall; Spooler, in both, gives no entry. The expected order
            ' lists the install first.
            Dim Diff As List(Of WindowsServiceInstallInfo) = Server.Manager.getWindowsServicesDiff(Device.DeviceID,
                Dumps.Single(Function(d) d.Filename.EndsWith("old.servicesdump")).Filename, Dumps.Single(Function(d) d.Filename.EndsWith("new.servicesdump")).Filename)
            Assert.Equal({"W3SVC", "Fax"}, Diff.Select(Function(s) s.Name))
            Assert.Equal(New WindowsServiceInstallState() {WindowsServiceInstallState.Install, WindowsServiceInstallState.Uninstall}, Diff.Select(Function(s) s.InstallState).ToArray())

            ' Approval takes the baseline ID, the approver and a comment. The latest baseline read
            ' back must then carry the approval flag and the approver.
            Assert.True(Server.Manager.ApproveWindowsServicesBaselineByDevice(Device.DeviceID, "obtatests", "obtatests-user", "checked"))
            Dim Baseline As WindowsServicesBaseline = Server.Manager.getLatestWindowsServicesBaselineFileByDevice(Device.DeviceID)
            Assert.True(Baseline.ApprovalState)
            Assert.Equal("obtatests-user", Baseline.ApprovedBy)

            ' An asset row as the SNMP asset collection stores it, its vendor type an OID.
            Dim Stored As ActionResult = Server.Manager.Add_Asset_HW_EntityPhysical(New SNMP_CiscoEntityPhysical With {.DeviceID = Device.DeviceID, .Index = 1001,
                .entPhysicalIndex = 1001, .entPhysicalVendorType = "1.3.6.1.4.1.9.12.3.1.3.1005", .entPhysicalSerialNum = "obtatests-sn", .entPhysicalClass = 3,
                .entPhysicalDescr = "obtatests chassis", .entPhysicalName = "Chassis", .entPhysicalModelName = "WS-C2960", .entPhysicalFRU = 2})
            ' CheckIfExist answers with the text TRUE in StatusText rather than a Boolean.
            Assert.True(Stored.Status, Stored.StatusText)
            Assert.Equal("TRUE", Server.Manager.CheckIfExist_Asset_HW_EntityPhysical(Device.DeviceID, 1001).StatusText)
            ' The vendor type is stored as the dotted string itself and is matched literally in
            ' SQL.
            Assert.Equal(1L, Server.Sql("SELECT COUNT(*) FROM asset_hw_entityphysical WHERE vendortype = '1.3.6.1.4.1.9.12.3.1.3.1005' AND deviceid = @p", Device.DeviceID))
            Dim Asset As SNMP_CiscoEntityPhysical = Server.Manager.get_Asset_HW_EntityPhysicalByDeviceID(Device.DeviceID).Single()
            ' Numeric fields are turned into text, so one array comparison covers all eight stored
            ' values.
            Assert.Equal({"1001", "1.3.6.1.4.1.9.12.3.1.3.1005", "obtatests-sn", "3", "obtatests chassis", "Chassis", "WS-C2960", "2"},
                {CStr(Asset.entPhysicalIndex), Asset.entPhysicalVendorType, Asset.entPhysicalSerialNum, CStr(Asset.entPhysicalClass), Asset.entPhysicalDescr, Asset.entPhysicalName, Asset.entPhysicalModelName, CStr(Asset.entPhysicalFRU)})
            Assert.Equal(Device.DeviceID, Server.Manager.get_Asset_HW_EntityPhysicalBySerialNumber("obtatests-sn").Single().DeviceID)
            ' The overload with the extra argument 3 must still return this one asset.
            Assert.Equal("WS-C2960", Server.Manager.get_Asset_HW_EntityPhysicalBySerialNumber("obtatests-sn", 3).Single().entPhysicalModelName)
        Finally
            ' The asset rows and the device folder are removed whatever the asserts did.
            Server.Manager.Delete_Asset_HW_EntityPhysicalByDeviceID(Device.DeviceID)
            Directory.Delete(DeviceFolder, True)
        End Try
    End Sub

    <Fact>
    Public Sub MaintenanceSchedule_RunNow_PutsDeviceIntoScheduledMaintenance_UntilItEnds()
        Dim Device As DeviceSettings = Server.Manager.getDeviceSettings(LocalDevice)
        Dim Description As String = "obtatests-" & Guid.NewGuid.ToString("N")
        ' A RunOnce start a year ahead keeps the scheduler from firing on its own, so only
        ' RunnowSchedule triggers it.
        Dim Schedule As New ScheduleSettings With {.Description = Description, .Action = ScheduleActions.MaintenanceMode, .Interval = ScheduleInterval.RunOnce,
            .Every = 1, .ScheduleDatetimeType = ScheduleDateTimeType.ByDateTime, .StartdateTime = Date.Now.AddYears(1)}
        ' Min5 gives a five-minute window, so the end time checked below must fall between four
        ' and five minutes from now.
        Schedule.ScheduleData.Add(New MaintenanceModeSettings With {.Description = Description, .Devices = New List(Of String) From {Device.DeviceID},
            .MaintenanceTimeRange = PredefinedTimeRange.Min5})
        Server.Manager.AddSchedule(Schedule)
        ' The new schedule's ID is looked up by its unique description. Single fails on zero or
        ' duplicate matches.
        Dim ScheduleID As String = Server.Manager.getschedules().Cast(Of ScheduleSettings).Single(Function(s) s.Description = Description).ScheduleSettingsID
        Try
            Assert.True(Server.Manager.RunnowSchedule(ScheduleID), "run now")

            ' Maintenance state comes back as the text TRUE or FALSE in StatusText.
            Assert.Equal("TRUE", Server.Manager.Maint_isDeviceInMaintenanceModeByIPAddress(LocalDevice).StatusText)
            Assert.InRange(Server.Manager.Maint_DeviceMaintenanceScheduledDateTime(LocalDevice), Date.Now.AddMinutes(4), Date.Now.AddMinutes(5))
            ' The scheduled end (its timer fires after five minutes) takes the exit path the console takes.
            Assert.True(Server.Manager.Maint_DeviceExitMaintenanceModeByDeviceIP(LocalDevice, "EVTELIN_SCHEDULER").Status)
            Assert.Equal("FALSE", Server.Manager.Maint_isDeviceInMaintenanceModeByIPAddress(LocalDevice).StatusText)
            ' Leaving maintenance must return the device to Enabled.
            Assert.Equal(DeviceState.Enabled, Server.Manager.getDeviceSettings(LocalDevice).State)

            ' Maintenance set from the console to end two months ahead.
            Assert.True(Server.Manager.Maint_DeviceEnterMaintenanceMode(LocalDevice, True, Date.Now.AddDays(60), Description, "obtatests"), "60 days")
            Assert.Equal("TRUE", Server.Manager.Maint_isDeviceInMaintenanceModeByIPAddress(LocalDevice).StatusText)
        Finally
            Server.Manager.DeleteSchedule(ScheduleID)
            ' Exits maintenance only if the state differs from the one captured at the start, so a
            ' device already restored is left alone.
            If Server.Manager.getDeviceSettings(LocalDevice).State <> Device.State Then
                Server.Manager.Maint_DeviceExitMaintenanceModeByDeviceIP(LocalDevice)
            End If
        End Try
    End Sub

    <Fact>
    Public Sub ManualMaintenance_OverScheduledOne_OutlivesTheOldEndTime()
        ' Scheduled to end in 90 s (its timer fires after one whole minute), then made manual.
        Assert.True(Server.Manager.Maint_DeviceEnterMaintenanceMode(LocalDevice, True, Date.Now.AddSeconds(90), "obtatests", "obtatests"))
        Try
            ' Entering again with False and no end time turns the same maintenance manual.
            Assert.True(Server.Manager.Maint_DeviceEnterMaintenanceMode(LocalDevice, False, Nothing, "obtatests", "obtatests"))
            ' The sleep runs just past the one-minute timer interval named above, so that firing
            ' has happened before the state is checked.
            Thread.Sleep(65000)
            Assert.Equal("TRUE", Server.Manager.Maint_isDeviceInMaintenanceModeByIPAddress(LocalDevice).StatusText)
        Finally
            Server.Manager.Maint_DeviceExitMaintenanceModeByDeviceIP(LocalDevice)
        End Try
    End Sub

    <Fact>
    Public Sub ExitMaintenance_OfDeviceMarkedDeleting_ReportsFailure()
        ' AddSecondDevice replaces any device a previous run left at SecondDevice.
        AddSecondDevice("obtatests-deleting")
        Try
            ' Saved by the console as being deleted: the device stays so, and the exit says it failed.
            Dim Settings As DeviceSettings = Server.Manager.getDeviceSettings(SecondDevice)
            Settings.State = DeviceState.Deleting
            Server.Manager.SaveDeviceSettings(SecondDevice, Settings)

            Assert.False(Server.Manager.Maint_DeviceExitMaintenanceMode(SecondDevice))
        Finally
            ' The device is deleted even when the save or the exit assert fails.
            Server.Manager.DeleteDevice(Server.Manager.getDeviceSettings(SecondDevice).DeviceID, SecondDevice)
        End Try
    End Sub

    <Fact>
    Public Sub NetworkScanSchedule_RunNow_SavesItsScan_AndNoLongerCountsAsActive()
        Dim ScanID As String = "obtatests-" & Guid.NewGuid.ToString("N")
        Dim Schedule As New ScheduleSettings With {.Description = ScanID, .Action = ScheduleActions.NetworkScanning, .Interval = ScheduleInterval.RunOnce,
            .Every = 1, .ScheduleDatetimeType = ScheduleDateTimeType.ByDateTime, .StartdateTime = Date.Now.AddYears(1)}
        ' Only ICMP timing is given, for a single address. The asserts after RunnowSchedule expect
        ' exactly one result file with no wait, and the scan already inactive.
        Schedule.ScheduleData.Add(New DiscoverySettings With {.ID = ScanID, .ICMPTimeout = 1000, .StartIP = INET_ATON("127.0.0.1"), .EndIP = INET_ATON("127.0.0.1")})
        Server.Manager.AddSchedule(Schedule)
        Dim ScheduleID As String = Server.Manager.getschedules().Cast(Of ScheduleSettings).Single(Function(s) s.Description = ScanID).ScheduleSettingsID
        Try
            Assert.True(Server.Manager.RunnowSchedule(ScheduleID), "run now")
            Assert.Single(Server.Manager.NetScanner_getAllNetworkScanFilesByID(ScanID))
            ' Active state is reported as the text FALSE once the run has ended.
            Assert.Equal("FALSE", Server.Manager.Netscanner_checkIfNetworkScanIsActive(ScanID).StatusText)
        Finally
            Server.Manager.DeleteSchedule(ScheduleID)
            ' The GUID in the ID limits this deletion to the files this run wrote.
            For Each ScanFile As String In Directory.GetFiles(Path.Combine(Server.Folder, "Networkscan"), "networkscan_" & ScanID & "*")
                File.Delete(ScanFile)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub RebootSchedule_RunNow_PutsEveryListedDeviceIntoMaintenance()
        AddSecondDevice("obtatests-reboot")
        Dim Description As String = "obtatests-" & Guid.NewGuid.ToString("N")
        Dim Schedule As New ScheduleSettings With {.Description = Description, .Action = ScheduleActions.RebootDevice, .Interval = ScheduleInterval.RunOnce,
            .Every = 1, .ScheduleDatetimeType = ScheduleDateTimeType.ByDateTime, .StartdateTime = Date.Now.AddYears(1)}
        ' Both DeviceIDs are listed with Manual maintenance, the mode the earlier test pairs with
        ' no end time.
        Schedule.ScheduleData.Add(New RebootDeviceMaintenanceModeSettings With {.Description = Description, .RebootMaintenanceMode = MaintenanceMode.Manual,
            .Devices = New List(Of String) From {Server.Manager.getDeviceSettings(LocalDevice).DeviceID, Server.Manager.getDeviceSettings(SecondDevice).DeviceID}})
        Server.Manager.AddSchedule(Schedule)
        Dim ScheduleID As String = Server.Manager.getschedules().Cast(Of ScheduleSettings).Single(Function(s) s.Description = Description).ScheduleSettingsID
        Try
            Assert.True(Server.Manager.RunnowSchedule(ScheduleID), "run now")
            ' No WMI host answers here, so each reboot fails; each device still enters maintenance first.
            Assert.Equal("TRUE", Server.Manager.Maint_isDeviceInMaintenanceModeByIPAddress(LocalDevice).StatusText)
            Assert.Equal("TRUE", Server.Manager.Maint_isDeviceInMaintenanceModeByIPAddress(SecondDevice).StatusText)
        Finally
            Server.Manager.DeleteSchedule(ScheduleID)
            ' LocalDevice is taken out of maintenance, while SecondDevice is deleted outright.
            Server.Manager.Maint_DeviceExitMaintenanceModeByDeviceIP(LocalDevice)
            Server.Manager.DeleteDevice(Server.Manager.getDeviceSettings(SecondDevice).DeviceID, SecondDevice)
        End Try
    End Sub

    <Fact>
    Public Sub PixActions_ShowVersionAndPushedLines_ThroughTheApi()
        ' The PIX admin script runs on a free port with these credentials. Every call passes
        ' Pix.Port explicitly.
        Using Pix As New StandIn("pix-admin/pix_admin.py", "--user obtatests --password pix-secret")
            Assert.Contains("Cisco PIX Firewall", Server.Manager.getPIXShowVersion("obtatests", "pix-secret", LocalDevice, Port:=Pix.Port))

            ' The echoed prompt already carries the new hostname when write memory runs, which
            ' shows the pushed line took effect.
            Dim Pushed As String = Server.Manager.getPIX_Push_CLI("obtatests", "pix-secret", LocalDevice, New ArrayList From {"hostname obtatests-fw"}, True, Pix.Port)
            Assert.Contains("obtatests-fw(config)# write memory", Pushed)
            ' A separate call reads the running config back to confirm the pushed hostname line is
            ' there.
            Assert.Contains("hostname obtatests-fw", Server.Manager.getPIX_CLI("obtatests", "pix-secret", LocalDevice, "show running-config", Pix.Port))
            ' A wrong password comes back as returned text containing 401, not as an exception.
            Assert.Contains("401", Server.Manager.getPIXShowVersion("obtatests", "wrong", LocalDevice, Port:=Pix.Port))
        End Using
    End Sub

    <Fact>
    Public Sub LogFileToArchive_IsZippedWithItsHash()
        Dim Name As String = "obtatests-" & Guid.NewGuid.ToString("N") & ".log"
        ' Log files live under logfiles, in a folder named by the device address. The archive call
        ' gets the address and the bare file name.
        Dim LogFolder As String = Path.Combine(Server.Folder, "logfiles", LocalDevice)
        Directory.CreateDirectory(LogFolder)
        Dim LogPath As String = Path.Combine(LogFolder, Name)
        File.WriteAllText(LogPath, "obtatests archive line" & vbLf)
        Dim Hash As String
        Using Md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            ' Lower-case hex MD5 with no dashes, the form compared against the md5 column below.
            Hash = BitConverter.ToString(Md5.ComputeHash(File.ReadAllBytes(LogPath))).Replace("-", "").ToLower
        End Using
        Try
            Dim Result As RemoteFileReturnEvent = Server.Manager.PutLogFileToArchive(LocalDevice, Name)
            Assert.True(Result.Status, Result.StatusText)

            ' The archived flag is polled for up to 60 before the hash, the listing and the zip
            ' are checked.
            Assert.True(ServerFixture.WaitFor(Function() Server.Sql("SELECT COUNT(*) FROM logfiles WHERE filename = @p AND archived = 1", Name) = 1, 60), "archived row")
            Assert.Equal(1L, Server.Sql("SELECT COUNT(*) FROM logfiles WHERE filename = @p AND md5 = '" & Hash & "'", Name))
            Assert.Contains(Server.Manager.getAllLogfilesByDeviceByList(INET_ATON(LocalDevice)), Function(l) l.Filename = Name)
            ' The zip may sit in any subfolder of archive, and Single requires exactly one named
            ' after the log.
            Dim Zip As String = Directory.GetFiles(Path.Combine(Server.Folder, "archive"), Name & ".zip", SearchOption.AllDirectories).Single()
            Using Archive As New ICSharpCode.SharpZipLib.Zip.ZipFile(Zip)
                ' The entry inside the zip keeps the log's own file name.
                Assert.NotNull(Archive.GetEntry(Name))
            End Using
            ' The archiving thread marks the row archived before it deletes the log file.
            Assert.True(ServerFixture.WaitFor(Function() Not File.Exists(LogPath), 30), "log file removed")
            ' The zip is removed only when every assert passed. The row and the source log are
            ' removed in Finally either way.
            File.Delete(Zip)
        Finally
            Server.Sql("DELETE FROM logfiles WHERE filename = @p", Name)
            File.Delete(LogPath)
        End Try
    End Sub

    ''' <summary>Adds a syslog device at SecondDevice, in place of one an earlier run left behind.</summary>
    Private Sub AddSecondDevice(HostName As String)
        If Server.Manager.getDeviceSettings(SecondDevice) IsNot Nothing Then Server.Manager.DeleteDevice(Server.Manager.getDeviceSettings(SecondDevice).DeviceID, SecondDevice)
        ' The device is added as type STDSYSLOG in Enabled state, and the result's State must be
        ' true or the calling test fails here.
        Assert.True(Server.Manager.AddNewDevice(New DeviceSettings With {.IPAddress = SecondDevice, .HostName = HostName, .DeviceType = "STDSYSLOG", .State = DeviceState.Enabled}).State)
    End Sub

    Private Sub CleanVMRows()
        ' Deletes by the obtatests- prefix across all seven vminfrastructure tables, covering
        ' every fixed and copied ID these tests use.
        For Each Table As String In {"configuration", "device", "deviceguestnic", "host", "datastore", "network", "snapshot"}
            Server.Sql("DELETE FROM vminfrastructure" & Table & " WHERE vminfrastructureid LIKE 'obtatests-%'")
        Next
    End Sub

    ''' <summary>A stand-in of stubs/ (python3 SCRIPT PORT ARGS) on a free 127.0.0.1 port, until disposed.</summary>
    Private Class StandIn
        Implements IDisposable
        ''' <summary>
        ''' The port is picked before the script starts and passed as its first argument, so tests
        ''' read it from here.
        ''' </summary>
        Public ReadOnly Port As Integer
        Private ReadOnly Proc As Process

        Public Sub New(Script As String, Arguments As String)
            Port = ServerFixture.FreePort()
            Dim Info As New ProcessStartInfo("python3", """" & ServerFixture.RepoFile("stubs", Script) & """ " & Port & " " & Arguments) With {
                .UseShellExecute = False, .RedirectStandardOutput = True}
            Proc = Process.Start(Info)
            ' Blocks until the script prints its first line, which serves as the ready signal
            ' before any test connects.
            Proc.StandardOutput.ReadLine()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The script is killed only if still running. WaitForExit then makes sure it has ended
            ' before the handle is released.
            If Not Proc.HasExited Then Proc.Kill()
            Proc.WaitForExit()
            Proc.Dispose()
        End Sub
    End Class
End Class
