Option Strict Off

Imports System.Xml
Imports RedfishApiStandardClasses


''' <summary>
''' SNMP Interface status information
''' </summary>
''' <remarks></remarks>
<Serializable> Public Class SNMP_Interface_status
    Public Device_Id As String
    Public Device As Long
    ''' <summary>
    ''' Long here, while the other tables in this file use Integer for IfIndex. Assigning
    ''' between them narrows the value.
    ''' </summary>
    Public IfIndex As Long
    Public IfDescr As String
    Public IfType As Integer
    Public IfMTU As Integer
    ''' <summary>
    ''' Long holds the full Gauge32 range up to 4294967295, which does not fit in Integer.
    ''' </summary>
    Public IfSpeed As Long
    Public IfPhysAddress As String
    ''' <summary>
    ''' IF-MIB values are 1 up, 2 down and 3 testing.
    ''' </summary>
    Public IfAdminStatus As Integer
    ''' <summary>
    ''' IF-MIB values are 1 up, 2 down, 3 testing, 4 unknown, 5 dormant, 6 notPresent and 7
    ''' lowerLayerDown.
    ''' </summary>
    Public IfOperStatus As Integer
    ''' <summary>
    ''' Kept as text, so ordering by time needs the text parsed first.
    ''' </summary>
    Public IfLastChange As String
    Public NodeIfAlias As String
    Public NodeIfName As String
    Public InterfaceType As SNMP_InterfaceType
    Public CollectStats As Boolean
    Public Severity As Integer
    Public StatusText As String
    Public ifInbps As Long
    Public ifOutbps As Long
End Class

<Serializable> Public Class SNMP_rttMonCtrlAdminTable
    Public rttMonCtrlAdminIndex As Integer
    Public rttMonCtrlAdminOwner As String
    Public rttMonCtrlAdminTag As String
    Public rttMonCtrlAdminRttType As Integer
    Public rttMonCtrlAdminThreshold As Integer
    Public rttMonCtrlAdminFrequency As Integer
    Public rttMonCtrlAdminTimeout As Integer
    Public rttMonCtrlAdminVerifyData As Boolean
    Public rttMonCtrlAdminStatus As Integer
    Public rttMonCtrlAdminNvgen As Boolean
End Class

<Serializable> Public Class SNMP_ipnetToMediaTable
    Public ID As String
    Public IfIndex As Integer
    Public PhysAddress As String
    Public IPAddress As String
    ''' <summary>
    ''' In the IP-MIB ipNetToMediaTable, 1 is other, 2 invalid, 3 dynamic and 4 static.
    ''' </summary>
    Public NetToMediaType As Integer
End Class

<Serializable> Public Class SNMP_MacAddressTable
    Public IfIndex As Integer
    Public PhysAddress As String
    Public VlanID As Integer
    ''' <summary>
    ''' A bridge port number, not an ifIndex. dot1dBasePortIfIndex in SNMP_dot1dBasePortTable
    ''' maps one to the other.
    ''' </summary>
    Public BasePort As Integer
    ''' <summary>
    ''' The same status values as dot1dTpFdbStatus in SNMP_BridgeTable.
    ''' </summary>
    Public Status As Integer
End Class

<Serializable> Public Class SNMP_InterfaceTrunkState
    Public IfIndex As Integer
    Public TrunkState As Interface_TrunkState
End Class

<Serializable> Public Class SNMP_InterfaceAccess
    Public IfIndex As Integer
    Public VlaNId As Integer
End Class

''' <summary>
''' Groups four related objects. None of them is created here, so each field is Nothing until a
''' caller assigns it.
''' </summary>
<Serializable> Public Class SNMP_Interface_VLAN_conf
    Public IfInterface As SNMP_Interface
    Public InterfaceAccess As SNMP_InterfaceAccess
    Public InterfaceTrunkState As SNMP_InterfaceTrunkState
    ''' <summary>
    ''' A Nothing value here means no trunk VLAN data was set, not an empty VLAN list.
    ''' </summary>
    Public VLANS As SNMP_TrunkVLANS
End Class

<Serializable> Public Class SNMP_NetworkConfigurationStatus
    Public IPAddress As String
    Public Hostname As String
    Public DeviceID As String
    Public Uptime As Long
    Public UptimeString As String
    ''' <summary>
    ''' DateTime fields that are not set keep DateTime.MinValue, so that value means no time was
    ''' recorded.
    ''' </summary>
    Public LastBoot As DateTime
    Public LastRunningConfChange As DateTime
    Public LastRunningConfSaved As DateTime
    Public LastStartupConfChange As DateTime
    ''' <summary>
    ''' A separate flag from the config change times above. Keep it consistent with them when
    ''' either side is set.
    ''' </summary>
    Public RunningConfigurationSaved As Boolean
    Public Status As Boolean
    Public StatusText As String
End Class

<Serializable> Public Class SNMP_rttMonitor
    Public rttMonCtrlAdminIndex As Integer
    ''' <summary>
    ''' The same field as rttMonCtrlAdminStatus in SNMP_rttMonCtrlAdminTable, which keeps it as
    ''' Integer as well.
    ''' </summary>
    Public rttMonCtrlAdminStatus As Integer
    ''' <summary>
    ''' Typed by the IPSLA enum here, while SNMP_rttMonCtrlAdminTable keeps the same value as a
    ''' plain Integer.
    ''' </summary>
    Public rttMonCtrlAdminRttType As IPSLA_RTT_Monitor_Types
    Public rttMonCtrlAdminTag As String
    Public rttMonEchoAdminProtocol As IPSLA_RTT_Monitor_Protocols
    Public rttMonEchoAdminSourceAddress As String
    Public rttMonEchoAdminTartgetAddress As String
    ''' <summary>
    ''' Holds the target address as text beside the field above. The two are set separately, so
    ''' nothing keeps them in step.
    ''' </summary>
    Public rttMonEchoAdminTartgetAddressString As String
    Public rttMonEchoAdminTargetPort As Integer
    Public rttMonEchoAdminControlEnable As Integer
    Public rttMonEchoAdminNameServer As String
    Public rttMonEchoAdminPktDataRequestSize As Integer
    Public rttMonCtrlAdminNvgen As Boolean
    Public rttMonCtrlAdminTimeout As Integer
    Public rttMonCtrlAdminFrequency As Integer
    Public rttMonCtrlAdminThreshold As Integer
    ''' <summary>
    ''' Long, while the other schedule fields are Integer.
    ''' </summary>
    Public rttMonScheduleAdminRttStartTime As Long
    Public rttMonScheduleAdminRttLife As Integer
    Public rttMonScheduleAdminRowAgeout As Integer
End Class

<Serializable> Public Class SNMP_SystemCounterStatus
    ''' <summary>
    ''' Long, while the OID of SNMP_Walk_Data is a dotted string.
    ''' </summary>
    Public NodeOID As Long
    Public NodeDescr As String
End Class

''' <summary>
''' Object for Network Usage collection 
''' </summary>
''' <remarks></remarks>
<Serializable> Public Class SNMP_InterfaceTraffic
    Public InterfaceID As Integer 'The interfaceID from Interface Object
    ''' <summary>
    ''' The interface index, the same value as InterfaceID.
    ''' </summary>
    Public Property IfInterface As Integer
        Get
            Return InterfaceID
        End Get
        Set(value As Integer)
            InterfaceID = value
        End Set
    End Property
    Public Property ifIndex As Integer
        Get
            Return InterfaceID
        End Get
        Set(value As Integer)
            InterfaceID = value
        End Set
    End Property
    Public InterfaceName As String 'The Name of this interface
    ''' <summary>
    ''' Holds the time of the sample that the old fields belong to. It is the base that the
    ''' elapsed time for the next sample is measured from.
    ''' </summary>
    Public timelast As Long
    ''' <summary>
    ''' Marks that no earlier sample is stored yet. Until then the old values are still 0, and a
    ''' difference against them would count everything since the counter started.
    ''' </summary>
    Public RunFirstTime As Boolean 'Run this only the first time
    Public InterfaceType As SNMP_InterfaceType 'What interface type is this
    Public CollectStats As Boolean
    ''' <summary>
    ''' The fields without HC hold 32-bit Counter32 values. These roll over after 4294967295
    ''' back to 0, so a later sample smaller than the stored one means the counter has wrapped.
    ''' </summary>
    Public oldIfInOctets As Long
    Public oldIfInUcastPkts As Long
    Public oldIfInNUcastPkts As Long
    Public oldIfInDiscards As Long
    Public oldIfInErrors As Long
    Public oldIfInUnknownProtos As Long
    Public oldIfOutOctets As Long
    Public oldIfOutUcastPkts As Long
    Public oldIfOutNUcastPkts As Long
    Public oldIfOutDiscards As Long
    Public oldIfOutErrors As Long
    Public oldIfOutQlen As Long
    ''' <summary>
    ''' The HC fields hold 64-bit Counter64 values. ULong covers the full unsigned range 0 to
    ''' 18446744073709551615, which Long cannot.
    ''' </summary>
    Public oldIfHCInOctets As ULong
    Public oldIfHCInUcastPkts As ULong
    Public oldIfHCInNUcastPkts As ULong
    Public oldIfHCOutOctets As ULong
    Public oldIfHCOutUcastPkts As ULong
    Public oldIfHCOutNUcastPkts As ULong
    ''' <summary>
    ''' A change in admin or oper status between samples can be found by comparing against these
    ''' stored values.
    ''' </summary>
    Public oldifAdminStatus As Integer
    Public oldifOperStatus As Integer
    Public oldifLastChange As String
    ''' <summary>
    ''' Kept so that a change in interface speed between two samples can be seen.
    ''' </summary>
    Public oldifSpeed As Long
