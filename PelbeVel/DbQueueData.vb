''' <summary>
''' One write job for the database queue: the Create... flags say which writes LogDB makes from
''' the other fields. Also kept as an XML .dbtr file while the database is unreachable.
''' </summary>
<Serializable()> Public Class DbQueueData
    ''' <summary>
    ''' Each flag is its own Boolean and starts False in a new instance, so one job can ask for
    ''' several writes at once, and a job with no flag set asks for none.
    ''' </summary>
    Public CreateEvent As Boolean
    Public CreateAlert As Boolean
    Public CreateUpdateAlert As Boolean
    Public CreateAlertEventMapping As Boolean
    Public CreateSrcDstStatistics As Boolean
    Public CreateSrcDstForensics As Boolean
    Public CreateIPSecurityEvent As Boolean
    Public CreateIPfromDNSCache As Boolean
    Public UpdateIPfromDNSCache As Boolean
    Public CreateSNMPStatistics As Boolean
    Public CreateServerStatistics As Boolean
    Public CreateAvailability As Boolean

    'Event
    Public EventID As String
    Public EventChildID As Long
    Public UTCTime As Long
    Public Device As String
    Public DeviceType As String
    Public EventTag As String
    Public EventMessage As String
    Public EventCount As Integer
    Public Severity As Integer
    Public Facility As Integer
    'Windows event log
    Public LogSource As String
    Public EventSource As String
    Public EventCategory As String
    Public EventCode As String
    Public EventUser As String

    'Alert
    Public AlertID As String
    Public Alerdescription As String
    Public AlertSeverity As Integer
    Public AlertResolution As Integer
    Public AlertCount As Integer
    Public AlertTimeCreatedUtcTime As Long
    Public TimeFirstEventUtcTime As Long
    Public TimeLastEventUtcTime As Long

    'Source/destination statistics
    Public SrcDstID As String
    Public StatSrcIP As String
    Public StatsrcPort As Integer
    Public StatDstIP As String
    Public StatDstPort As Integer
    Public StatGblIP As String
    Public StatGblPort As Integer
    Public StatProtocol As String
    Public StatUser As String
    Public StatReason As String
    Public StatStartTime As Long
    Public StatTimeSec As Long
    Public StatSendBytes As Long
    Public StatRecvBytes As Long
    ''' <summary>
    ''' StatTotalBytes is a separate field, not computed from StatSendBytes and StatRecvBytes, so
    ''' whoever fills the job must set it; nothing in this class keeps it equal to their sum.
    ''' </summary>
    Public StatTotalBytes As Long
    'Source/destination forensics
    Public srcIP As String
    Public srcPort As Integer
    Public DstIP As String
    Public DstPort As Integer
    Public Protocol As String
    Public Ack As String
    Public Site As String
    Public SiteType As String
    Public ThreatLevel As String
    Public Category As String
    Public IPSecurityEventSrcIP As Boolean
    Public IPSecurityEventDstIP As Boolean

    'DNS cache
    Public DNSCacheIPAddress As Long
    Public DNSNames As String
    Public DNSCacheMacAddress As String
    Public DNSCacheInitTime As Long

    'Interface traffic
    Public SNMPDevice As Long
    Public SNMPTimeCollected As Long
    Public SNMPInterfaceID As Integer
    Public SNMPInterfaceType As Integer
    ''' <summary>
    ''' The octet and packet counters are ULong, which holds values up to 2^64−1, so a full 64-bit
    ''' counter reading fits without going negative. Discards, errors and queue length stay signed
    ''' Long.
    ''' </summary>
    Public SNMPIfInbps As ULong
    Public SNMPIfInBytes As ULong
    Public SNMPIfOutbps As ULong
    Public SNMPIfOutBytes As ULong
    Public SNMPIfInUcastPkts As ULong
    Public SNMPIfInNUcastPkts As ULong
    Public SNMPIfInDiscards As Long
    Public SNMPIfInErrors As Long
    Public SNMPIfInUnknownProtos As Long
    Public SNMPIfOutUcastPkts As ULong
    Public SNMPIfOutNUcastPkts As ULong
    Public SNMPIfOutDiscards As Long
    Public SNMPIfOutErrors As Long
    Public SNMPIfOutQlen As Long
    Public SNMPIfLoss As Integer

    'Server statistics
    Public ServerID As String
    Public ServerTimeCollected As Long
    Public ServerStatType As ServerStatisticsType
    Public Serverdata As Long

    'Availability
    Public DevState As DeviceState
    Public AvailMin As Integer
    Public AvailAvg As Integer
    Public AvailMax As Integer
    Public AvailPacketLoss As Integer
    ''' <summary>
    ''' This percentage is an Integer, while AvailabilityByDevice keeps a Double. A Double assigned
    ''' here is rounded to the nearest whole number, with ties going to the even one, so 99.6 is
    ''' stored as 100.
    ''' </summary>
    Public AvailabilityPercent As Integer
End Class
