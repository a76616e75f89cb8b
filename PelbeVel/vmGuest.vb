''' <summary>
''' Data shapes for a virtual infrastructure inventory: guests, hosts, datacenters, clusters,
''' datastores, networks, snapshots, disks and connection settings. vmGuest holds full guest detail,
''' with lists for datastores, addresses, NICs and disks that start empty, while vmGuestInfoState
''' repeats only its power, tools and capability fields. The vmInfrastructure record classes share a
''' vmInfrastructureID field with vmInfrastructureConfiguration. VMActionResult follows the
''' ActionResult shape and adds an authentication outcome.
''' </summary>
<Serializable()> Public Class vmGuest
    Public IPAddress As String
    Public vmMoref As String
    Public vmUUID As String
    Public vmInstanceUUID As String
    Public vmInfrastructureID As String
    Public vmPath As String
    Public Name As String
    Public Hostname As String
    Public ConfiguredGuestOS As String
    Public RunningGuestOS As String
    Public GuestFamily As String
    Public GuestState As String
    Public PowerState As String
    Public GuestToolState As String
    Public GuestToolsVersion As String
    Public GuestVersion As String
    Public vmHostUUID As String
    Public vmSnapshot As Boolean
    Public GuestHWVersion As Integer
    ''' <summary>
    ''' These four lists start empty, so callers can add to them without creating them first.
    ''' </summary>
    Public Datastore As New List(Of vmDatastore)
    Public IPAddresses As New List(Of String)
    Public MACAddresses As New List(Of String)
    Public Nics As New List(Of vmGuestNic)
    Public canPowerOn As Boolean
    Public canPowerOff As Boolean
    Public canRestart As Boolean
    Public canShutdown As Boolean
    Public canSuspend As Boolean
    Public canStandby As Boolean

    Public LastPoweredOn As System.DateTime

    Public NumCPU As Integer
    Public MemoryMB As Integer

    Public Disks As New List(Of vmVirtualDisk)

End Class

''' <summary>
''' Same power, tools, version, snapshot and capability fields as vmGuest, without any identity,
''' network or disk data.
''' </summary>
<Serializable()> Public Class vmGuestInfoState
    Public PowerState As String
    Public GuestState As String
    Public GuestToolState As String
    Public GuestToolsVersion As String
    Public GuestVersion As String
    Public GuestHWVersion As Integer
    Public vmSnapShot As Boolean
    Public canPowerOn As Boolean
    Public canPowerOff As Boolean
    Public canRestart As Boolean
    Public canShutdown As Boolean
    Public canSuspend As Boolean
    Public canStandby As Boolean
End Class

''' <summary>
''' One network adapter; vmInfrastructureID and vmInstanceUUID match the same fields on vmGuest.
''' </summary>
<Serializable()> Public Class vmGuestNic
    Public ID As Integer
    Public vmInfrastructureID As String
    Public vmInstanceUUID As String
    Public Name As String
    Public Connected As Boolean
    Public IPAddress As String
    Public IPv6Address As String
    Public MacAddress As String
    Public NetworkName As String
    Public NICType As String
    Public SwitchPort As Integer
End Class

''' <summary>
''' A network's name, switch type and VLAN number within an infrastructure.
''' </summary>
<Serializable()> Public Class vmNetwork
    Public vmInfrastructureID As String
    Public vmMoref As String
    Public NetworkName As String
    Public SwitchType As String
    Public VLAN As Integer
End Class

''' <summary>
''' A host with product and CPU details, and its datastores in a list that starts empty.
''' </summary>
<Serializable()> Public Class vmHost
    Public IPAddress As String
    Public vmMoref As String
    Public vmUUID As String
    Public vmInstanceUUID As String
    Public vmInfrastructureID As String
    Public Name As String
    Public Hostname As String
    Public vmHostRuntimeState As String
    Public vmHostState As String
    Public Datastore As New List(Of vmDatastore)
    Public ProductVersion As String
    Public ProductBuild As String
    Public ProductName As String
    Public CPUCount As Integer
    Public CPUCores As Integer
    Public CPUMhz As Integer
End Class
''' <summary>
''' A datacenter, whose folder references are held as strings rather than objects.
''' </summary>
<Serializable()> Public Class vmDatacenter
    Public vmUUID As String
    Public vmMoref As String
    Public Name As String
    Public HostFolder As String
    Public VMFolder As String
    Public NetworkFolder As String
    Public ClusterFolder As String
    Public vmInfrastructureID As String
End Class

''' <summary>
''' Cluster capacity as paired Total and Effective CPU and memory numbers, held as Long values.
''' </summary>
<Serializable()> Public Class vmCluster
    Public ClusterID As String
    Public vmMoRef As String
    Public DatacenterMoRef As String
    Public ParentHostFolder As String
    Public Name As String
    Public TotalCPU As Long
    Public TotalMemory As Long
    Public EffectiveCPU As Long
    Public EffectiveMemory As Long
    Public EffectiveHosts As Integer
    Public vmInfrastructureID As String
End Class

''' <summary>
''' Capacity is held in three separate Long fields; nothing here derives one from the others, so
''' each must be filled.
''' </summary>
<Serializable()> Public Class vmDatastore
    Public Name As String
    Public vmID As String
    Public TotalStorage As Long
    Public UsedStorage As Long
    Public FreeStorage As Long
    Public DatastoreType As String
    Public DatastoreURL As String
    Public Accessable As Boolean
    Public vmInfrastructureID As String
