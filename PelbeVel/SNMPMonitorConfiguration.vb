''' <summary>
''' One monitor of a device (SNMP, WMI, VMware, port, Redfish ...) as stored in snmpmonitors,
''' together with the values of its last poll.
''' </summary>
<Serializable()> Public Class SNMPMonitorConfiguration

    Public Enum eSNMPMonitorStatus
        Down
        Up
    End Enum

    Public MonitorID As Long
    Public Device As Long
    Public OID As String
    ''' <summary>
    ''' WMI query, or for service monitors the comma-separated list of services to exclude.
    ''' </summary>
    Public WQL As String
    Public Description As String
    Public Interval As Integer
    Public Active As Boolean
    Public Legend As String
    Public DataType As Integer
    Public MonType As MonitorType
    Public MonAgentType As MonitorAgentType

    Public EnableThreshold As Boolean
    ''' <summary>
    ''' True while the monitored value is past its threshold.
    ''' </summary>
    Public ThresholdExceeded As Boolean
    Public ThresholdValue As Double
    Public ThresholdStrValue As String
    Public ThresholdCheckType As ThresholdCheckType
    Public ThresholdAlarmCounts As Integer
    Public AlertSeverityLevel As Integer
    Public EnableClearThreshold As Boolean
    Public ClearThresholdValue As Double
    Public ClearThresholdStrValue As String
    Public ValueScale As Double
    Public ValueScaleType As ScaleType
    Public EnableNotification As Boolean
    Public NotificationListID As String

    Public Status As Integer
    Public StatusText As String
    Public LastValue As Double
    Public LastTextValue As String
    Public ResponseTime As Integer
    ''' <summary>
    ''' UTC time in seconds of the last poll.
    ''' </summary>
    Public MonitorUTCTime As Long

    ''' <summary>
    ''' False until a first counter reading is stored as the base of the next delta.
    ''' </summary>
    Public RunFirstTime As Boolean
    Public OldCounterValue As Double
    Public OldCounterStrValue As String
    Public OldTimestampValue As Long

    Public ProcessMonitorData As WMI_ProcessData
    ''' <summary>
    ''' The services of the first scan; Nothing until then.
    ''' </summary>
    Public ServicesMonitorData As List(Of WindowsServiceInfo)
    ''' <summary>
    ''' One bucket per key; callers add to it without creating it.
    ''' </summary>
    Public DataBuckets As New List(Of DataBucket)
End Class
