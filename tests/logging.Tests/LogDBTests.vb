Imports System.IO

''' <summary>LogDB against MariaDB through its MYSQL branch.</summary>
Public Class LogDBTests

    <Fact>
    Public Sub CreateDevice_IsFoundByAddress()
        Dim Db = NewLogDB()
        ' A random 10.78.x.y address keeps repeated runs against one database from finding the
        ' device already present, which would fail the first assert.
        Dim Address As String = "10.78." & New Random().Next(0, 255) & "." & New Random().Next(1, 254)
        Assert.False(Db.checkIfDeviceExist(Address))
        Assert.True(Db.CreateDevice(Guid.NewGuid.ToString, Address, "testhost", 6, DeviceState.Enabled, 0, "test device"))
        Assert.True(Db.checkIfDeviceExist(Address))
    End Sub

    <Fact>
    Public Sub QueuedEventAndAlert_ReachTheDatabase()
        Dim Db = NewLogDB()
        Dim Errors As New List(Of String)
        ' Database errors are collected and joined into the assertion message, so a failed wait
        ' shows why the write failed.
        AddHandler Db.LogDBError, Sub(SubRoutine, Message) Errors.Add(SubRoutine & ": " & Message)
        Dim Data = NewEventAlert("10.77.2.1")
        ' PutToDBQueue only enqueues, and the write thread started here does the writing, so the
        ' result is polled for rather than read at once.
        Db.StartDBWriteThread()
        Db.PutToDBQueue(Data)
        ' The alert, its mapping and the event are three statements; the event is written last.
        Assert.True(WaitFor(Function() Db.checkIfAlertExist(Data.AlertID.ToString) AndAlso Db.getEventProperties(Data.EventID.ToString).Status, 15), String.Join(Environment.NewLine, Errors))
        ' The event is read again after the wait, and exactly one row with the queued message is
        ' expected.
        Dim EventRow = Db.getEventProperties(Data.EventID.ToString)
        Assert.Equal(1, EventRow.Data.Tables(0).Rows.Count)
        Assert.Equal(Data.EventMessage, EventRow.Data.Tables(0).Rows(0)("event").ToString)
        ' A count of zero after the event is stored shows the writer drained the queue rather than
        ' leaving a copy behind.
        Assert.Equal(0, Db.DBQueueCount)
    End Sub

    <Fact>
    Public Sub QueuedEventWithoutMessage_IsMappedToItsAlert()
        Dim Db = NewLogDB()
        Dim Errors As New List(Of String)
        AddHandler Db.LogDBError, Sub(SubRoutine, Message) Errors.Add(SubRoutine & ": " & Message)
        Dim Alert = NewEventAlert("10.77.4.1")
        Dim Mapped = NewEventAlert("10.77.4.1")
        ' The second item creates no alert, only a mapping to the first item's AlertID. It is
        ' queued after the alert so the mapping refers to a row that is already written.
        Mapped.CreateAlert = False
        Mapped.CreateAlertEventMapping = True
        Mapped.AlertID = Alert.AlertID
        Mapped.EventMessage = Nothing
        Db.StartDBWriteThread()
        Db.PutToDBQueue(Alert)
        Db.PutToDBQueue(Mapped)
        Assert.True(WaitFor(Function() Db.getEventProperties(Mapped.EventID.ToString).Status, 15), String.Join(Environment.NewLine, Errors))
        ' A Nothing message must still produce an event row. Both an empty string and a database
        ' null read back as "", since DBNull.ToString returns an empty string.
        Assert.Equal("", Db.getEventProperties(Mapped.EventID.ToString).Data.Tables(0).Rows(0)("event").ToString)
    End Sub

    <Fact>
    Public Sub AlertViewSaved_IsListed()
        Dim Db = NewLogDB()
        ' A GUID in the name makes the view unique, so Contains cannot match one left over from an
        ' earlier run.
        Dim Name As String = "view " & Guid.NewGuid.ToString
        Db.SaveAlertview(Name, "select * from alerts", "test")
        Dim Views = Db.getAllAlertViews()
        Assert.NotNull(Views)
        Assert.Contains(Views, Function(View) View.Name = Name AndAlso View.AlertViewSQLString = "select * from alerts")
    End Sub

    <Fact>
    Public Sub AlertViewNotSaved_IsReported()
        ' A wrong password makes the save fail. The test then checks that the error event names
        ' the subroutine as "SaveAlertView", spelled with a capital V.
        Dim Db = NewLogDB("wrong-password")
        Dim Errors As New List(Of String)
        AddHandler Db.LogDBError, Sub(SubRoutine, Message) Errors.Add(SubRoutine)
        Db.SaveAlertview("test view", "select * from alerts")
        Assert.Contains("SaveAlertView", Errors)
    End Sub

    <Fact>
    Public Sub MonitorData_LatestValueIsReadBack()
        Dim Db = NewLogDB()
        Dim Errors As New List(Of String)
        AddHandler Db.LogDBError, Sub(SubRoutine, Message) Errors.Add(SubRoutine & ": " & Message)
        ' A random monitor ID keeps rows from earlier runs out of the latest-value lookup.
        Dim MonitorID As Integer = New Random().Next(100000, 900000)
        Assert.True(Db.SNMP_AddMonitorData(167772161, 1000, MonitorID, 12.5, "12.5", 0, 3), String.Join(Environment.NewLine, Errors))
        Assert.True(Db.SNMP_AddMonitorData(167772161, 2000, MonitorID, 42.25, "42.25", 0, 4), String.Join(Environment.NewLine, Errors))
        Dim Latest = Db.getLatestMonitorData(MonitorID)
        Assert.NotNull(Latest)
        Assert.Equal(42.25, CDbl(Latest.avgval))
        Assert.Equal(2000L, CLng(Latest.LastCheck))
    End Sub

    <Fact>
    Public Sub DatabaseDown_QueueGoesToDbtrFiles_AndIsReplayedAfterReconnect()
        Dim Folder As String = NewFolder()
        Dim Db = NewLogDB("wrong-password")
        ' The wrong password leaves the connection down before the write thread starts.
        Assert.False(Db.ConnectionStatus)
        ' The folder is set before StartDBWriteThread, so queued items that cannot reach the
        ' database go to .dbtr files there.
        Db.DBFileQueueFolder = Folder
        Db.StartDBWriteThread()
        Dim Data = NewEventAlert("10.77.3.1")
        Db.PutToDBQueue(Data)
        Assert.True(WaitFor(Function() Directory.GetFiles(Folder, "*.dbtr").Length = 1, 10))

        ' The credentials are corrected; the reconnect timer (10 s) brings the connection back,
        ' and the file-queue timer StartDBWriteThread started hands the file on to the writer.
        Db.refreshDBConnectionCredentials(DbUser, DbPassword, DbHost, DbName, DatabaseType.MYSQL)
        ' 45 s covers the 10 s reconnect timer, the file-queue timer and the write itself.
        Assert.True(WaitFor(Function() Db.checkIfAlertExist(Data.AlertID.ToString), 45))
        ' After replay the file must be removed, otherwise it would be written again.
        Assert.True(WaitFor(Function() Directory.GetFiles(Folder, "*.dbtr").Length = 0, 10))
    End Sub

    <Fact>
    Public Sub MonitorUpdate_KeepsScaleNotificationListAndLastValue()
        Dim Db = NewLogDB()
        Dim Errors As New List(Of String)
        AddHandler Db.LogDBError, Sub(SubRoutine, Message) Errors.Add(SubRoutine & ": " & Message)
        Dim Device As Long = New Random().Next(100000, 900000)
        Assert.True(Db.SNMP_AddMonitor(Device, "1.3.6.1.2.1.1.3.0", "uptime", 60, True, "ticks", 1), String.Join(Environment.NewLine, Errors))
        ' The row ID is read by device and OID, then the full monitor object is loaded through the
        ' overload that takes that ID.
        Dim ID As Integer = CInt(Db.SNMPgetMonitorByDevice(Device, "1.3.6.1.2.1.1.3.0").Data.Tables(0).Rows(0)("id"))
        Dim Monitor = Db.SNMPgetMonitorByDevice(Device, ID)
        Monitor.ValueScale = 2.5
        Monitor.ValueScaleType = ScaleType.PercentageValue
        Monitor.NotificationListID = "list-1"
        Monitor.LastValue = 12.5
        ' Fractional values under a comma-decimal culture still make valid SQL.
        Dim Culture = Threading.Thread.CurrentThread.CurrentCulture
        ' The current culture is saved first and restored in Finally, so de-DE, which formats 2.5
        ' as "2,5", applies only to the three writes.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(Db.SNMP_UpdateMonitor(Monitor), String.Join(Environment.NewLine, Errors))
            Assert.True(Db.SNMP_UpdateMonitorStatus(Monitor), String.Join(Environment.NewLine, Errors))
            Monitor.ThresholdValue = 85.5
            ' The object overload of SNMP_AddMonitor is checked for a positive return under the
            ' same comma-decimal culture.
            Assert.True(Db.SNMP_AddMonitor(Monitor) > 0, String.Join(Environment.NewLine, Errors))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try
        ' Reading back by the same ID shows whether the update kept scale, scale type,
        ' notification list and last value.
        Dim Stored = Db.SNMPgetMonitorByDevice(Device, ID)
        Assert.Equal(2.5, Stored.ValueScale)
        Assert.Equal(ScaleType.PercentageValue, Stored.ValueScaleType)
        Assert.Equal("list-1", Stored.NotificationListID)
        Assert.Equal(12.5, Stored.LastValue)
    End Sub

    <Fact>
    Public Sub MonitorsByType_ListsTheMonitorsOfEveryGivenType()
        Dim Db = NewLogDB()
        Dim Device As Long = New Random().Next(100000, 900000)
        Dim Description As String = "name " & Guid.NewGuid.ToString
        Assert.True(Db.SNMP_AddMonitor(Device, "1.3.6.1.2.1.1.5.0", Description, 60, True, "", 1))
        Dim Listed = Db.SNMPgetAllMonitorsByMonitorTypeAsList(New List(Of MonitorType) From {MonitorType.Memory, MonitorType.CPU})
        Assert.NotNull(Listed)
        ' Single requires exactly one match, and the GUID in the description keeps earlier runs'
        ' monitors from matching.
        Dim Monitor = Listed.Single(Function(m) m.Description = Description)
        Assert.Equal(Device, Monitor.Device)
        Assert.Equal("1.3.6.1.2.1.1.5.0", Monitor.OID)
    End Sub

    <Fact>
    Public Sub ServiceContractDevice_RemovedFromOneContractOnly()
        Dim Db = NewLogDB()
        Dim DeviceID As String = Guid.NewGuid.ToString
        Dim First As String = Guid.NewGuid.ToString
        Dim Second As String = Guid.NewGuid.ToString
        ' The same device is linked to two contracts, so the delete below must touch only the one
        ' it names.
        For Each Contract In {First, Second}
            Dim Link As New Asset_ServiceContract_Device With {.ServiceContractID = Contract, .deviceID = DeviceID, .SerialNumber = "SN-" & DeviceID}
            Assert.True(Db.Add_Asset_ServiceContract_Device_To_ServiceContract(Link).Status)
        Next
        Assert.True(Db.Delete_Asset_ServiceContract_Device_ByDeviceID(DeviceID, First).Status)
        ' A contract left without devices returns Nothing rather than an empty list, while the
        ' second contract still holds its single link.
        Assert.Null(Db.Get_Asset_ServiceContracts_Devices_ByServiceContractID(First))
        Assert.Equal(DeviceID, Db.Get_Asset_ServiceContracts_Devices_ByServiceContractID(Second).Single().deviceID)
    End Sub

    <Fact>
    Public Sub FeatureRole_AddedIsDeleted()
        Dim Db = NewLogDB()
        Dim Role As New Asset_SW_FeatureRole With {.DeviceID = Guid.NewGuid.ToString, .RoleName = "Web Server", .RoleID = 2}
        Assert.True(Db.Add_Asset_SW_FeatureRole(Role))
        Assert.True(Db.Delete_Asset_SW_FeatureRole(Role.DeviceID, Role.RoleName))
        ' Unlike the contract getter, the feature-role list comes back empty rather than Nothing
        ' once its only role is deleted.
        Assert.Empty(Db.Get_Asset_SW_FeatureRolesAsList(Role.DeviceID))
    End Sub

    <Fact>
    Public Sub InterfaceByDevice_ReadsTheRequestedInterfaceAndItsType()
        Dim Db = NewLogDB()
        Dim Device As Long = New Random().Next(100000, 900000)
        ' Two interfaces, 5 and 6, are stored so the lookup has to select by index instead of
        ' returning the first row.
        For Each Index In {5, 6}
            Dim Port As New SNMP_IfIndexOperationalStatus With {.NodeIndex = Index, .NodeDescr = "eth" & Index, .NodeIfName = "eth" & Index, .NodeIfAlias = "", .NodePhysAddress = "", .NodeLastChange = "0", .InterfaceType = SNMP_InterfaceType.WMIInterface}
            Assert.True(Db.SNMP_AddInterface(Device, Port))
        Next
        Dim Found = Db.SNMPgetInterfaceByDevice(Device, 6, SNMP_InterfaceType.WMIInterface)
        Assert.Equal(6, CInt(Found.IfIndex))
        Assert.Equal(SNMP_InterfaceType.WMIInterface, Found.InterfaceType)
    End Sub

    <Fact>
    Public Sub InterfacesByStatus_ListsTheDownInterfaceOfAnActiveDevice()
        Dim Db = NewLogDB()
        Dim Errors As New List(Of String)
        AddHandler Db.LogDBError, Sub(SubRoutine, Message) Errors.Add(SubRoutine & ": " & Message)
        Dim Third As Integer = New Random().Next(0, 255)
        Dim Fourth As Integer = New Random().Next(1, 254)
        ' The device key is the address 10.80.Third.Fourth as one 32-bit number. For example,
        ' Third 1 and Fourth 2 give 167772160 + 5242880 + 256 + 2 = 173015298. It matches the
        ' address created next, so the interface belongs to an enabled device.
        Dim Device As Long = 10L * 16777216 + 80L * 65536 + Third * 256 + Fourth
        Assert.True(Db.CreateDevice(Guid.NewGuid.ToString, "10.80." & Third & "." & Fourth, "testhost", 6, DeviceState.Enabled, 0, "test device"))
        Dim Port As New SNMP_IfIndexOperationalStatus
        Port.NodeIndex = 5
        Port.NodeDescr = "GigabitEthernet0/5"
        Port.NodeIfName = "Gi0/5"
        Port.NodeIfAlias = "uplink"
        Port.NodeType = 6
        Port.NodeMTU = 1500
        Port.NodeSpeed = 1000000000
        Port.NodePhysAddress = "00:11:22:33:44:55"
        Port.NodeAdminStatus = Interface_AdminStatus.up
        Port.NodeOperStatus = Interface_OperStatus.down
        Port.NodeLastChange = "0"
        Port.InterfaceType = SNMP_InterfaceType.NormalInterface
        Assert.True(Db.SNMP_AddInterface(Device, Port), String.Join(Environment.NewLine, Errors))

        ' Asks for admin up and oper down, the state given to port 5 above. The rows are matched
        ' on the "device" and "Interface ID" columns.
        Dim Result = Db.SNMPgetAllInterfacesByStatus(Interface_AdminStatus.up, Interface_OperStatus.down)
        Assert.True(Result.Data IsNot Nothing, String.Join(Environment.NewLine, Errors))
        Assert.Contains(Result.Data.Tables(0).Rows.Cast(Of System.Data.DataRow)(), Function(Row) CLng(Row("device")) = Device AndAlso CLng(Row("Interface ID")) = 5)
    End Sub

    <Fact>
    Public Sub SnapshotWithoutVmName_KeepsItsName()
        Dim Db = NewLogDB()
        Dim Errors As New List(Of String)
        AddHandler Db.LogDBError, Sub(SubRoutine, Message) Errors.Add(SubRoutine & ": " & Message)
        Dim Infrastructure As String = Guid.NewGuid.ToString
        ' The snapshot carries no VM name. After the add its own Name must be unchanged, and the
        ' existence check must report "TRUE" in StatusText.
        Dim Snapshot As New vmSnapshotInfo With {.SnapshotMoref = "snapshot-" & Guid.NewGuid.ToString, .Name = "before upgrade", .vmMoref = "vm-42", .vmUUID = Guid.NewGuid.ToString, .Createtime = DateTime.UtcNow}
        Assert.True(Db.vmAddInfrastructureSnapshot(Infrastructure, Snapshot), String.Join(Environment.NewLine, Errors))
        Assert.Equal("before upgrade", Snapshot.Name)
        Assert.Equal("TRUE", Db.vmcheckIfExistInfrastructureSnapshotByvmMorefAndvmUUID(Infrastructure, Snapshot.SnapshotMoref, Snapshot.vmUUID).StatusText)
    End Sub
End Class
