''' <summary>
''' One row of the interface table (IF-MIB ifEntry and ifXEntry counters), or a WMI network
''' adapter.
''' </summary>
<Serializable> Public Class SNMP_IfIndexOperationalStatus
    Public InterfaceType As SNMP_InterfaceType
    ''' <summary>
    ''' ifIndex (1.3.6.1.2.1.2.2.1.1).
    ''' </summary>
    Public NodeIndex As Long
    Public NodeDescr As String
    Public NodeIfName As String
    Public NodeIfAlias As String
    Public NodeType As Integer
    Public NodeMTU As Integer
    ''' <summary>
    ''' IF-MIB ifSpeed is a Gauge32 in bits per second, so it cannot exceed 4,294,967,295 for faster
    ''' links.
    ''' </summary>
    Public NodeSpeed As Long
    Public NodePhysAddress As String
    ''' <summary>
    ''' IF-MIB status codes are 1 up, 2 down and 3 testing; the operational status adds values such
    ''' as 5 dormant and 7 lowerLayerDown.
    ''' </summary>
    Public NodeAdminStatus As Integer
    Public NodeOperStatus As Integer
    Public NodeLastChange As String
    Public NodeIfSpecific As String
    Public NodeIfInOctets As Long
    Public NodeIfInUcastPkts As Long
    Public NodeIfInNUcastPkts As Long
    Public NodeIfInDiscards As Long
    Public NodeIfInErrors As Long
    Public NodeIfInUnknownProtos As Long
    Public NodeIfOutOctets As Long
    Public NodeIfOutUcastPkts As Long
    Public NodeIfOutNUcastPkts As Long
    Public NodeIfOutDiscards As Long
    Public NodeIfOutErrors As Long
    Public NodeIfOutQlen As Long
    ''' <summary>
    ''' The HC counters are 64-bit (Counter64) and can exceed Long.MaxValue, hence ULong, while the
    ''' 32-bit counters above fit in Long.
    ''' </summary>
    Public NodeIfHCInOctets As ULong
    Public NodeIfHCInUcastPkts As ULong
    Public NodeIfHCInNUcastPkts As ULong
    Public NodeIfHCOutOctets As ULong
    Public NodeIfHCOutUcastPkts As ULong
    Public NodeIfHCOutNUcastPkts As ULong

    ''' <summary>
    ''' The same index as NodeIndex.
    ''' </summary>
    Public Property IfIndex As Long
        Get
            ' Reads and writes NodeIndex itself, so both names always show the same value.
            Return NodeIndex
        End Get
        Set(ByVal value As Long)
            NodeIndex = value
        End Set
    End Property
End Class
