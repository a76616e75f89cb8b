Imports NSSnmpInfo
Imports PelbeVel
Imports Xunit

''' <summary>
''' SNMP_Info against the local snmpd (snmpd.conf: read community testread, write community
''' testwrite, udp 127.0.0.1:161).
''' </summary>
Public Class SnmpInfoTests

    ''' <summary>
    ''' SetsSysContact also passes ReadCommunity where the write community goes, to provoke a
    ''' refused write.
    ''' </summary>
    Private Const Agent As String = "127.0.0.1"
    Private Const ReadCommunity As String = "testread"
    Private Const WriteCommunity As String = "testwrite"

    <Fact>
    Public Sub ReadsSysDescrAndSysUpTime()
        Dim snmp As New SNMP_Info
        Dim descr As SNMP_Data = snmp.getSNMP_SysDescr(Agent, ReadCommunity, "", 2)
        ' StatusText is used as the assertion message, so a failure shows the reason the call
        ' gave.
        Assert.True(descr.Status, descr.StatusText)
        Assert.Equal("NSSnmpInfo test agent", CStr(descr.Value))

        Dim ticks As Long = snmp.get_snmpuptime(Agent, ReadCommunity, , , , 1)
        Assert.True(ticks > 0)
        Assert.Matches("^\d+ days \d\d:\d\d:\d\d$", snmp.convertSysuptimeToStr(ticks))
    End Sub

    <Fact>
    Public Sub MissingObjectGivesFailedStatusInV1AndV2c()
        Dim snmp As New SNMP_Info
        ' v1 answers noSuchName for the whole request, v2c noSuchObject for the binding
        Assert.False(snmp.getSNMP_Data(Agent, ReadCommunity, "", "1.3.6.1.2.1.1.99.0", 1).Status)
        ' Both versions must end in Status False, so callers see one outcome whichever error form
        ' the agent used.
        Assert.False(snmp.getSNMP_Data(Agent, ReadCommunity, "", "1.3.6.1.2.1.1.99.0", 2).Status)
    End Sub

    <Fact>
    Public Sub WalksTheInterfaceTable()
        Dim interfaces As List(Of SNMP_IfIndexOperationalStatus) = New SNMP_Info().getSNMP_IfIndex2(Agent, ReadCommunity, "", 2)
        Assert.NotNull(interfaces)
        ' The loopback row is found by its description.
        Dim loopback As SNMP_IfIndexOperationalStatus = interfaces.Find(Function(i) i.NodeDescr = "lo")
        Assert.NotNull(loopback)
        Assert.Equal("lo", loopback.NodeIfName)
        Assert.Equal(24, loopback.NodeType) ' softwareLoopback
        ' In IF-MIB an ifOperStatus of 1 means up.
        Assert.Equal(1, loopback.NodeOperStatus)
    End Sub

    <Fact>
    Public Sub InterfaceCountersReachTheEvent()
        Dim snmp As New SNMP_Info
        ' failed starts as True, so the test also fails if ReturnSNMPInOutAllCounters is never
        ' raised. The assertions run right after the call, which means the event is raised before
        ' it returns.
        Dim failed As Boolean = True
        Dim uptime As Long
        AddHandler snmp.ReturnSNMPInOutAllCounters,
            Sub(timecollected As Date, ipaddress As String, IfInterface As Integer, IfInOctets As Long, IfOutOctets As Long, IfInUcastPkts As Long, IfInNUcastPkts As Long, IfInDiscards As Long, IfInErrors As Long, IfInUnknownProtos As Long, IfOutUcastPkts As Long, IfOutNUcastPkts As Long, IfOutDiscards As Long, IfOutErrors As Long, IfOutQLen As Long, isFailed As Boolean, newUptime As Long, oldUptime As Long, SNMPversion As Integer, ifHCInOctets As ULong, ifHCInUcastPkts As ULong, ifHCInNucastPkts As ULong, ifHCOutOctets As ULong, ifHCOutUcastPkts As ULong, ifHCOutNucastPkts As ULong, ifAdminStatus As Integer, ifOperStatus As Integer, ifLastChange As String, StatusText As String, InterfaceType As Integer, IfSpeed As Long)
                failed = isFailed
                uptime = newUptime
            End Sub
        snmp.getSNMP_IfInterfaceHighPerfCounter(Agent, ReadCommunity, "", 1, Date.Now)
        Assert.False(failed)
        Assert.True(uptime > 0)
    End Sub

    <Fact>
    Public Sub SetsSysContact()
        Dim snmp As New SNMP_Info
        ' A fresh random contact stops a value left by an earlier run from satisfying the
        ' read-back.
        Dim contact As String = "ops-" & Guid.NewGuid().ToString("N").Substring(0, 8) & "@example.test"
        Dim result As SNMP_Data = snmp.WriteSNMPContact(Agent, ReadCommunity, WriteCommunity, contact)
        Assert.True(result.Status, result.StatusText)
        Assert.Equal(contact, CStr(snmp.getSNMP_Syscontact(Agent, ReadCommunity, "", 2).Value))

        ' the read community may not write
        Dim errors As New List(Of String)
        AddHandler snmp.ReturnError, Sub(subRoutine As String, message As String) errors.Add(message)
        ' The agent refuses the write from the read community. This gives Status False and exactly
        ' one ReturnError, and the contact keeps the value set above.
        Assert.False(snmp.WriteSNMPContact(Agent, ReadCommunity, ReadCommunity, "nobody").Status)
        Assert.Single(errors)
        Assert.Equal(contact, CStr(snmp.getSNMP_Syscontact(Agent, ReadCommunity, "", 2).Value))
    End Sub

    <Fact>
    Public Sub DiscoversHostResourcesAsMonitorsTheStorageMonitorReads()
        Dim snmp As New SNMP_Info
        Dim monitors As ArrayList = snmp.DiscoverHostResouces(Agent, ReadCommunity, 2)
        Assert.NotNull(monitors)
        ' DiscoverHostResouces returns an untyped ArrayList. Cast turns it into typed monitors and
        ' would throw on any element of another type.
        Dim list As List(Of SNMPMonitorConfiguration) = monitors.Cast(Of SNMPMonitorConfiguration).ToList
        Dim cpu As SNMPMonitorConfiguration = list.Find(Function(m) m.Description = "CPU 0")
        Assert.NotNull(cpu)
        ' The CPU monitor's OID is a fixed column prefix followed by the processor's row index.
        Assert.StartsWith("1.3.6.1.2.1.25.3.3.1.2.", cpu.OID)

        ' the root file system's monitor holds its hrStorageTable row, which the storage monitor reads
        Dim root As SNMPMonitorConfiguration = list.Find(Function(m) m.Description = "/")
        Assert.NotNull(root)
        Assert.Equal(MonitorType.Storage, root.MonType)
        ' The storage read is given the OID held by the root monitor.
        Dim used As SNMP_Data = snmp.getHostRessourcesStorageUsed(Agent, ReadCommunity, 2, root.OID)
        Assert.True(used.Status, used.StatusText)
    End Sub

    <Fact>
    Public Sub ReadsQnapFractionalProcessorAndMemoryText()
        ' snmpd.conf answers "12.7 %", "3952.4 MB" and "1024.2 MB"; the fraction is rounded, whatever the culture
        Dim snmp As New SNMP_Info
        ' 12.7 rounds to 13.
        Assert.Equal(13, snmp.getSNMPQNAPCPUUsage(Agent, ReadCommunity, "", ""))
        ' The MB text is rounded to whole MB and converted with 1024 × 1024: 3952.4 gives 3952 ×
        ' 1048576 bytes, and 1024.2 gives 1024 × 1048576 = 1073741824.
        Assert.Equal(3952L * 1024 * 1024, snmp.getSNMPQNAPMemTotal(Agent, ReadCommunity, "", ""))
        Assert.Equal(1024L * 1024 * 1024, snmp.getSNMPQNAPMemFree(Agent, ReadCommunity, "", ""))
    End Sub

    <Fact>
    Public Sub TimeoutOnClosedPortRaisesReturnError()
        Dim snmp As New SNMP_Info
        Dim errors As New List(Of String)
        AddHandler snmp.ReturnError, Sub(subRoutine As String, message As String) errors.Add(subRoutine & ": " & message)
        ' Port 9 is used instead of the snmpd port, so nothing answers and the short Timeout ends
        ' the request.
        Dim cred As New DeviceCredential With {.CommunityRead = ReadCommunity, .ProtocolVersion = 2, .Timeout = 300, .Port = 9}

        ' A timeout gives Nothing instead of a table, together with exactly one ReturnError whose
        ' message contains "timed out".
        Assert.Null(snmp.getCiscoEntityTable(Agent, cred))
        Assert.Single(errors)
        Assert.Contains("timed out", errors(0))
    End Sub

End Class
