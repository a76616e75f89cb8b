''' <summary>
''' The server's own settings, read from and written to ServerConfiguration.cfg as XML. Empty or
''' zero values are filled with defaults by the server at start.
''' </summary>
<Serializable()> Public Class ServerConfigurationClass
    Public ServerID As String
    Public RegistrationNr As String

    ' Database
    Public DSN_Name As String
    Public DSN_Username As String
    Public DSN_Password As String
    Public DSN_DatabaseName As String
    ''' <summary>
    ''' Written to the XML file by member name; text that names no DatabaseType member makes
    ''' deserialization fail.
    ''' </summary>
    Public DSN_DatabaseType As DatabaseType
    Public DSN_CommandTimeout As Integer
    Public DSN_ConnectionTimeout As Integer
    Public DatabaseTimerInterval As Integer
    Public LogfileTimerInterval As Integer

    ' Folders
    Public DefLogFileFolder As String
    Public DefRemoteLogFileFolder As String
    Public DefErrorFileFolder As String
    Public DefArchiveFolder As String
    Public DefTransferFolder As String
    Public DefDBFileQueueFolder As String
    Public DefMonitorDefinitionFolder As String
    Public DefReportPath As String
    Public DefWindowsServicesBaselineFolder As String
    Public DefWindowsAgentFolder As String
    Public DefNetworkAgentFolder As String
    Public DefNetworkScanFolder As String
    Public ProfilePath As String
    Public PolicyPath As String
    Public UserProfilePath As String

    ' Listeners
    Public RemoteChannelPort As Integer
    ''' <summary>
    ''' The XML element names are the field names, so renaming a field such as this one leaves an
    ''' existing file's value unread and the field at its default.
    ''' </summary>
    Public ReomteCommandPort As Integer
    ''' <summary>
    ''' The syslog ports are held as text, unlike the Integer ports above, so a reader must convert
    ''' them and handle text that is not a number.
    ''' </summary>
    Public TCPSyslogPort As String
    Public UDPSyslogPort As String

    ' Notification
    Public SMTPServer As String
    Public SMSServerIP As String
    Public SMSServerPort As Integer
    Public SMSServerType As String
    Public defFromAdministratorEmailAddress As String
    Public defFromNotificationEmailAddress As String
    Public defFromReporterEmailAddress As String
    Public DefaultWebSite As String

    ' Behaviour and debugging
    Public DeviceAutoDiscovery As Boolean
    Public DeviceNameLookup As Boolean
    Public getLocalIPDNS As Boolean
    ''' <summary>
    ''' An element missing from the file leaves each of these flags False, so debugging stays off
    ''' unless the file sets it.
    ''' </summary>
    Public DebugDB As Boolean
    Public DebugDBToFile As Boolean
    Public DebugDBFilePath As String
    Public DebugChartCache As Boolean
    Public DebugAgentCommunication As Boolean
    Public DebugAgentWindowsEventLogCommunication As Boolean
End Class
