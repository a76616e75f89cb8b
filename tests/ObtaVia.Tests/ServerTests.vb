Imports System.Globalization

''' <summary>
''' One test a job, through the running server: syslog datagrams to UDP 514 and calls on the
''' Remoting API as the admin console makes them.
''' </summary>
<Collection("Server")>
Public Class ServerTests
    ''' <summary>
    ''' The sender that auto-discovery admits in the device test. Its profile file is deleted
    ''' beforehand and the device is deleted afterwards.
    ''' </summary>
    Private Const DiscoveredDevice As String = "127.0.0.5"
    Private ReadOnly Server As ServerFixture

    Public Sub New(Fixture As ServerFixture)
        Server = Fixture
    End Sub

    <Fact>
    Public Sub Syslog_FromGrantedDevice_ReachesItsLogFile_AndMatchingRuleRaisesAlert()
        ' A fresh marker per run makes the log line and alert row unique, so matches from earlier
        ' runs cannot satisfy the waits.
        Dim Marker As String = "obtatests-" & Guid.NewGuid.ToString("N")
        ' A STDSYSLOG device keys its event rules on the severity; user.notice (PRI 13) is 5.
        Server.Manager.RemoveEventAction("127.0.0.1", "5")
        ' AlertEnabled makes a matching line raise an alert. The description set here is replaced
        ' before any line is sent.
        Server.Manager.AddEventAction("127.0.0.1", New mLogMessageEventAction With {
            .LogMessageName = "5", .EventDescription = "obtatests", .EventEnabled = True, .AlertEnabled = True})
        ' The rule edited as the console saves it: the alert carries the saved description.
        Dim Rule As mLogMessageEventAction = Server.Manager.getEventAction("127.0.0.1", "5")
        ' The alert row is later matched on this marker, which proves the saved edit took effect
        ' rather than the added description.
        Rule.EventDescription = Marker
        Assert.True(Server.Manager.SaveEventAction("127.0.0.1", Rule), "rule saved")

        Server.SendSyslog("127.0.0.1", "<13>" & Date.Now.ToString("MMM dd HH:mm:ss", CultureInfo.InvariantCulture) & " obtatests: " & Marker)

        ' Each device logs under logfiles/<address>. Any .log file there may hold the line, so no
        ' file name is assumed.
        Dim LogFolder As String = Path.Combine(Server.Folder, "logfiles", "127.0.0.1")
        ' ReadShared is used because the server may hold the log file open. A missing or locked
        ' file reads as empty and the poll tries again.
        Assert.True(ServerFixture.WaitFor(Function() Directory.Exists(LogFolder) AndAlso
            Directory.GetFiles(LogFolder, "*.log").Any(Function(f) ReadShared(f).Contains(Marker)), 30), "line in " & LogFolder)
        ' Exactly one alert must carry this description, with its source stored as INET_ATON of
        ' the address.
        Assert.True(ServerFixture.WaitFor(Function() Server.Sql("SELECT COUNT(*) FROM alerts WHERE alertsource = INET_ATON('127.0.0.1') AND description = @p", Marker) = 1, 30), "alert row")
    End Sub

    <Fact>
    Public Sub Syslog_FromAddressNotGranted_IsCountedInNotGrantedList()
        Server.SendSyslog("127.0.0.2", "<13>obtatests: not granted")

        Assert.True(ServerFixture.WaitFor(Function() NotGrantedHosts().Contains("127.0.0.2"), 30))
        ' What the next start reads back (LoadNotGrantedHosts) from the file the count was saved to.
        Dim SavedFile As String = Path.Combine(Server.Folder, "notgranted.xml")
        ' Polled separately because the file may be written after the in-memory list already shows
        ' the host.
        Assert.True(ServerFixture.WaitFor(Function() ReadShared(SavedFile).Contains("127.0.0.2"), 10), "notgranted.xml")
        ' Reading with NotGrantedDeviceCollection's serializer ties the file's layout to that
        ' type.
        Using Reader As New FileStream(SavedFile, FileMode.Open, FileAccess.Read)
            Dim Saved = CType(New Xml.Serialization.XmlSerializer(GetType(NotGrantedDeviceCollection)).Deserialize(Reader), NotGrantedDeviceCollection)
            Assert.True(Saved.Exist("127.0.0.2"))
        End Using
    End Sub

    <Fact>
    Public Sub TcpSyslog_LinesFromGrantedDevice_ReachItsLogFile_OtherSenderIsCountedInNotGrantedList()
        Dim Marker As String = "obtatests-tcp-" & Guid.NewGuid.ToString("N")
        ' Two LF-terminated lines arrive in one TCP write, and both must end up in the device's
        ' log.
        Server.SendTcpSyslog("127.0.0.1", "<14>obtatests: " & Marker & " one" & vbLf & "<14>obtatests: " & Marker & " two" & vbLf)
        Server.SendTcpSyslog("127.0.0.3", "<14>obtatests: not granted" & vbLf)

        ' The file is named after today's local date in MMddyyyy form.
        Dim LogFile As String = Path.Combine(Server.Folder, "logfiles", "127.0.0.1", Date.Now.ToString("MMddyyyy") & ".log")
        Assert.True(ServerFixture.WaitFor(Function() ReadShared(LogFile).Contains(Marker & " one") AndAlso ReadShared(LogFile).Contains(Marker & " two"), 30), "both lines in " & LogFile)
        Assert.True(ServerFixture.WaitFor(Function() NotGrantedHosts().Contains("127.0.0.3"), 30))
    End Sub

    <Fact>
    Public Sub AsaDeny_FromPixDevice_GivesDenyRow()
        ' PIX makes the server treat the device's lines as ASA messages. Finally writes the old
        ' type back.
        Dim Settings As DeviceSettings = Server.Manager.getDeviceSettings("127.0.0.1")
        Dim OldType As String = Settings.DeviceType
        Settings.DeviceType = "PIX"
        Server.Manager.SaveDeviceSettings("127.0.0.1", Settings)
        Try
            Server.SendSyslog("127.0.0.1", "<164>%ASA-4-106023: Deny tcp src outside:10.9.8.7/4444 dst inside:192.168.5.6/22 by access-group ""outside_in"" [0x0, 0x0]")

            Assert.True(ServerFixture.WaitFor(Function() Server.Sql("SELECT COUNT(*) FROM srcdstforensics WHERE device = INET_ATON('127.0.0.1') AND eventtag = '106023' " &
                "AND srcip = INET_ATON('10.9.8.7') AND srcport = 4444 AND dstip = INET_ATON('192.168.5.6') AND dstport = 22") = 1, 30))

            ' An outbound connection's teardown with a user after the inside address: the inside host is the source.
            Server.Sql("DELETE FROM srcdststats WHERE device = INET_ATON('127.0.0.1') AND eventtag = '302014'")
            ' The build and the teardown below share connection ID 7001.
            Server.SendSyslog("127.0.0.1", "<166>%ASA-6-302013: Built outbound TCP connection 7001 for outside:8.8.8.8/443 (8.8.8.8/443) to inside:10.0.0.5/50000 (203.0.113.5/50000)")
            ' Queued lines are handled in parallel: the build is registered before its teardown comes.
            Thread.Sleep(1000)
            ' The teardown reports 6120 bytes, which the row's totalbytes must hold.
            Server.SendSyslog("127.0.0.1", "<166>%ASA-6-302014: Teardown TCP connection 7001 for outside:8.8.8.8/443 to inside:10.0.0.5/50000 (LOCAL\bob) duration 0:00:05 bytes 6120 TCP FINs")
            Assert.True(ServerFixture.WaitFor(Function() Server.Sql("SELECT COUNT(*) FROM srcdststats WHERE device = INET_ATON('127.0.0.1') AND eventtag = '302014' " &
                "AND srcip = INET_ATON('10.0.0.5') AND srcport = 50000 AND dstip = INET_ATON('8.8.8.8') AND dstport = 443 AND totalbytes = 6120") = 1, 30), "teardown row")
        Finally
            ' Runs even when an assertion fails, so the shared device keeps its original type for
            ' later tests.
            Settings.DeviceType = OldType
            Server.Manager.SaveDeviceSettings("127.0.0.1", Settings)
        End Try
    End Sub

    <Fact>
    Public Sub NotGrantedSender_AdmittedByAutoDiscovery_LeavesNotGrantedList()
        ' Ensures at least one host is on the not-granted list before the first entry is read.
        Server.SendSyslog("127.0.0.7", "<13>obtatests: not granted yet")
        Assert.True(ServerFixture.WaitFor(Function() NotGrantedHosts().Contains("127.0.0.7"), 30))
        ' The host listed first is the one admitted.
        Dim First As String = NotGrantedHosts()(0)
        Dim Config As ServerConfigurationClass = Server.Manager.getServerConfiguration()
        Dim OldAutoDiscovery As Boolean = Config.DeviceAutoDiscovery
        Config.DeviceAutoDiscovery = True
        Server.Manager.SaveServerConfiguration(Config)
        Try
            ' A new datagram from that host, sent now that auto-discovery is on, is what admits
            ' it.
            Server.SendSyslog(First, "<13>obtatests: admitted")

            ' getDeviceSettings gives Nothing until the device exists, so the wait ends once the
            ' device has been added.
            Assert.True(ServerFixture.WaitFor(Function() Server.Manager.getDeviceSettings(First) IsNot Nothing, 30), "device " & First)
            ' Admission must also take the host off the not-granted list.
            Assert.DoesNotContain(First, NotGrantedHosts())
        Finally
            Config.DeviceAutoDiscovery = OldAutoDiscovery
            Server.Manager.SaveServerConfiguration(Config)
            ' With ?. a device that was never added passes Nothing as its DeviceID.
            Server.Manager.DeleteDevice(Server.Manager.getDeviceSettings(First)?.DeviceID, First)
        End Try
    End Sub

    <Fact>
    Public Sub AddedUser_LogsIn_WrongPasswordIsRefused()
        ' The fixture deletes this user before the server starts, so the add succeeds once per
        ' run.
        Assert.True(Server.Manager.UsrMgmtAddUser(ServerFixture.TestUser, "s3cret", "Obta", "Tests", "obtatests@example.com", "", 1, False))

        Assert.Equal(UserCredentialsStatus.LoggedIn, Server.Manager.ServerLogin(ServerFixture.TestUser, "s3cret").Status)
        ' Any status other than LoggedIn counts as refused.
        Assert.NotEqual(UserCredentialsStatus.LoggedIn, Server.Manager.ServerLogin(ServerFixture.TestUser, "wrong").Status)

        ' The user lists show the user with its role; its id is found, an unknown one is not.
        Dim Listed As UserSettings = Server.Manager.UsrMgmtgetAllUsersList().Single(Function(u) u.Username = ServerFixture.TestUser)
        Assert.Equal(UserRoles.User, Listed.Role)
        ' The DataTable views use display column names. User name joins first and last name with a
        ' space, giving "Obta Tests".
        Assert.Contains(Server.Manager.UsrMgmtgetAllUsers().Data.Tables(0).Rows.Cast(Of Data.DataRow),
            Function(r) r("Username") = ServerFixture.TestUser AndAlso r("User Role") = "User")
        Assert.Contains(Server.Manager.UsrMgmtgetAllUsersEmail().Data.Tables(0).Rows.Cast(Of Data.DataRow),
            Function(r) r("Username") = ServerFixture.TestUser AndAlso r("User name") = "Obta Tests" AndAlso r("User Role") = "User")
        Assert.True(Server.Manager.UsrMgmtcheckUserIDExist(Listed.UserID))
        ' An ID one million above the real one is taken as unused.
        Assert.False(Server.Manager.UsrMgmtcheckUserIDExist(Listed.UserID + 1000000))
    End Sub

    <Fact>
    Public Sub TagAndIPNet_AreReadEditedAndDeletedByID_AndMacGivesItsVendor()
        ' One unique name serves as both the tag name and the IP net description, so each can be
        ' found again by it.
        Dim Name As String = "obtatests-" & Guid.NewGuid.ToString("N")
        Assert.True(Server.Manager.Tags_Add_Tag(Name, "first").Status)
        ' The tag's ID is not returned by the add, so it is looked up by name.
        Dim Tag As TagData = Server.Manager.Tags_Get_Tag_ByTagName(Name)
        Tag.TagDescription = "second"
        ' The edit is applied by the TagID held in the fetched object.
        Dim Edited As ActionResult = Server.Manager.Tags_Edit_Tag(Tag)
        Assert.True(Edited.Status, Edited.StatusText)
        Assert.Equal("second", Server.Manager.Tags_Get_Tag_ByTagID(Tag.TagID).TagDescription)
        Assert.True(Server.Manager.Tags_Delete_ByTagId(Tag.TagID).Status)
        Assert.DoesNotContain(Server.Manager.Tags_Get_All_Tags(), Function(t) t.TagName = Name)

        Assert.True(Server.Manager.CreateIPnetRange("127.0.0.1", Name, "10.20.0.1", "10.20.0.254"))
        ' Single fails if the name matches no range or more than one; the property name
        ' Desctription is used as it stands.
        Dim Net As ReportInternIPData = Server.Manager.GetAllIPNetRanges().IPnetRanges.Single(Function(n) n.Desctription = Name)
        Net.IPnetEnd = "10.20.0.128"
        Assert.True(Server.Manager.UpdateIPNetRange(Net))
        Assert.Equal("10.20.0.128", Server.Manager.getIPNetRangeByID(Net.IPnetID).IPnetEnd)
        Assert.True(Server.Manager.DeleteIPnet(Net.IPnetID))
        Assert.DoesNotContain(Server.Manager.GetAllIPNetRanges().IPnetRanges, Function(n) n.IPnetID = Net.IPnetID)

        ' The shipped MacOUI.db: a registered prefix gives its vendor.
        Assert.Equal("Dell Inc.", Server.Manager.MAC_findMacVendorByMACPrefix("98:e7:43:12:34:56").Single().MacVendor)
        ' OID_FindEnterprisesByOID takes an enterprise number. A number with no entry gives an
        ' empty result rather than an error.
        Assert.Equal("ciscoSystems", Server.Manager.OID_FindEnterprisesByOID(9).Single().Company)
        Assert.Empty(Server.Manager.OID_FindEnterprisesByOID(99999999))
    End Sub

    <Fact>
    Public Sub AddedDevice_IsGrantedAndInDatabase_UntilDeleted()
        ' The granted list is checked in its file, so the add must also save grantedhosts.xml.
        Dim GrantedFile As String = Path.Combine(Server.Folder, "grantedhosts.xml")
        ' The fixture deletes TestDevice's database row before the server starts, so the add
        ' begins from nothing.
        Dim Result = Server.Manager.AddNewDevice(New DeviceSettings With {.IPAddress = ServerFixture.TestDevice, .HostName = "obtatests-device", .DeviceType = "STDSYSLOG"})
        Assert.True(Result.State, Result.ErrorString)
        Assert.Contains(ServerFixture.TestDevice, File.ReadAllText(GrantedFile))
        Assert.Equal(1L, Server.Sql("SELECT COUNT(*) FROM devices WHERE ipaddress = INET_ATON(@p)", ServerFixture.TestDevice))
        ' The host name given must reach the profile file profiles/<address>_devconf.xml.
        Assert.Equal("obtatests-device", ReadProfile(ServerFixture.TestDevice).HostName)

        ' With auto-discovery on, a sender not granted is added as well; its host starts with the
        ' status DeviceState.Unknown, which its profile keeps.
        Dim Config As ServerConfigurationClass = Server.Manager.getServerConfiguration()
        Dim OldAutoDiscovery As Boolean = Config.DeviceAutoDiscovery
        Config.DeviceAutoDiscovery = True
        Server.Manager.SaveServerConfiguration(Config)
        ' Deleting the profile first means its appearance below can only come from this discovery.
        File.Delete(ProfileFile(DiscoveredDevice))
        Try
            Server.SendSyslog(DiscoveredDevice, "<13>obtatests: discovered")

            ' Length > 0 keeps ReadProfile from reading a file that exists but has no content yet.
            Assert.True(ServerFixture.WaitFor(Function() File.Exists(ProfileFile(DiscoveredDevice)) AndAlso New FileInfo(ProfileFile(DiscoveredDevice)).Length > 0, 30), "profile of " & DiscoveredDevice)
            Dim Discovered As DeviceSettings = ReadProfile(DiscoveredDevice)
            ' A discovered device gets its address as host name and has saving to file and
            ' archiving turned on.
            Assert.Equal(DiscoveredDevice, Discovered.HostName)
            Assert.True(Discovered.SaveSyslogToFile AndAlso Discovered.ArchiveLogfile)
            Assert.Equal(CInt(DeviceState.Unknown), Discovered.Status)
            Assert.False(String.IsNullOrEmpty(Discovered.DeviceID))

            ' Maintenance by DeviceID finds the added device with the discovered one in the list.
            Dim DeviceID As String = Server.Manager.getDeviceSettings(ServerFixture.TestDevice).DeviceID
            ' DeviceID is read from the device added above, not from the discovered one.
            Assert.True(Server.Manager.deviceIDExist(DeviceID), "device ID found")
            Dim Entered As ActionResult = Server.Manager.Maint_DeviceEnterMaintenanceModeByDeviceID(DeviceID, "obtatests", "obtatests")
            Assert.True(Entered.Status, Entered.StatusText)
            ' The maintenance state comes back as the text TRUE in StatusText.
            Assert.Equal("TRUE", Server.Manager.Maint_isDeviceInMaintenanceModeByDeviceID(DeviceID).StatusText)
        Finally
            Config.DeviceAutoDiscovery = OldAutoDiscovery
            Server.Manager.SaveServerConfiguration(Config)
            ' Removes the discovered device even when an assertion fails.
            Server.Manager.DeleteDevice(Server.Manager.getDeviceSettings(DiscoveredDevice)?.DeviceID, DiscoveredDevice)
        End Try

        ' Deleted outside Finally so the delete itself is checked: the host must leave
        ' grantedhosts.xml and the devices table.
        Assert.True(Server.Manager.DeleteDevice(Server.Manager.getDeviceSettings(ServerFixture.TestDevice).DeviceID, ServerFixture.TestDevice))
        Assert.DoesNotContain(ServerFixture.TestDevice, File.ReadAllText(GrantedFile))
        Assert.Equal(0L, Server.Sql("SELECT COUNT(*) FROM devices WHERE ipaddress = INET_ATON(@p)", ServerFixture.TestDevice))
    End Sub

    <Fact>
    Public Sub GrantedDeviceCollection_FindsAListedHostByItsName()
        ' Built in memory only; no server call is involved.
        Dim Granted As New GrantedDeviceCollection
        Granted.Add(New GrantedDeviceClass With {.Hostname = "obtatests-device", .IPAddress = ServerFixture.TestDevice})

        ' Exist is given a host name here, not an address. A name that was not added is not found.
        Assert.True(Granted.Exist("obtatests-device"))
        Assert.False(Granted.Exist("obtatests-other"))
    End Sub

    <Fact>
    Public Sub VMHost_WhoseSnmpGivesNothing_IsRediscoveredWithItsHostNics()
        Const VMHost As String = "127.0.0.8"
        Dim ID As String = "obtatests-rediscover"
        ' Removes interfaces stored for this host by earlier runs.
        Server.Sql("DELETE FROM snmpinterfaces WHERE device = INET_ATON(@p)", VMHost)
        ' One VMware credential and one SNMP credential under fixed IDs, each deleted first so
        ' reruns can create them again.
        For Each Credential In {New DeviceCredential With {.ID = ID, .Name = ID, .CredentialType = DeviceCredentialType.VMware, .Username = "administrator@vsphere.local", .Password = "StandIn-vCenter-1", .Port = 443},
                                New DeviceCredential With {.ID = ID & "-snmp", .Name = ID, .CredentialType = DeviceCredentialType.SNMP, .CommunityRead = "public", .ProtocolVersion = 2}}
            Server.Manager.DeleteDeviceCredential(Credential.ID)
            Assert.True(Server.Manager.CreateDeviceCredential(Credential))
        Next
        Try
            ' No snmpd answers on the host's address.
            Assert.True(Server.Manager.AddNewDevice(New DeviceSettings With {.IPAddress = VMHost, .HostName = ID, .DeviceType = "VMHOST", .CredentialSNMP_ID = ID & "-snmp"}).State)
            Assert.True(Server.Manager.vm_AddvmInfrastructureConfiguration(New vmInfrastructureConfiguration With {.vmInfrastructureID = ID, .Hostname = "127.0.0.1",
                .vmCredentialID = ID, .vmInfrastructureType = vmInfrastructureType.VMwareVirtualCenter, .Enabled = True}))
            Assert.True(Server.Manager.vm_ConnectVirtualInfrastructureConnectionToVirtualInfrastructure(ID).Status)
            Assert.True(Server.Manager.vm_DiscoverVirtualResourcesFromVirtualInfrastructureConnection(ID).Status)
            ' The first discovered host is mapped to the added device, which ties the device to
            ' that host's NICs.
            Dim Host As vmInfrastructureHost = Server.Manager.vm_getInfrastructureHostsByVirtualInfrastructureID(ID).First()
            Host.DeviceID = Server.Manager.getDeviceSettings(VMHost).DeviceID
            Assert.True(Server.Manager.vm_MapInfrastructureHostToDeviceID(Host))

            ' The rediscovery runs through with the host's NICs and returns the stored list.
            Assert.NotNull(Server.Manager.SNMPReDiscoverAllInterfacesReturnList(VMHost))
        Finally
            Server.Manager.DeleteDevice(Server.Manager.getDeviceSettings(VMHost)?.DeviceID, VMHost)
            Server.Manager.vm_DeletevmInfrastructureConfiguration(ID)
            ' Clears this ID's rows from every vminfrastructure table, including those discovery
            ' wrote.
            For Each Table As String In {"configuration", "device", "deviceguestnic", "host", "datastore", "network", "snapshot"}
                Server.Sql("DELETE FROM vminfrastructure" & Table & " WHERE vminfrastructureid = @p", ID)
            Next
            ' Both credentials go last, after the device and configuration that referred to them.
            Server.Manager.DeleteDeviceCredential(ID)
            Server.Manager.DeleteDeviceCredential(ID & "-snmp")
        End Try
    End Sub

    Private Function ProfileFile(Device As String) As String
        Return Path.Combine(Server.Folder, "profiles", Device & "_devconf.xml")
    End Function

    ''' <summary>A device's profile read as the server's start reads it.</summary>
    Private Function ReadProfile(Device As String) As DeviceSettings
        ' FileShare.ReadWrite lets the read proceed while the server may still hold the file open.
        Using Reader As New FileStream(ProfileFile(Device), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Return CType(New Xml.Serialization.XmlSerializer(GetType(DeviceSettings)).Deserialize(Reader), DeviceSettings)
        End Using
    End Function

    Private Function NotGrantedHosts() As List(Of String)
        ' The list arrives as a two-dimensional array whose row 0 holds one host address per
        ' column. Nothing, or any other rank, yields an empty list.
        Dim List As Array = Server.Manager.getNotGrantedDevicesList()
        Dim Hosts As New List(Of String)
        If List IsNot Nothing AndAlso List.Rank = 2 Then
            For i As Integer = 0 To List.GetUpperBound(1)
                Hosts.Add(CStr(List.GetValue(0, i)))
            Next
        End If
        Return Hosts
    End Function

    ''' <summary>
    ''' A missing or locked file reads as an empty string instead of throwing, so callers inside
    ''' WaitFor simply try again.
    ''' </summary>
    Private Shared Function ReadShared(FileName As String) As String
        Try
            ' Sharing ReadWrite and Delete lets the read succeed while the server has the file
            ' open for writing or renaming.
            Using Reader As New StreamReader(New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
                Return Reader.ReadToEnd()
            End Using
        Catch ex As IOException
            Return ""
        End Try
    End Function
End Class