End Class

''' <summary>
''' Contains WMI Class information
''' </summary>
''' <remarks></remarks>
<Serializable> Public Class WMIClassInformation
    Public Name As String
    Public ClassName As String
    ''' <summary>
    ''' Not created here, so Instances is Nothing until assigned, unlike RemoteManagementAddress
    ''' in SNMP_LLDP_Interface.
    ''' </summary>
    Public Instances As List(Of String)
End Class

''' <summary>
''' Containce Performance Counter information
''' </summary>
''' <remarks></remarks>
<Serializable> Public Class WMICounterInformation
    Public Name As String
    Public DisplayName As String
    Public Description As String
End Class

<Serializable> Public Class WMI_ProcessData
    Public ProcessMonitorID As Long
    Public timelast As Long
    ''' <summary>
    ''' True until a first sample has filled OldCPUTime and timelast. Before that there is no
    ''' earlier sample to compare against.
    ''' </summary>
    Public RunFirstTime As Boolean 'Run this only the first time
    Public ProcessRunning As Boolean 'Is the process running
    Public ProcessName As String 'Name of the process
    Public ProcessID As String 'The process id.
    Public ProcesEvent As String
    ''' <summary>
    ''' Sys100NS values count 100-nanosecond units, which is 10,000,000 per second. A difference
    ''' of 50,000,000 between two samples is therefore 5 seconds.
    ''' </summary>
    Public Timestamp_Sys100NS As Double
    Public CPUTime As Double 'CPU Time of the proccess as returned from WMI
    Public TotalMemory As Long 'Total memory Available
    Public CPUPercent As Integer 'CPU Percent usage
    ''' <summary>
    ''' Holds CPUTime from the earlier sample, so it must be updated after each reading for the
    ''' next difference to cover only one interval.
    ''' </summary>
    Public OldCPUTime As Double 'Only used to contain information
    Public MemUsage As Long 'Total Used memory for the process
    Public MemUsagePercent As Integer 'Percent of total memory used by the process
    Public VirtualMemUsage As Long 'Total used virtual memory of the process
    ''' <summary>
    ''' Declared Long while MemUsagePercent is Integer, so code that moves percentages between
    ''' these fields crosses the two types.
    ''' </summary>
    Public VirtualMemUsagePercent As Long 'Total used virtual memory by process relative to memory usage
    Public PageFileUsage As Long 'Total pagefile usage
    Public PageFileUsagePercent As Long 'Total page file usage relativ to memory usage
    Public ResponseTime As Long
    Public Loss As Integer

End Class
''' <summary>
''' Class containing information about Command Line Monitor Data
''' </summary>
''' <remarks></remarks>
<Serializable> Public Class Custom_CommandLineMonitorData
    Public ProcessFilename As String
    Public ProcessArguments As String
    Public ProcessStartupPath As String
End Class

''' <summary>
''' Contains infromation about SNMP System Setting, eg. SysDescr etc.
''' </summary>
''' <remarks></remarks>
<Serializable> Public Class SNMP_SystemInfo
    Public SysObjectID As String 'Object ID
    Public SysName As String 'SysName
    Public SysLocation As String 'SysLocation
    Public SysDescription As String 'System Description
    Public SysContact As String  ' System Contact
    ''' <summary>
    ''' Kept as text rather than as a number of ticks, so it cannot be compared or added without
    ''' parsing it first.
    ''' </summary>
    Public SysUptime As String 'System Up-time
    ''' <summary>
    ''' sysServices adds 2^(L-1) for each OSI layer L the device offers. A value of 72 is 8 +
    ''' 64, so layers 4 and 7.
    ''' </summary>
    Public SysServices As Integer 'System Network Services
    Public SNMPVersion As String 'SNMP Version

End Class