End Class

''' <summary>
''' Snapshots form a tree: ChildSnapshots holds nested entries, and ParrentSnapshotMoref points back
''' up by moref.
''' </summary>
<Serializable()> Public Class vmSnapshotInfo
    Public SnapshotMoref As String
    Public Name As String
    Public Description As String
    Public Createtime As Date
    Public vmMoref As String
    Public vmUUID As String
    Public vmName As String
    Public State As String
    Public Id As Integer
    Public Size As Long
    ''' <summary>
    ''' Not created here, so it is Nothing until assigned.
    ''' </summary>
    Public ChildSnapshots As List(Of vmSnapshotInfo)
    Public ParrentSnapshotMoref As String
    Public vmInfrastructureID As String
End Class

''' <summary>
''' A virtual disk, tied to its datastore through DatastoreUUID and DatastorePath.
''' </summary>
<Serializable()> Public Class vmVirtualDisk
    Public Index As Integer
    Public deviceID As String
    Public Name As String
    Public Description As String
    Public Type As String
    Public Size As Long
    Public DatastoreUUID As String
    Public DatastorePath As String
    Public Status As Integer
    Public StatusString As String
End Class

''' <summary>
''' Pairs a configuration with a Boolean connection state for the same vmInfrastructureID.
''' </summary>
<Serializable()> Public Class vmInfrastructureConnectionInfo
    Public vmInfrastructureID As String
    Public Configuration As vmInfrastructureConfiguration
    Public ConnectionState As Boolean

End Class

<Serializable()> Public Class vmInfrastructureConfiguration
    Public vmInfrastructureID As String
    Public Description As String
    Public Hostname As String
    Public vmCredentialID As String
    ''' <summary>
    ''' The field shares its name with its type vmInfrastructureType, which Visual Basic allows.
    ''' </summary>
    Public vmInfrastructureType As vmInfrastructureType
    Public Enabled As Boolean
End Class

''' <summary>
''' A flat guest record for one infrastructure, with a MarkedForDelete flag, and with
''' GuestToolsState as an Integer rather than the string used in vmGuest.
''' </summary>
<Serializable()> Public Class vmInfrastructureDevice
    Public DeviceID As String
    Public vmInfrastructureID As String
    Public vmInstanceUUID As String
    Public DeviceCredentialID As String
    Public Name As String
    Public Hostname As String
    ''' <summary>
    ''' Starts as an empty list.
    ''' </summary>
    Public IPAddresses As New List(Of String)
    Public PowerState As String
    Public GuestState As String
    Public GuestToolsState As Integer
    Public GuestToolsVersion As String
    Public GuestSnapshots As Boolean
    Public ConfiguredOS As String
    Public RunningOS As String
    Public vmPath As String
    Public GuestHWVersion As Integer
    Public MarkedForDelete As Boolean
    Public NumCPU As Integer
    Public MemoryMB As Integer
End Class

''' <summary>
''' A flat host record for one infrastructure, with power state, product and CPU details.
''' </summary>
<Serializable()> Public Class vmInfrastructureHost
    Public DeviceID As String
    Public vmInfrastructureID As String
    Public vmInstanceUUID As String
    Public Hostname As String
    Public IPAddress As String
    Public PowerState As String
    Public HostState As String
    Public HostVersion As String
    Public ProductVersion As String
    Public ProductBuild As String
    Public ProductName As String
    Public CPUCount As Integer
    Public CPUCores As Integer
    Public CPUMhz As Integer
End Class

''' <summary>
''' One hardware sensor reading, kept as text with its unit, so numeric use needs parsing.
''' </summary>
<Serializable()> Public Class vmHostHardwareHealthSensor
    Public Name As String
    Public Category As String
    Public CurrentReading As String
    Public BaseUnit As String
    Public State As String
End Class

''' <summary>
''' A datastore record for one infrastructure, with vmMoref and a Version number in place of
''' vmDatastore's vmID.
''' </summary>
<Serializable()> Public Class vmInfrastructureDatastore
    Public vmInfrastructureID As String
    Public vmMoref As String
    Public Name As String
    Public TotalStorage As Long
    Public UsedStorage As Long
    Public FreeStorage As Long
    Public DatastoreType As String
    Public Version As Integer
    Public DatastoreURL As String
    Public Accessable As Boolean
End Class

''' <summary>
''' A flat snapshot record that links to its parent by ParrentSnapshotMoref instead of holding its
''' children.
''' </summary>
<Serializable()> Public Class vmInfrastructureSnapshot
    Public vmInfrastructureID As String
    Public SnapshotMoref As String
    Public Name As String
    Public Description As String
    Public Createtime As Date
    Public vmMoref As String
    Public vmUUID As String
    Public vmInstanceUUID As String
    Public ParrentSnapshotMoref As String
End Class

''' <summary>
''' The first three fields match ActionResult, and DataString starts as an empty list.
''' </summary>
<Serializable()> Public Class VMActionResult
    Public Status As Boolean
    Public StatusText As String
    Public DataString As New List(Of String)
    Public AuthenticationStatus As Boolean
    Public AuthenticationStatusText As String
End Class
