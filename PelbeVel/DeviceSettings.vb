''' <summary>
''' The settings and running state of one device. The server keeps one per device, saves it as
''' XML to &lt;ProfilePath&gt;\&lt;IP&gt;_devconf.xml and hands copies to the remote console.
''' Credentials are stored by their ID; the Credential objects are looked up again on load.
''' </summary>
<Serializable()> Public Class DeviceSettings
    ' Identity
    Public DeviceID As String
    Public IPAddress As String
    Public HostName As String
    Public DeviceType As String
    Public DeviceGroup As Integer
    Public Description As String
    Public Note As String
    Public Location As String
    Public NetworkAgentID As String
    Public Active As Boolean
    Public State As DeviceState
    ''' <summary>
    ''' The server sets DeviceStatus and DeviceState members and plain numbers (0, 1, 3) here, so
    ''' it is a number: every one of them is saved to and read back from the device profile.
    ''' </summary>
    Public Status As Integer
    Public AgentEnabled As Boolean
    Public AgentVersion As String

    ' Inventory
    Public DeviceVendor As String
    Public DeviceModel As String
    Public SerialNumber As String
    Public SoftwareVersion As String
    Public FirmwareVersion As String
    Public HardwareVersion As String

    ' Maintenance
    Public MaintenanceScheduled As Boolean
    Public MaintenanceScheduledDate As Date
    Public MaintenanceStartDateTime As Date
    Public MaintenanceDescription As String

    ' Credentials
    Public CredentialSNMP_ID As String
    Public CredentialSNMP As DeviceCredential
    Public CredentialWMI_ID As String
    Public CredentialWMI As DeviceCredential
    Public CredentialVMware_ID As String
    Public CredentialVMware As DeviceCredential
    Public CredentialWeb_ID As String
    Public CredentialWeb As DeviceCredential
    Public CredentialRedfish_ID As String
    Public CredentialRedfish As DeviceCredential
    Public CredentialTelnetSSH_ID As String
    Public CredentialTelnetSSH As DeviceCredential

    ' SNMP
    Public SNMPReadCommunity As String
    Public SNMPWriteCommunity As String
    Public SNMPVersion As Integer
    Public SNMPMonitoringEnable As Boolean
    ''' <summary>
    ''' Minutes.
    ''' </summary>
    Public SNMPMonitorInterval As Integer
    Public SNMPDiscoveryEnable As Boolean
    ''' <summary>
    ''' Minutes; 0 means the default of 60.
    ''' </summary>
    Public SNMPDiscoveryInterval As Integer
    Public StatisticsEnableSNMP As Boolean
    ''' <summary>
    ''' Minutes; 0 means the default of 5.
    ''' </summary>
    Public SNMPStatisticsInterval As Integer
    Public SNMPLastStatisticsDatetime As String
    ''' <summary>
    ''' The interfaces statistics are collected for, as SNMP_InterfaceTraffic entries.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItem(GetType(SNMP_InterfaceTraffic))>
    Public SNMPInterfaces As ArrayList
    Public SNMPInterfacesSupport64bit As Boolean
    Public SNMP_SysObjectID As String
    Public SNMP_SysDescr As String
    Public SNMP_SysName As String
    Public SNMP_SysContact As String
    Public SNMP_Location As String
    Public SNMP_SysServices As Integer
    Public SNMP_SysUPTime As String

    ' WMI
    Public WMIEnable As Boolean
    Public WMIAgentLessEventLog As Boolean
    Public WMIUsername As String
    Public WMIPassword As String
    Public WMIDomain As String

    ' Availability
    Public AvailabilityMonitorEnable As Boolean
    Public AvailabilityType As AvailabilityMonitor
    ''' <summary>
    ''' Minutes; 0 means the default of 2.
    ''' </summary>
    Public AvailabilityMonitorInterval As Integer
    ''' <summary>
    ''' Milliseconds; 0 means the default of 5000.
    ''' </summary>
    Public AvailabilityTimeout As Integer
    Public AvailabilityRetryCount As Integer
    Public AvailabilityStartMonitorDateTime As Date
    Public AvailabilityLastMonitorDateTime As Date
    Public AvailabilityLastSuccesFullMonitorDateTime As Date
    Public AvailabilityCount As Long
    Public LostAvailabilityCount As Long
    ''' <summary>
    ''' Seconds.
    ''' </summary>
    Public AvailabilityDownTime As Long
    Public AvailabilityAvgRTT As Integer
    Public AvailablityMaxRTT As Integer
    Public AvailabilitySysUptime As Long
    Public AvailabilityToday As Double
    Public AvailabilityYesterday As Double
    Public MonitorsOk As Integer
    Public MonitorsDown As Integer
    Public MonitorsExceeded As Integer
    Public LastCPUUsedVal As Integer
    Public LastmemUsedVal As Long
    Public LastmemFreeVal As Long

    ' Syslog files
    Public SaveSyslogToFile As Boolean
    Public SaveSyslogToDB As Boolean
    Public SaveSyslogToRemoteFile As Boolean
    Public LogFileType As LogFileType
    Public LogFileFolder As String
    Public LogRemoteFileFolder As String
    Public ErrorFileFolder As String
    Public TransferFolder As String
    Public Archivefolder As String
    Public ArchiveLogfile As Boolean
    Public OverrideDefLogFileFolder As Boolean
    Public OverrideDefErrorFileFolder As Boolean
    Public OverrideDefTransferFolder As Boolean
    Public OverrideDefarchiveFolder As Boolean
    Public LogFileQueueCounts As Long
    Public LogFileQueueTimerState As Boolean
    Public TotalSyslogCounts As Long
    Public LostTCPConnections As Long
    Public LostUDPConnections As Long
    Public StatisticsEnable As Boolean
    Public StatisticsSaveSourceEventData As Boolean
    Public ForensicsSaveSourceEventData As Boolean
    Public InternalIPAddressArray As ArrayList

    ' Management access
    Public ManaulShellUsernamePassword As Boolean
    Public ConsoleUsername As String
    Public ConsolePassword As String
    Public EnablePassword As String
    Public ShellPort As Integer
    Public ShellProtocol As RemoteManagementProtocol
    Public ManualWebUsernamePassword As Boolean
    Public WebManagementEnable As Boolean
    Public WebManagementBrowser As String
    Public WebManagementURL As String
    Public WebManagementProtocol As WebProtocols
    Public WebManagementPort As Integer
    Public HttpsUsername As String
    Public HttpsPassword As String
    Public TFTPServerIP As String
End Class