<Serializable> Public Class SNMP_Walk_Data

    Public OID As String

    Public DataType As String

    ''' <summary>
    ''' Must hold a serializable type when this object is serialized, because the class is
    ''' marked Serializable.
    ''' </summary>
    Public Value As Object
    ''' <summary>
    ''' Nothing unless set. Readers must check before reading the length or indexing.
    ''' </summary>
    Public Raw() As Byte
End Class
''' <summary>
''' Special INterface for supporting our data struct in GUI
''' IBindingList not Support we we use this.
''' </summary>
''' <remarks></remarks>
<Serializable> Public Class SNMPWalkCollection
    Implements Collections.ICollection
    ''' <summary>
    ''' The only storage for the collection. It is created in New, so Count is 0 rather than
    ''' failing on a fresh instance, and it is serialized with its contents.
    ''' </summary>
    Dim SNMPWalkArray As Collections.ArrayList


    Public ReadOnly Property Item(ByVal index As Integer) As SNMP_Walk_Data
        Get
            ' Add only takes SNMP_Walk_Data, so this cast succeeds for every stored item. An
            ' index outside 0 to Count - 1 throws ArgumentOutOfRangeException from the
            ' ArrayList.
            Return CType(SNMPWalkArray(index), SNMP_Walk_Data)
        End Get
    End Property


    ''' <summary>
    ''' Must run before any other member. Every member dereferences SNMPWalkArray without a null
    ''' check.
    ''' </summary>
    Sub New()
        SNMPWalkArray = New Collections.ArrayList
    End Sub

    ''' <summary>
    ''' The destination array must have room for Count items starting at index, and its element
    ''' type must accept SNMP_Walk_Data. Otherwise the ArrayList throws and nothing is copied.
    ''' </summary>
    Public Sub CopyTo(ByVal a As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        SNMPWalkArray.CopyTo(a, index)
    End Sub

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return SNMPWalkArray.Count
        End Get
    End Property

    ''' <summary>
    ''' Locking on SyncRoot locks this collection object itself. That only guards access if
    ''' every thread that touches the collection locks the same object.
    ''' </summary>
    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return Me
        End Get
    End Property


    ''' <summary>
    ''' No member here takes a lock, so concurrent Add or Remove calls from several threads need
    ''' outside locking.
    ''' </summary>
    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property


    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' This is the ArrayList enumerator. It throws InvalidOperationException on the next
        ' step if Add or Remove runs while a For Each over the collection is still going.
        Return SNMPWalkArray.GetEnumerator


    End Function

    ''' <summary>
    ''' Returns the new Count, not the position of the new item. The item sits at the returned
    ''' value minus one; adding to an empty collection returns 1 and stores the item at index 0.
    ''' </summary>
    Public Function Add(ByVal snmpwalkdata As SNMP_Walk_Data) As Integer
        ' ArrayList accepts Nothing, so a Nothing argument is stored and later comes back from
        ' Item as Nothing.
        SNMPWalkArray.Add(snmpwalkdata)
        Return SNMPWalkArray.Count
    End Function

    ''' <summary>
    ''' RemoveAt throws for an index below zero or at or past Count. The Catch swallows that
    ''' and returns -1. So a return of 0 means the last item was removed, and -1 means that
    ''' nothing was removed at all.
    ''' </summary>
    Public Function Remove(ByVal Index As Integer) As Integer
        Try
            ' Items after Index shift down by one, so an index held from before this call
            ' points at the next item afterwards.
            SNMPWalkArray.RemoveAt(Index)
            Return SNMPWalkArray.Count

        Catch
            Return -1
        End Try

    End Function
End Class
''' <summary>
''' Contains LLDP Neighbor information. 
''' </summary>
<Serializable> Public Class SNMP_LLDP_Interface
    Public DeviceID As String

    'Index from Interface Table of local Index
    Public LocalIfIndex As Integer

    'Point to row where interface is configured
    Public RemoteLocalPortNum As Integer

    'RemotePort Description 
    Public RemotePortDescription As String
    Public RemoteChassisID As String

    ''' <summary>
    ''' Starts as an empty list, so callers can add addresses without a null check. Zero, one or
    ''' several management addresses per neighbour are all valid.
    ''' </summary>
    Public RemoteManagementAddress As New List(Of String)


    'Remote Hostname
    Public RemoteHostname As String

    'lldpRemSysName - SystemName
    Public RemoteSystem As String

    ''' <summary>
    ''' Left at DateTime.MinValue if never set.
    ''' </summary>
    Public discoverTime As DateTime
End Class
''' <summary>
''' This table contains one row per physical network connection known to this agent.The agent may wish to ensure that only one lldpRemEntry is present for each local port, by deleting any prior lldpRemEntry when inserting a new entry.
''' </summary>
<Serializable> Public Class SNMP_lldpRemTable
    'lldpRemTimeFilter
    ''' <summary>
    ''' Time mark
    ''' </summary>
    ''' <remarks></remarks>
    Public lldpRemtimeMark As Long

    ''' <summary>
    '''  Value from Interface Table of local Index
    ''' </summary>
    ''' <remarks>Point to row where interface is configured.</remarks>
    Public lldpRemLocalPortNum As Integer

    'lldpRemIndex
    ''' <summary>
    '''  This object represents an arbitrary local integer value used by this agent to identify a particular connection instance, unique only for the indicated remote system.
    ''' </summary>
    ''' <remarks>An agent is encouraged to assign monotonically increasing index values to new entries, starting with one, after each reboot.  It is considered unlikely that the lldpRemIndex will wrap between reboots.</remarks>
    Public lldpRemIndex As Integer

    'lldpRemChassisIdSubtype
    ''' <summary>
    '''  This object represents the type of encoding used to identify the chassis associated with the remote system.
    ''' </summary>
    ''' <remarks></remarks>
    Public lldpRemChassisIdSubtype As LldpChassisIdSubtype

    'lldpRemChassisId
    ''' <summary>
    '''  This object contains the string value used to identify the chassis component associated with the remote system.
    ''' </summary>
    ''' <remarks></remarks>
    Public lldpRemChassisId As String

    'lldpRemPortIdSubtype
    ''' <summary>
    '''  This object represents the type of port identifier encoding used in the associated 'lldpRemPortId' object.
    ''' </summary>
    ''' <remarks></remarks>
    Public lldpRemPortIdSubtype As LldpPortIdSubtype

    'lldpRemPortId
    ''' <summary>
    '''  This object contains the string value used to identify the port component associated with the remote system.
    ''' </summary>
    ''' <remarks></remarks>
    Public lldpRemPortId As String

    'lldpRemPortDesc
    ''' <summary>
    ''' This object contains the string value used to identify the description of the given port associated with the remote system. This object should contain the value of the remote system's 'ifDescr' object (from the Interfaces MIB).
    ''' </summary>
    ''' <remarks></remarks>
    Public lldpRemPortDesc As String

    'lldpRemSysName
    ''' <summary>
    '''  This object contains the string value used to identify the system name of the remote system.
    ''' </summary>
    ''' <remarks>This object should contain the value of the remote system's 'sysName' object (from the SNMPv2 MIB).</remarks>
    Public lldpRemSysName As String

    'lldpRemSysDesc
    ''' <summary>
    ''' This object contains the string value used to identify the system description of the remote system.
    ''' </summary>
    ''' <remarks>This object should contain the value of the remote system's 'sysDescr' object (from the SNMPv2 MIB).</remarks>
    Public lldpRemSysdesc As String

    'lldpRemSysCapSupported
    ''' <summary>
    '''  This object describes the system's capabilities that are supported.
    ''' </summary>
    ''' <remarks>The system's capabilities are defined in IEEE Std 802.1AB-2005.</remarks>
    Public lldpRemSysCapSupported As LldpSystemCapabilitiesMap

    'lldpRemSysCapEnabled
    ''' <summary>
    '''  This object describes the system's capabilities that are enabled.
    ''' </summary>
    ''' <remarks>The system's capabilities are defined in IEEE Std 802.1AB-2005</remarks>
    Public lldpRemSysCapEnabled As LldpSystemCapabilitiesMap

End Class

''' <summary>
''' Management Address MIB,This table contains management address information on the local system.
'''  As allowed by the lldpV2ManAddrLenth, an agent can send zero or more management addresses for the same system on the same interface.
''' </summary>
<Serializable> Public Class SNMP_lldpRemManAddr
    'lldpV2RemLocalPortNum
    ''' <summary>
    ''' This index value must reference the port component of the LLDP advertisements associated to the management address.
    ''' </summary>
    ''' <remarks></remarks>
    Public lldpRemLocalPortNum As Integer

    'lldpV2RemManAddrSubType
    ''' <summary>
    '''  This object contains the string value used to identify the type of encoding used to identify the lldpV2RemManAddr. This string value is used as an index value for management address MIB.
    ''' </summary>
    ''' <remarks></remarks>
    Public lldpRemManAddrSubType As Integer

    'RemManAddr
    ''' <summary>
    '''  This object contains the string value used to identify the management address component associated with the remote system that is used to get higher layer management.
    ''' </summary>
    ''' <remarks></remarks>
    Public lldpRemManAddr As String

    'lldpV2RemManAddrIfSubtype
    ''' <summary>
    '''  This object is of type LldpManAddrIfSubtype, and contains the string value used to identify the type of the interface where the system's management address is defined.
    ''' </summary>
    ''' <remarks></remarks>
    Public lldpRemManAddrIfSubtype As LldpManAddrIfSubtype

    'RemManAddrIfId
    ''' <summary>
    '''  The interface identifier encoded in the lldpV2RemManAddr if the value of lldpV2RemManAddrIfSubtype is unknown.
    ''' </summary>
    ''' <remarks></remarks>
    Public lldpRemManAddrIfId As Integer

    'lldpV2RemManAddrOID
    ''' <summary>
    '''  This object contains an object identifier that is associated with this management address.
    ''' </summary>
    ''' <remarks>The null object identifier is be used in cases where no OID is associated with the entry.</remarks>
    Public lldpRemManAddrOID As String

    'To identify IPv4 og IPv6
    Public IpVersion As Integer

    ''' <summary>
    ''' The lldpRemIndex of the remote system (lldpRemTable) this address belongs to.
    ''' </summary>
    Public lldpRemIndex As Integer

End Class

''' <summary>
''' The following objects contain information about the local system, and can be extracted from the layer 3 information.
''' </summary>
<Serializable> Public Class SNMP_lldpLocalSystemData

    'lldpLocChassisIdSubtype
    ''' <summary>
    ''' This object represents the type of encoding used to identify the chassis associated with the local system.
    ''' </summary>
    ''' <remarks></remarks>
    Public lldpLocChassisIdSubtype As LldpChassisIdSubtype

    'lldpLocChassisId
    ''' <summary>
    '''  This object contains the string value used to identify the chassis component associated with the remote system. 
    ''' </summary>
    ''' <remarks>This object should contain the value of the remote system's 'entPhysicalAlias' object (from the Entity MIB, if supported.</remarks>
    Public lldpLocChassisID As String

    'lldpLocSysName
    ''' <summary>
    ''' This object contains the string value used to identify the system name of the local system. If the local agent supports IETF RFC 3418, lldpLocSysName object should have the same value of sysName object.
    ''' </summary>
    ''' <remarks></remarks>
    Public lldpLocSysName As String

    'lldpLocSysDesc
    ''' <summary>
    ''' This object contains the string value used to identify the system description of the local system.  If the local agent supports IETF RFC 3418, lldpLocSysDesc object should have the same value of sysDescr object.
    ''' </summary>
    ''' <remarks></remarks>
    Public lldpLocSysDesc As String

    'lldpLocSysCapSupported
    ''' <summary>
    '''  This object describes the system's capabilities that are supported.
    ''' </summary>
    ''' <remarks>The system's capabilities are defined in IEEE Std 802.1AB-2005.</remarks>
    Public lldpLocSysCapSupported As Integer

    'lldpLocSysCapEnabled
    ''' <summary>
    ''' This object describes the system's capabilities that are supported. 
    ''' </summary>
    ''' <remarks>System's capabilities are defined in IEEE Std 802.1AB-2005</remarks>
    Public lldpLocSysCapEnabled As Integer

    ''' <summary>
    ''' PortInfo
    ''' </summary>
    ''' <remarks></remarks>
    Public lldpLocPortTable As String

    ''' <summary>
    ''' Management Address Info
    ''' </summary>
    ''' <remarks></remarks>
    Public lldpLocManAddrTable As String

End Class
''' <summary>
''' Contains LLDP Local Port Information (s)
''' </summary>
'''
<Serializable> Public Class SNMP_lldpLocPortTable
    ''' <summary>
    ''' This value represents a port number. A port number uniquely identifies a port contained in the chassis that is associated with the local system.
    ''' The port numbers come from Interface Index (ifIndex), 
    ''' </summary>
    ''' <remarks></remarks>
    Public lldpLocPortNum As Integer

    'lldpLocPortIdSubtype
    ''' <summary>
    '''  This object represents the type of port identifier encoding used in the associated 'lldpLocPortId' object.
    ''' </summary>
    ''' <remarks></remarks>
    Public lldpLocPortIdSubtype As LldpPortIdSubtype

    'lldpLocPortId
    ''' <summary>
    ''' This object contains the string value used to identify the port component associated with the local system.
    ''' </summary>
    ''' <remarks></remarks>
    Public lldpLocPortId As String

    'lldpLocPortDesc
    ''' <summary>
    ''' This object contains the string value used to identify the description of the local port. If the local agent supports IETF RFC 2863, lldpLocPortDesc object should have the same value of ifdescr object.
    ''' </summary>
    ''' <remarks></remarks>
    Public lldpLocPortDesc As String
End Class
''' <summary>
''' The link between bridge port numbers and ifIndex values. Forwarding table entries give
''' bridge ports, which are looked up here to find the interface.
''' </summary>
<Serializable> Public Class SNMP_dot1dBasePortTable
    ''' <summary>
    ''' The port number of the port for which this entry contains Bridge management information.
    ''' </summary>
    Public dot1dBasePort As Integer


    ''' <summary>
    ''' The value of the instance of the ifIndex object, defined in [RFC2863], for the interface corresponding to this port.
    ''' </summary>
    Public dot1dBasePortIfIndex As Integer


    ''' <summary>
    ''' The circuit which is considered to be associated with this port, when the value of the corresponding instance of dot1dBasePortType is not equal to dot1dPortTransparent.
    ''' </summary>
    ''' <remarks>A port is transparent when the port IS NOT configured in the MSTP.</remarks>
    Public dot1dBasePortCircuit As String


    ''' <summary>
    ''' The number of frames that have been received by this port from its segment but have been discarded due to delay exceeded in the Bridge.
    ''' </summary>
    Public dot1dBasePortDelayExceededDiscards As Integer


    ''' <summary>
    ''' The number of frames that have been received by this port from its segment but have been discarded due to excessive size.
    ''' </summary>
    Public dot1dBasePortMtuExceededDiscards As Integer

End Class
''' <summary>
''' Cisco Cache Interface
''' The cdp cache table 4 port information in Enterprise specific MIB:
''' </summary>
''' <remarks></remarks>
<Serializable> Public Class SNMP_cdpCacheTable

    'cdpCacheIfIndex
    ''' <summary>
    ''' Is index used in OID string, eg. cdpCacheEntry.3.1023 the reults from the SNMP string is 3.1052.1 ( not nessecary the case in other structures)
    ''' The first part of the string (3) references which CDP cache table it belongs to
    ''' The second part of the string (1023) references the ifIndex value from Interface table
    ''' This information can be cross referenced with the Interfaces Table and pull information about the interface. (not used!)
    ''' </summary>
    ''' <remarks></remarks>
    Public cdpCacheIfIndex As Integer

    ''' <summary>
    ''' The current value of index used in OID string. Not used.
    ''' </summary>
    ''' <remarks></remarks>
    Public cdpCacheDeviceIndex As Integer

    ''' <summary>
    ''' AddressType as defined in SNMPv2-TC
    ''' </summary>
    ''' <remarks></remarks>
    Public cdpCacheAddressType As Integer

    ''' <summary>
    ''' The Remote Device Management IP Address.
    ''' </summary>
    ''' <remarks></remarks>
    Public cdpCacheAddress As String


    ''' <summary>
    ''' The Remote Device IOS Version / Software details
    ''' </summary>
    ''' <remarks></remarks>
    Public cdpCacheVersion As String

    ''' <summary>
    ''' The DeviceID as known by the CDP Neighbor, (The NAme of the Switch)
    ''' </summary>
    ''' <remarks></remarks>
    Public cdpCacheDeviceID As String

    ''' <summary>
    ''' The exact call / link port of the cdp neighbor connected to this unit
    ''' </summary>
    ''' <remarks></remarks>
    Public cdpCacheDevicePort As String

    ''' <summary>
    ''' The platform type of the remote device. eg. Catalyst 3750-48PS
    ''' </summary>
    ''' <remarks></remarks>
    Public cdpCachePlatform As String


    ''' <summary>
    ''' The CDP Device Capabilities (Switch, Bridge, Router etc).
    ''' </summary>
    ''' <remarks></remarks>
    Public cdpCacheCapabilities As String


    ''' <summary>
    ''' The device VLAN Domain name
    ''' </summary>
    ''' <remarks></remarks>
    Public cdpCacheVTPMgmtDomain As String
End Class
''' <summary>
''' In the etherLikeTable we have each Bridge table. The Bridge table contains MAC Learning infomation foer the Bridge including Corresponding switch port
''' Contains Bridge table information (dot1db..Table)
''' </summary>
''' <remarks></remarks>
<Serializable> Public Class SNMP_BridgeTable
    Public ID As String
    Public dot1dTpFdbAddress As String 'Physical address
    ''' <summary>
    ''' A bridge port number like BasePort. Use the base port table to turn it into an ifIndex
    ''' before matching it against interface data.
    ''' </summary>
    Public dot1dTpFdbPort As Integer 'The Switch port where the MAC Adddress is Learned
    ''' <summary>
    ''' The values listed in the comment come from the bridge forwarding table; 3 marks an
    ''' address learned on that port.
    ''' </summary>
    Public dot1dTpFdbStatus As Integer '1 = other, 2 = Invalid, 3 = Learned, 4 = Self, 5 = Management.

End Class
'''<list type="The Base Port Table (more info to follow)">
''' '''<item> A port has to be provided by the operater to be redundant </item>
''' '''<lu> Unplugabillity on redundanst Base ports</lu>
''' '''</list>
<Serializable> Public Class SNMP_Base_PortTable
    Public BasePort As Integer
    ''' <summary>
    ''' The ifIndex of the interface behind BasePort, so it is not the same numbering as
    ''' BasePort.
    ''' </summary>
    Public BaseIfPortIndex As Integer

    Public BasePortCircuit As String

    Public BasePortDelayExceededDiscards As Integer

    Public BasePortMtuExceededDiscards As Integer
    Public VlanID As Integer

End Class

''' <summary>
''' Spanning Tree protocol. Used as information object. 
''' When extracting the SNMP information from devices., a standradized object is used to read the information. The standardized object is a SNMP_Walk_Data Object
''' </summary>
''' <remarks></remarks>
<Serializable> Public Class SNMP_Dot1dSTP
    Public ProtocolSpecification As StpProtocolSpecification


    Public STPPriority As Integer
    ''' <summary>
    ''' BRIDGE-MIB gives this as TimeTicks in hundredths of a second, so 6000 there is 60
    ''' seconds.
    ''' </summary>
    Public TimeSinceTopologyChange As Long
    Public TopChanges As Integer
    Public DesignatedRoot As String
    Public RootCost As Integer
    Public RootPort As Integer
    ''' <summary>
    ''' BRIDGE-MIB reports the STP timers in hundredths of a second, so a MaxAge of 2000 there
    ''' is 20 seconds.
    ''' </summary>
    Public MaxAge As Integer
    Public HelloTime As Integer
    Public HoldTime As Integer
    Public ForwardDely As Integer
    Public BridgeMaxAge As Integer
    Public BridgeHelloTime As Integer
    Public BridgeForwardDelay As Integer

End Class


<Serializable> Public Class SNMP_STP_PortTable


    Public Port As Integer
    Public PortPriority As Integer
    Public PortState As StpPortState
    Public PortEnable As StpPortEnable
    ''' <summary>
    ''' The 16-bit path cost, kept beside PortPathCost32. The two can differ for fast links
    ''' whose cost does not fit 16 bits.
    ''' </summary>
    Public PortPathCost As Integer
    Public PortDesignatedRoot As String
    Public PortDesignatedCost As Integer
    Public PortDesignatedBridge As String
    Public PortDesignatedPort As String
    Public PortForwardTransitions As Integer
    ''' <summary>
    ''' The 32-bit form of the path cost. It goes up to 200000000, which fits in Integer.
    ''' </summary>
    Public PortPathCost32 As Integer
End Class

''' <summary>
''' SNMP VLAN Data Struct for holding a Single VLAN Data object from a Vlan Enable device.
''' Make sure the values are the same type as the corresponding SNMP value
''' </summary>
''' <remarks></remarks>
<Serializable> Public Class SNMP_vtpVLAN

    Public VLANIndex As Integer
    Public VLANState As vtpVlanState
    Public VLANType As vtpVlanType
    Public VLANName As String
    Public VLANMTU As Integer


End Class

''' <summary>
''' None of the four arrays is created here, so each must be checked for Nothing before it is
''' indexed or its length is read.
''' </summary>
<Serializable> Public Class SNMP_TrunkVLANS


    Public VLANS() As Byte

    Public VLANS2K() As Byte

    Public VLANS3K() As Byte

    Public VLANS4K() As Byte
End Class
''' <summary>
''' Cisco Specific . Get stack information
''' </summary>
<Serializable> Public Class SNMP_CiscoStackSwitchInfo
    Public Index As Integer

    ''' <summary>
    ''' Current Switch Stack Number.
    ''' </summary>
    ''' <remarks></remarks>
    Public SwitchNumCurrent As Integer

    ''' <summary>
    ''' Switch next reload number.
    ''' </summary>
    ''' <remarks></remarks>
    Public SwitchNextReload As Integer

    ''' <summary>
    ''' Switch Stack Role. 1 = Master, 2 = Slave, 3 = Standby
    ''' </summary>
    ''' <remarks></remarks>
    Public SwitchRole As Integer

    ''' <summary>
    ''' Switch Stack Sw Priority
    ''' </summary>
    ''' <remarks></remarks>
    Public SwitchSwPriority As Integer

    ''' <summary>
    ''' Switch Stack HWPriority
    ''' </summary>
    ''' <remarks></remarks>
    Public SwitchHwPriority As Integer

    ''' <summary>
    ''' Indicates switch stack member status
    ''' </summary>
    ''' <remarks></remarks>
    Public SwitchState As Integer


    ''' <summary>
    ''' Switch MAC Address
    ''' </summary>
    ''' <remarks></remarks>
    Public SwitchMacAddress As String

    ''' <summary>
    ''' A string indicating the software image version running on the switch.
    ''' </summary>
    ''' <remarks></remarks>
    Public SwitchSoftwareImage As String

    ''' <summary>
    ''' Power Budget. We use PoE monitor class to monitor the stack PoE Value. We can also extract the individual Power Budget from here. (Must define that later)
    ''' </summary>
    ''' <remarks></remarks>
    Public SwitchPowerBudget As Long
    ''' <summary>
    ''' Power values are Long here, while the other stack fields are Integer.
    ''' </summary>
    Public SwitchPowerCommitted As Long


    Public SwitchSystemPowerPriority As Long
    Public SwitchPoeDeviceLowPriority As Long
    Public SwitchPoeDeviceHighPriority As Long

End Class


<Serializable> Public Class SNMP_CiscoStackPortInfo
    Public Index As Integer
    Public StackPortOperStatus As Integer
    Public StackPortNeighbor As String
End Class


<Serializable> Public Class SNMP_CiscoEntityPhysical
    Public DeviceID As String

    Public Index As Integer
    ''' <summary>
    '''  A unique value for each physical component contained by the entity detailed in entPhysicalIndex
    ''' </summary>
    ''' <remarks></remarks>
    Public entPhysicalIndex As Integer

    ''' <summary>
    ''' The textual description of the physical entity, eg. Interface Description
    ''' </summary>
    ''' <remarks></remarks>
    Public entPhysicalDescr As String

    ''' <summary>
    ''' In the case of Cisco Networking, It references a number
    ''' </summary>
    ''' <remarks></remarks>
    Public entPhysicalVendorType As String

    ''' <summary>
    ''' An indication of the relationship the physical entity identified by entPhysicalContainedIn
    ''' </summary>
    ''' <remarks></remarks>
    Public entPhysicalContainedIn As Integer

    ''' <summary>
    ''' An indication of the general hardware type of the physical entity.
    ''' </summary>
    ''' <remarks></remarks>
    Public entPhysicalClass As Integer

    ''' <summary>
    ''' The relative position among all physical entities sharing the same parent. 
    ''' </summary>
    ''' <remarks>If this object is not used, its value should be '-1'. In the case of Cisco Module that will the physical MOdule number on the device 1,2.3...7..9</remarks>
    Public entPhysicalParentRelPos As Integer

    ''' <summary>
    ''' The textual name of the physical entity. The value of this object should be the name of the component as assigned by the local device and should be suitable for use in commands entered at the device's `console'. 
    ''' </summary>
    ''' <remarks></remarks>
    Public entPhysicalName As String


    '' <summary>
    '''  The vendor specific hardware revision string for the physical entity. If no specific hardware revision string is assigned to the physical entity, or this information is unknown, then this object will contain a zero-length string. 
    ''' </summary>
    ''' <remarks></remarks>
    Public entPhysicalHardwareRev As String

    ''' <summary>
    '''  The vendor specific firmware revision string for the physical entity. If no specific firmware programs are assigned to a physical component, e.g. via a boot ROM, then this object will contain a zero-length string. If the device has firmware that can be assigned revision information, or there is revision information printed on the case of the equipment, then this object should be set appropriately. If no revision information is available, set this object to a zero-length string.
    ''' </summary>
    ''' <remarks></remarks>
    Public entPhysicalFirmwareRev As String

    '' <summary>
    '''  The vendor specific software revision string for the physical entity. If no specific software programs are assigned to a physical component or if they do not have separate revision information, then this object will contain a zero-length string.
    ''' </summary>
    ''' <remarks></remarks>
    Public entPhysicalSoftwareRev As String

    ''' <summary>
    ''' The vendor specific serial number string for the physical entity.
    ''' </summary>
    ''' <remarks> This vendor-specific serial number string is used (in combination with entPhysicalMfgName and entPhysicalModelName) to identify the physical entity, and is a106079 property of that entity, as assigned by the vendor.  If a serial number is unknown or non-existent, the entPhysicalSerialNum will be set to a zero-length string instead.</remarks>
    Public entPhysicalSerialNum As String

    '' <summary>
    '''  The name of the manufacturer of this physical component. This object is important in conjunction with the values of the entPhysicalModelName and entPhysicalSerialNum objects, which can be used to uniquely identify the component.
    ''' </summary>
    ''' <remarks> if the manufacturer name is unknown, then entPhysicalMfgName will contain a zero-length string.</remarks>
    Public entPhysicalMfgName As String

    '' <summary>
    ''' The name of the model of this physical component. The model name will identify the end-manufacturers' component, not the "product line" name that a vendor might use to categorize groups of models.
    ''' </summary>
    ''' <remarks>  In many cases, the model-name will be synonymous with the "part number".  If the model name is unknown, then entPhysicalModelName will contain a zero-length string.</remarks>
    Public entPhysicalModelName As String

    '' <summary>
    '''  This object is an "alias" name for the physical entity, as specified by a network manager, and provides a non-volatile handle for the physical entity. 
    ''' </summary>
    ''' <remarks>On the first instantiation of an physical entity, the value of entPhysicalAlias associated with that entity is set to a zero- length string.  However, agent may set the value to a non-zero-length string at any time based on limited, vendor-specific algorithms to derive a name, e.g., from neighboring devices.  If an agent is not configured to assign a value to this object, a management application may provide one.</remarks>
    Public entPhysicalAlias As String

    '' <summary>
    '''  This object is a user-assigned asset tracking identifier for the physical entity. In order to serve as an asset tracking identifier, this object is stored in non-volatile memory.
    ''' </summary>
    ''' <remarks>On the first instantiation of a physical entity, the value of entPhysicalAssetID associated with that entity is set to a zero-length string</remarks>
    Public entPhysicalAssetID As String

    '' <summary>
    '''  This object indicates whether or not this physical entity is considered a `field replaceable unit' by the vendor. If this object contains the value 'true(1)' then this entPhysicalEntry identifies a field replaceable unit. For all entPhysicalEntries which represent components that are permanently contained within a field replaceable unit, the value 'false(2)' should be returned for this object.
    ''' </summary>
    ''' <remarks></remarks>
    Public entPhysicalFRU As Integer
End Class
<Serializable> Public Class SNMP_CiscoCDPCacheEntry

    ''' <summary>
    ''' Index is a separate field from cdpCacheIfIndex and cdpCacheDeviceIndex.
    ''' </summary>
    Public Index As Integer
    ''' <summary>
    ''' Not really used. Presents the Interface number as returned from OID String.
    ''' Can be used for the lookup on the remote Interface. (For Later) , cdpCacheEntry.3.<ifindex>
    ''' </summary>
    ''' <remarks></remarks>
    Public cdpCacheIfIndex As Integer

    '' <summary>
    '''  This is actually a part of the OID String. cdpCacheEntry.2.<cdpCacheDeviceIndex>.<cdpCacheIfIndex> is ANOTHER IfIndex! Unknown why this is needed.
    ''' </summary>
    ''' <remarks></remarks>
    Public cdpCacheDeviceIndex As Integer

    ''' <summary>
    ''' The CDP Address Type
    ''' </summary>
    Public cdpCacheAddressType As Integer

    ''' <summary>
    ''' The CDP Management Address
    ''' </summary>
    Public cdpCacheAddress As String

    ''' <summary>
    ''' The devices software Version
    ''' </summary>
    Public cdpCacheVersion As String

    ''' <summary>
    ''' The deviceId as reported from the device CDP Tables. Switch
    ''' </summary>
    Public cdpCacheDeviceId As String

    ''' <summary>
    ''' The CDP neighbors port name
    ''' </summary>
    Public cdpCacheDevicePort As String

    ''' <summary>
    ''' The CDP Neighbor device hardware platform
    ''' </summary>
    Public cdpCachePlatform As String

    ''' <summary>
    ''' The CDP Neighbor Capability List
    ''' </summary>
    Public cdpCacheCapabilities As String

    ''' <summary>
    ''' The CDP Neigbor VTP Domain Name
    ''' </summary>
    Public cdpCacheVTPMgmtDomain As String

    ''' <summary>
    ''' The CDP Neighbor Native VLAN number
    ''' </summary>
    Public cdpCacheNativeVLAN As Integer

    ''' <summary>
    ''' The CDP Neighbor Duplex
    ''' </summary>
    Public cdpCacheDuplex As Integer

    ''' <summary>
    ''' The CDP Neighbor Applicance ID
    ''' </summary>
    Public cdpCacheApplianceID As Integer

    ''' <summary>
    ''' CDP Neighbor VLAN ID format
    ''' </summary>
    Public cdpCacheVlanID As Integer

    ''' <summary>
    ''' The PoE Power Connsumption on the CDP Neighbor in mW
    ''' </summary>
    Public cdpCachePowerConsumption As Integer

    ''' <summary>
    ''' The CDP Neighbor MTU Size
    ''' </summary>
    Public cdpCacheMTU As Integer

    ''' <summary>
    ''' The CdpNeighbor System Name
    ''' </summary>
    Public cdpCacheSysName As String

    ''' <summary>
    ''' The CDP Neighbor System Object ID
    ''' </summary>
    Public cdpCacheSysObjectID As String

    ''' <summary>
    ''' The CDP Neighbor Primary Management Address Type
    ''' </summary>
    Public cdpCachePrimaryMgmtAddrType As Integer

    ''' <summary>
    ''' The CDP Neighbor Primary Management Address
    ''' </summary>
    Public cdpCachePrimaryMgmtAddr As String

    ''' <summary>
    ''' The CDP Neighbor Secondary Management Address Type
    ''' </summary>
    Public cdpCacheSecondaryMgmtAddrType As Integer

    ''' <summary>
    ''' The CDP Neighbor Secondary Management Address
    ''' </summary>
    Public cdpCacheSecondaryMgmtAddr As String

    ''' <summary>
    ''' The CDP Neighbor Physical Location (If reported)
    ''' </summary>
    Public cdpCachePhysLocation As String

    ''' <summary>
    ''' CDP Last Change Log.
    ''' </summary>
    Public cdpCacheLastChange As Long

End Class

''' <summary>
''' Standard Class for holding and updating SNMP information
''' </summary>
''' <remarks>This is a generic SNMP Walk / Get class. Other classes can be derived from this.</remarks>
''' 
<Serializable> Public Class SNMP_Data
    ''' <summary>
    ''' The OID Value used to collect the OID data
    ''' </summary>
    Public OID As String

    ''' <summary>
    ''' SMI Datatype
    ''' </summary>
    Public DataType As String

    ''' <summary>
    ''' The SNMP Data value
    ''' </summary>
    Public Value As Object

    ''' <summary>
    ''' Monitor Status after TEST
    ''' </summary>
    Public Status As Boolean


    ''' <summary>
    ''' The Monitor Status 
    ''' </summary>
    Public MonitorStatus As Boolean

    ''' <summary>
    ''' The Default Status Text
    ''' </summary>
    Public StatusText As String

    ''' <summary>
    ''' The SNMP Response Time
    ''' </summary>
    Public ResponseTime As Integer

    ''' <summary>
    ''' The SNMP Dataloss
    ''' </summary>
    Public DataLoss As Integer


End Class

''' <summary>
''' SNMP Data with Dispose included for serialisation. Also depracated, but there for coverage for the GUI
''' </summary>
''' <remarks>Depracated. Use other classes. </remarks>
<Serializable> Public Class iSNMP_Data
    Implements IDisposable
    ''' <summary>
    ''' The OID Value used to collect the OID data
    ''' </summary>
    Public OID As String

    ''' <summary>
    ''' SMI Datatype
    ''' </summary>
    Public DataType As String

    ''' <summary>
    ''' The SNMP Data value
    ''' </summary>
    Public Value As Object

    ''' <summary>
    ''' Monitor Status after TEST
    ''' </summary>
    Public Status As Boolean

    ''' <summary>
    ''' The Monitor Status 
    ''' </summary>
    Public MonitorStatus As Boolean

    ''' <summary>
    ''' The Default Status Text
    ''' </summary>
    Public StatusText As String

    ''' <summary>
    ''' The SNMP Response Time
    ''' </summary>
    Public ResponseTime As Integer

    ''' <summary>
    ''' The SNMP Dataloss
    ''' </summary>
    Public DataLoss As Integer

    ''' <summary>
    ''' Becomes True after the first Dispose call and stays True. A second call passes the check
    ''' below and changes nothing else.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Skips the body on repeated calls, so Dispose can be called more than once without
        ' effect.
        If Not Me.disposedValue Then
            ' Only True is passed from inside this class, and no finalizer exists, so the
            ' False path is never taken here.
            If disposing Then
                ' dispose managed state (managed objects).
            End If
        End If
        ' Set outside the If, so it is also written on a repeat call. It is already True then,
        ' so the result is the same.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class


<Serializable> Public Class SNMP_IPSLAData
    Public OID As String
    ''' <summary>
    ''' Identifies the row the values below were read from.
    ''' </summary>
    Public IPSLAIndex As Integer 'The current index we load data from
    Public DataType As String 'The SMI Datatype of the SNMP Data

    ''' <summary>
    ''' Must hold a serializable type when this object is serialized.
    ''' </summary>
    Public Value As Object 'The data value
    Public Status As Boolean 'The current status after a test
    Public StatusText As String 'The current Default Status Text
    ''' <summary>
    ''' Long here, while SNMP_Data and iSNMP_Data use Integer for ResponseTime. Copying from
    ''' this type to those narrows the value.
    ''' </summary>
    Public ResponseTime As Long 'The SNMP Response tiem
    Public DataLoss As Integer 'Add DataLoss in LONG.

End Class
<Serializable> Public Class IPSEC_PeerTable
    ''' <summary>
    ''' Kept as text next to OID. The numeric Index below carries the table index as a number.
    ''' </summary>
    Public OIDIndex As String
    Public OID As String

    ''' <summary>
    ''' The Main index of the table
    ''' </summary>
    ''' <remarks></remarks>
    Public Index As Integer

    ''' <summary>
    ''' The Type and Value represents the local Id Type format
    ''' </summary>
    ''' <remarks></remarks>
    Public PeerLocalType As Integer

    ''' <summary>
    ''' Used together with TYpe , provides the Local ID
    ''' </summary>
    ''' <remarks></remarks>
    Public PeerLocalValue As String

    ''' <summary>
    ''' The Type and Value represents the romete Id Type format
    ''' </summary>
    ''' <remarks></remarks>
    Public PeerRemoteType As Integer

    ''' <summary>
    ''' Used together with TYpe , provides the remote ID
    ''' </summary>
    ''' <remarks></remarks>
    Public PeerRemoteValue As String

    ''' <summary>
    ''' Maps to ifIndex , provides the internal interfacew where the Crypto session is hosted.
    ''' </summary>
    ''' <remarks></remarks>
    Public PeerIntIndex As Integer

    ''' <summary>
    ''' The Local IP Address with relates to the Crypto Map
    ''' </summary>
    ''' <remarks></remarks>
    Public PeerLocalAddr As String

    ''' <summary>
    ''' The remote IP Address that is connected on the end of the crypto map 
    ''' </summary>
    ''' <remarks></remarks>
    Public PeerRemoteAddr As String

    ''' <summary>
    ''' Represents the time that the tunnel has been actvie or referencs that the tunnel is inactive and not being used
    ''' </summary>
    ''' <remarks></remarks>
    Public PeerActiveTime As Long

    ''' <summary>
    ''' Represent the index into the tunnel table for the active tunnel
    ''' </summary>
    ''' <remarks></remarks>
    Public PeerActiveTunnelIndex As Integer

End Class
<Serializable> Public Class IPSEC_Tunnel
    ''' <summary>
    ''' The Index of the Table
    ''' </summary>
    ''' <remarks></remarks>
    Public TunnelIndex As Integer

    ''' <summary>
    ''' The Local ID Type used . One of the types
    ''' </summary>
    ''' <remarks></remarks>
    Public TunLocalType As Integer

    ''' <summary>
    ''' The Local Value together with Local Type
    ''' </summary>
    ''' <remarks></remarks>
    Public TunLocalValue As String

    ''' <summary>
    ''' The Local IP address used in the IPSEC connection
    ''' </summary>
    ''' <remarks></remarks>
    Public TunLocalAddr As String

    ''' <summary>
    ''' The Local ID Name , as given during key exchange or IANA PIV ID
    ''' e.g client:F5_SP_Linux FQDN/IP-address/KEY_ID,
    ''' server:FQDN/FQDN/UserDefinedString....
    ''' client:FQDN/USer@FQDN/USer-enterd-name,..
    ''' </summary>
    ''' <remarks></remarks>
    Public TunLocalName As String

    ''' <summary>
    ''' The Remote ID Type used . One of the types.
    ''' </summary>
    ''' <remarks></remarks>
    Public TunRemoteType As Integer

    ''' <summary>
    ''' The remote ID Value, together with Remote Type
    ''' </summary>
    ''' <remarks></remarks>
    Public TunRemoteValue As String

    ''' <summary>
    ''' The Remote Address used within the IPSEC. For example Peer Address
    ''' </summary>
    ''' <remarks></remarks>
    Public TunRemoteAddr As String

    ''' <summary>
    ''' The remote ID Name , as given during key exchange or IANA PIV ID
    ''' </summary>
    ''' <remarks></remarks>
    Public TunRemoteName As String

    ''' <summary>
    ''' The Negotiation Mode used. Main or Aggressive 
    ''' </summary>
    ''' <remarks></remarks>
    Public TunNegoMode As Integer

    ''' <summary>
    ''' The Diffie Hellman Text Group.
    ''' </summary>
    ''' <remarks></remarks>
    Public TunDiffHellmanGrp As Integer

    ''' <summary>
    '''  The Encryption Algorithm Used.
    '''  DES, CBC / 3DES
    '''  AES128, /AES192 / Aes192
    ''' </summary>
    ''' <remarks></remarks>
    Public TunEncryptAlgo As Integer

    ''' <summary>
    ''' The Hash Algorithm Used
    ''' </summary>
    ''' <remarks></remarks>
    Public TunHashAlgo As Integer

    ''' <summary>
    ''' The Authentication Method Used
    ''' PSK, Shared Key, Preshared, DS-Signature
    ''' </summary>
    ''' <remarks></remarks>
    Public TunAuthMethod As Integer

    ''' <summary>
    ''' The Lifetime of the connection
    ''' </summary>
    ''' <remarks></remarks>
    Public TunLifeTime As Long

    ''' <summary>
    ''' The n Time of the Active Time of the session. This value is not always returned so we must calculate it
    ''' </summary>
    ''' <remarks></remarks>
    Public TunActiveTime As Long

    ''' <summary>
    ''' The SA Refresh Threshold Value
    ''' </summary>
    ''' <remarks></remarks>
    Public TunSaRefreshThreshold As Integer

    ''' <summary>
    ''' The Total Refreshes value
    ''' </summary>
    ''' <remarks></remarks>
    Public TunTotalRefreshes As Integer

    ''' <summary>
    ''' The Total IN Octets of the IPSEC Session
    ''' </summary>
    ''' <remarks></remarks>
    Public TunInOctets As Long

    ''' <summary>
    ''' The total In Packets
    ''' </summary>
    ''' <remarks></remarks>
    Public TunInPkts As Long

    ''' <summary>
    ''' The total dropped In Packets
    ''' </summary>
    ''' <remarks></remarks>
    Public TunInDropPkts As Long

    ''' <summary>
    ''' Notifications received of The Session
    ''' </summary>
    ''' <remarks></remarks>
    Public TunInNotiFys As Long

    ''' <summary>
    ''' The Total number of IN Phase 2 Exchanges
    ''' </summary>
    ''' <remarks></remarks>
    Public TunInP2Exchg As Integer

    ''' <summary>
    ''' The Total number of invalid Exchanges
    ''' </summary>
    ''' <remarks></remarks>
    Public TunInP2ExchgInvalids As Integer

    ''' <summary>
    ''' The Total number of Incoming Phase 2 Exchanges Rejected due the Reason: No Policy
    ''' </summary>
    ''' <remarks></remarks>
    Public TunInP2ExchgRejects As Integer

    ''' <summary>
    ''' The total number of SA Deletion
    ''' </summary>
    ''' <remarks></remarks>
    Public TunInP2SaDelRequests As Integer


    ''' <summary>
    ''' The total number of Octets Transfered 
    ''' </summary>
    ''' <remarks></remarks>
    Public TunOutOctets As Long

    ''' <summary>
    ''' The total number of packets Sendt.
    ''' </summary>
    ''' <remarks></remarks>
    Public TunOutPkts As Long

    ''' <summary>
    ''' The total number of Packets that was dropped
    ''' </summary>
    ''' <remarks></remarks>
    Public TunOutDropPkts As Long

    ''' <summary>
    ''' the total number of Notifications sent
    ''' </summary>
    ''' <remarks></remarks>
    Public TunOutNotiFys As Long

    ''' <summary>
    ''' The total out number of Phase 2 Exchanges
    ''' </summary>
    ''' <remarks></remarks>
    Public TunOutP2Exchg As Integer

    ''' <summary>
    ''' The total number of invalid Phase 2 Exchanges
    ''' </summary>
    ''' <remarks></remarks>
    Public TunOutP2ExchgInvalids As Integer

    ''' <summary>
    ''' The total number of Outgoing Phase 2 Exchanges Rejected due the Reason:  No Policy
    ''' </summary>
    ''' <remarks></remarks>
    Public TunOutP2ExchgRejects As Integer

    ''' <summary>
    ''' The total number of SA Deletions
    ''' </summary>
    ''' <remarks></remarks>
    Public TunOutP2SaDelRequests As Integer

    ''' <summary>
    ''' THe SA Session State Up (1), Down (2), Rekeying, Idle etc.
    ''' </summary>
    ''' <remarks></remarks>
    Public TunStatus As Integer

End Class
<Serializable> Public Class IPSEC_IkePhaseOneRemotePeer
    ''' <summary>
    ''' The Tunnel Index value
    ''' </summary>
    ''' <remarks></remarks>
    Public TunnelIndex As Integer

    ''' <summary>
    ''' The Remote peer address
    ''' </summary>
    ''' <remarks></remarks>
    Public TunRemoteAddr As String
End Class
<Serializable> Public Class secTunnelEntryPhaseOne
    ''' <summary>
    '''  The Local Address as hex value
    ''' </summary>
    ''' <remarks></remarks>
    Public HexLocalAddress As String

    ''' <summary>
    ''' The Remote Address
    ''' </summary>
    ''' <remarks></remarks>
    Public HexRemoteAddress As String

    ''' <summary>
    ''' THe Active Time of the Connection
    ''' </summary>
    ''' <remarks></remarks>
    Public ActiveTime As Long

    ''' <summary>
    ''' The Local Name under cisco IPSEC, normally an ASA NETAPP_FiREWALL/CALL_MANAGER ETC
    ''' </summary>
    ''' <remarks></remarks>
    Public LocalName As String

    ''' <summary>
    ''' THe Remote Name ofo IPSEC. NetScreen etc.
    ''' </summary>
    ''' <remarks></remarks>
    Public remoteName As String
End Class
<Serializable> Public Class secTunnelEntryPhaseTwo
    ''' <summary>
    ''' The Index
    ''' </summary>
    ''' <remarks></remarks>
    Public Index As String

    ''' <summary>
    ''' Phase 1 Tunnel Index    Like  Root.Top.Sub-Index1.SubIndex2.....
    ''' </summary>
    ''' <remarks>iE, IPSEC would have a normal Root.SubObject.SubIndex.Subindex2.Subobject (e.g.ipsecTunnelEntry.1.1.1.1) </remarks>
    Public ipsecTunIkeTunnelIndex As Integer


    ''' <summary>
    ''' Tunnel state
    ''' 1 = Active
    ''' 2 = Inactive
    ''' </summary>
    ''' <remarks></remarks>
    Public TunnelAllive As Integer

    ''' <summary>
    ''' The Address of the other IPSEC END used in this tunnel
    ''' </summary>
    ''' <remarks></remarks>
    Public ipsecLocalAddr As String

    ''' <summary>
    ''' The far End IPSEC peer Address
    ''' </summary>
    ''' <remarks></remarks>
    Public ipsecRemoteAddr As String

    ''' <summary>
    ''' KeyType used for this IPSEC Tunnel
    ''' </summary>
    ''' <remarks></remarks>
    Public ipsecTunKeyType As Integer

    ''' <summary>
    ''' The Tunnel used Tunnel or Transport Mode
    ''' </summary>
    ''' <remarks></remarks>
    Public ipsecTunEncapMode As Integer

    ''' <summary>
    ''' The Size of the Security Association before it must be recreated
    ''' </summary>
    ''' <remarks></remarks>
    Public ipsecTunLifeSize As Integer

    ''' <summary>
    ''' THe number of Seconds Until SA Refresh
    ''' </summary>
    ''' <remarks></remarks>
    Public ipsecTunLifeTime As Integer

    ''' <summary>
    ''' Security Association Active Time
    ''' </summary>
    ''' <remarks></remarks>
    Public ipsecTunActiveTime As Integer

    ''' <summary>
    ''' SA Refreshuis initated when Percent tresholds are reached
    ''' </summary>
    ''' <remarks></remarks>
    Public ipsecTunSaLifeSizeThreshold As Integer

    ''' <summary>
    ''' Percent treshhold of Time / When reached new SA will be created and used
    ''' </summary>
    ''' <remarks></remarks>
    Public ipsecTunSaLifeTimeThreshold As Integer

    ''' <summary>
    ''' Number of Refreshes
    ''' </summary>
    ''' <remarks></remarks>
    Public ipsecTunTotalRefreshes As Integer

    ''' <summary>
    ''' Number of Expired Inssances
    ''' </summary>
    ''' <remarks></remarks>
    Public ipsecTunExpiredSaInstances As Integer

    ''' <summary>
    ''' Currently in use
    ''' </summary>
    ''' <remarks></remarks>
    Public ipsecTunCurrentSaInstances As Integer

    ''' <summary>
    ''' Which Key TYpe Are Used In 
    ''' </summary>
    ''' <remarks></remarks>
    Public ipsecTunInSaDiffHellmanGrp As Integer
    ''' <summary>
    ''' The only inbound SA field here without the ipsecTun prefix. It matches
    ''' ipsecTunOutSaEncryptAlgorithm on the outbound side.
    ''' </summary>
    Public InSaEncryptAlgorithm As Integer
    Public ipsecTunInSaAhAuthAlgorithm As Integer
    Public ipsecTunInSaEspAuthAlgorithm As Integer
    Public ipsecTunInSaDecompAlgorithm As Integer
    Public ipsecTunOutSaDiffHellmanGrp As Integer
    Public ipsecTunOutSaEncryptAlgorithm As Integer
    Public ipsecTunOutSaAhAuthAlgorithm As Integer
    Public ipsecTunOutSaEspAuthAlgorithm As Integer
    Public ipsecTunOutSaCompAlgorithm As Integer
    Public ipsecTunInOctets As Long
    ''' <summary>
    ''' The HC fields carry the 64-bit form of the matching 32-bit octet counter.
    ''' </summary>
    Public ipsecTunHcInOctets As Long
    ''' <summary>
    ''' Counts how many times the 32-bit octet counter has rolled over. With 2 wraps and an
    ''' octet counter at 1000, the total is 2 × 4294967296 + 1000 = 8589935592 octets.
    ''' </summary>
    Public ipsecTunInOutWraps As Long
    Public ipsecTunInDecompOctets As Long
    Public ipsecTunHcInDecompOctets As Long
    ''' <summary>
    ''' Used the same way as the other wrap counts, for the decompressed octet counter.
    ''' </summary>
    Public ipsecTunHcInDecompOctWraps As Long
    Public ipsecTunInPkts As Long
    Public ipsecTunInDropPkts As Long
    Public ipsecTunInReplayDropPkts As Long
    Public ipsecTunInAuths As Long
    Public ipsecTunInAuthFails As Long
    Public ipsecTunInDecrypts As Long
    Public ipsecTunInDecryptsFails As Long
    Public ipsecTunOutOctets As Long
    Public ipsecTunHcOutOctets As Long
    ''' <summary>
    ''' Counts the rollovers of the 32-bit outbound octet counter. The total is the wrap count
    ''' times 4294967296 plus the current counter value.
    ''' </summary>
    Public ipsecTunOutOctsWraps As Long
    Public ipsecTunOutUncompOctets As Long
    Public ipsecTunHcOutUncompOctets As Long
    ''' <summary>
    ''' The wrap count for the uncompressed outbound octet counter, added up in the same way.
    ''' </summary>
    Public ipsecTunOutUncompOctWraps As Long
    Public ipsecTunOutPkts As Long
    Public ipsecTunOutDropPkts As Long
    Public ipsecTunOutAuths As Long
    Public ipsecTunOutAuthFails As Long
    Public ipsecTunOutEncrypts As Long
    Public ipsecTunOutEncryptFails As Long
    ''' <summary>
    ''' Long here, while TunStatus in IPSEC_Tunnel is Integer.
    ''' </summary>
    Public ipsecTunStatus As Long

End Class
<Serializable> Public Class ipsecEndPtTable
    Public EndPtIndex As Integer
    Public ipSecEndPtLocalName As String
    Public ipsecEndPtLocalType As Integer
    Public ipsecEndPtLocalAddr1 As String
    Public ipsecEndPtLocalAddr2 As String
    Public ipsecEndPtLocalProtocol As Integer
    Public ipsecEndPtLocalPort As Integer
    Public ipsecEndPtRemoteName As String
    Public ipsecEndPtRemoteType As Integer
    Public ipsecEndPtRemoteAddr1 As String
    Public ipsecEndPtRemoteAddr2 As String
    Public ipsecEndPtRemoteProtocol As Integer
    Public ipsecEndPtRemotePort As Integer

End Class
<Serializable> Public Class secTunnelErrorsPhaseOne
    Public FailReason As Integer
    Public TimeOfOccurrence As Long
    Public HexLocalAddress As String
    Public HexRemoteAddress As String

End Class
<Serializable> Public Class secTunnelErrorsPhaseTwo
    Public FailReason As Integer
    Public TimeOfOccurrence As Long
    Public HexLocalAddress As String
    Public HexRemoteAddress As String
End Class


''' <summary>
''' There is only a constructor with three parameters. A serializer that needs a parameterless
''' constructor to create instances cannot build this type, while binary serialization restores
''' the fields without calling a constructor.
''' </summary>
<Serializable>
Public Class SNMP_Data_Value

    ''' <summary>
    ''' Public as well as wrapped by the OID property, so writes through the field and through
    ''' the property change the same value.
    ''' </summary>
    Public _OID As String

    ''' <summary>
    ''' The same storage as the Datatype property. Nothing ties it to the runtime type held in
    ''' _SNMPValue.
    ''' </summary>
    Public _DataType As SNMP_DataType

    ''' <summary>
    ''' Must hold a serializable type when the object is serialized. Otherwise serialization
    ''' fails on this field.
    ''' </summary>
    Public _SNMPValue As Object


    Public Shadows Property OID() As String

        Get

            Return _OID

        End Get

        Set(ByVal value As String)

            _OID = value

        End Set

    End Property

    Public Shadows Property Datatype() As SNMP_DataType

        Get

            Return _DataType

        End Get

        Set(ByVal value As SNMP_DataType)

            _DataType = value

        End Set

    End Property
    Public Shadows Property Value() As Object

        Get

            Return _SNMPValue

        End Get

        Set(ByVal value As Object)

            ' No check is made against Datatype, so a value of any type is accepted whatever
            ' the declared SNMP type is.
            _SNMPValue = value

        End Set

    End Property

    ''' <summary>
    ''' Arguments are stored as given, with no validation. Nothing or an empty OID is kept as
    ''' is.
    ''' </summary>
    Public Sub New(ByVal OID As String, ByVal DataType As SNMP_DataType, ByVal SNMPValue As Object)

        _OID = OID
        _DataType = DataType
        _SNMPValue = SNMPValue

    End Sub

    ''' <summary>
    ''' An OID alone, as a GET request names it; the type and value come with the answer.
    ''' </summary>
    Public Sub New(ByVal OID As String)

        _OID = OID

    End Sub

End Class
''' <summary>
''' Report Tress View Object that contains a collection of report items
''' </summary>
''' <remarks></remarks>
<Serializable> Public Class ReportDataCollectionHeader
    ''' <summary>
    ''' The Tree View Heading of the Report
    ''' </summary>
    ''' <remarks></remarks>
    Public ReportCollectionName As String

    ''' <summary>
    ''' The Report Description
    ''' </summary>
    ''' <remarks></remarks>
    Public ReportCollectionDescription As String


    ''' <summary>
    ''' Reesrved for internal use 
    ''' </summary>
    ''' <remarks></remarks>
    Public ReportGuid As String

    ''' <summary>
    ''' Report Token used for Front End Interface Use only. Use in Monitor Publicator Pages  TBA (Saftey security token for reporting Just in case there is no permitted session in Reports)
    ''' </summary>
    ''' <remarks></remarks>
    Public ReportToken As String

    ''' <summary>
    '''  The ReportData Collection Information
    ''' </summary>
    ''' <remarks></remarks>
    Public ReportCollection As New ReportDataCollection

    ''' <summary>
    '''  Reserved for intrernal Use Only
    ''' </summary>
    ''' <remarks></remarks>
    '''
    Public EnableMailReport As Boolean

    ''' <summary>
    ''' Reserved for Future use.
    ''' </summary>
    ''' <remarks></remarks>
    Public MailRecepienst As New ArrayList

    ''' <summary>
    ''' Time of the Query in time.ticks
    ''' </summary>
    ''' <remarks></remarks>
    Public QueryTime As Long

    ''' <summary>
    ''' Time of Query Represented as DateTime Object
    ''' </summary>
    ''' <remarks></remarks>
    Public QuertDateTime As DateTime

    ''' <summary>
    ''' Reserved for Internal Use only
    ''' </summary>
    ''' <remarks></remarks>
    Public ScheduleReport As Boolean

    ''' <summary>
    ''' Reserved for internal use.
    ''' </summary>
    ''' <remarks></remarks>
    Public PredefinedTime As PredefinedReportTime

    ''' <summary>
    ''' Reserved for future use. When in standard mode. Attach datafile .xml to monitoring email report.
    ''' </summary>
    ''' <remarks></remarks>
    Public AttachDataFile As Boolean
End Class
''' <summary>
''' File Log Properties
''' </summary>
''' <remarks></remarks>
<Serializable> Public Class FileLogProperties
    Public Device As String 'Device ID of Collector
    ''' <summary>
    ''' Long counts and sizes are used so that large files do not overflow Integer.
    ''' </summary>
    Public EventCount As Long 'Number of Events in file
    Public FileSize As Long 'Filesize of raw file
    ''' <summary>
    ''' Left at DateTime.MinValue when no entry time was recorded.
    ''' </summary>
    Public LastWrite As DateTime 'Last Entry added to file
    Public FilePath As String 'The Path to the Log file
    Public Filename As String 'Name of the file
    ''' <summary>
    ''' An MD5 digest is 16 bytes and a SHA-256 digest 32 bytes. Both are kept as text here.
    ''' </summary>
    Public LogFileMD5 As String 'MD5 Generated FingerPrint of the raw log file
    Public LogFileSHA256 As String 'SHA 256 Generated FingerPrint of the raw log file
    ''' <summary>
    ''' The zip digests are taken over the archive, so they differ from the log file digests
    ''' even when they cover the same content.
    ''' </summary>
    Public ZipFileMD5 As String 'MD5 Generated Fingerprint of the zip file
    Public ZipFileSHA256 As String ''SHA 256 Generated FingerPrint of the zip file
    Public ArchivePath As String 'The raw Log archive path
    Public ArchiveFilename As String 'Filename of the archived Log
End Class
