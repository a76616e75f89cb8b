''' <summary>
''' Describes one host found by a network scan, and the settings that drive such a scan.
''' DiscoveredDevice holds reachability, DNS, MAC, SNMP, WMI, Redfish and virtual machine details,
''' plus the IDs of credentials. DiscoverySettings picks which probes run, their timeouts, the IP
''' range as Long numbers and the credentials to try, and it gets a fresh ID on creation.
''' </summary>
<Serializable()> Public Class DiscoveredDevice

    Public Active As Boolean
    ''' <summary>
    ''' The address is held as a Long number rather than as dotted text.
    ''' </summary>
    Public IPAddress As Long
    Public DNSName As String
    ''' <summary>
    ''' Starts as an empty untyped list, so each alias reads back as Object.
    ''' </summary>
    Public DNSAlias As New ArrayList
    Public MacAddress As String
    Public MacVendor As String
    Public NetworkAgentID As String
    Public VirtualInfrastructureID As String
    Public InstanceUUID As String
    Public GuestState As String
    Public GuestToolState As String
    Public RTT As Long

    Public SNMPSupport As Boolean
    Public SNMPCommunity As String

    ''' <summary>
    ''' These fields hold credential ID strings, whereas DiscoverySettings.Credentials holds
    ''' DeviceCredential objects.
    ''' </summary>
    Public CredentialWMI_ID As String
    Public CredentialSNMP_ID As String
    Public CredentialVMware_ID As String
    Public CredentialTelnetSSH_ID As String
    Public CredentialWeb_ID As String
    Public CredentialRedfish_ID As String

    Public SNMP_OID As String
    Public SNMP_SystemDescription As String
    Public SNMP_SystemName As String
    Public SNMP_SystemLocation As String
    Public SNMP_SystemContact As String
    Public DeviceType As String
    Public WMISupport As Boolean
    Public WMIOperatingSystem As String
    Public WMIUsername As String
    Public WMIPassword As String
    Public WMIDomain As String

    Public RedfishSupport As Boolean
    Public RedfishProduct As String
    Public RedfishVendor As String
    Public RedfishVersion As String
End Class

<Serializable()> Public Class DiscoverySettings
    Private _ID As String
    Public Descriptions As String
    Public NetworkAgentID As String
    ''' <summary>
    ''' Starts as an empty list, so credentials can be added without creating it first.
    ''' </summary>
    Public Credentials As New List(Of DeviceCredential)
    Public useArp As Boolean
    Public useSNMP As Boolean
    Public useWMI As Boolean
    Public useIcmp As Boolean
    Public useRedfish As Boolean
    Public SNMPTimeout As Integer

    Public WMITimeout As Integer

    Public ICMPTimeout As Integer


    Public StartIP As Long
    Public EndIP As Long
    Public LatestScanTime As DateTime
    Public Property ID() As String
        Get
            Return _ID
        End Get
        Set(ByVal Value As String)
            _ID = Value
        End Set
    End Property

    ''' <summary>
    ''' Each new instance gets a fresh GUID string as its ID, and the ID setter can replace it with
    ''' a stored value.
    ''' </summary>
    Public Sub New()
        _ID = Guid.NewGuid.ToString
    End Sub

End Class
