''' <summary>
''' Down is 0, so an unset value reads as Down.
''' </summary>
Public Enum DeviceStatus
    Down
    Up
    Maintenance
    NotManaged

    ''' <summary>
    ''' Names the server code uses for the members above.
    ''' </summary>
    Available = Up
    Unreachable = Down

    UnrelatedEvent = 4
End Enum

''' <summary>
''' Network Monitor Server state values.
''' </summary>
''' <remarks>All states must have unique values</remarks>
Public Enum AgentState
    Disconnected = 0
    Connected = 1
    Updating = 2
    WaitingforID = 3

    ''' <summary>
    ''' Names the server code uses for the members above.
    ''' </summary>
    LoggedIn = Connected
End Enum
''' <summary>
''' No member is 0 and 6 is unused, so an unset value is not a named state. Keep the explicit
''' numbers.
''' </summary>
Public Enum Citrix_Server_State
    down = 1
    unknown = 2
    busy = 3
    outofservice = 4
    transitiontooutofservice = 5
    up = 7
    transitiontooutofservicedown = 8
End Enum
''' <summary>
''' Disabled is 0, the default for an unset value.
''' </summary>
Public Enum DeviceState
    Disabled = 0
    Enabled = 1
    Maintenance = 2

    ''' <summary>
    ''' Names the server code uses for the members above.
    ''' </summary>
    Active = Enabled
    Activated = Enabled
    Managed = Enabled
    MaintenanceMode = Maintenance

    Added = 3
    Available
    Unavailable
    Unresponsive
    Warning
    Deleting
    NotManaged
    Present
    SNMPDisable
    Unknown
End Enum
''' <summary>
''' Members are numbered from 0 in declared order, so inserting or reordering changes the
''' numbers of every later member.
''' </summary>
Public Enum DashboardObjectStyle
    CHART
    TABLE
    CHARTTABLE
    GAUGE
    MONCHART
    MONTABLE
    MONCHARTTABLE
    MONGAUGE
    MONTEXT
    MONSTATE
    MONNUMERICTEXT
    WEBBROWSER
    DEVICEMATRIX
    DEVICESTATUSVIEWER
    MONITORSTATUSVIEWER
    INTERFACESSTATUSVIEWER
    MONLISTSSTATUS
    MONLISTSSTATUSMATRIX
    MONLISTSTATUSEXCEEDED
    DEVICESTATUSDOWN
    DEVICESTATUSMAINT
    INTERFACESTATUSDOWN

    Value
End Enum
Public Enum AvailabilityMonitor
    PING
    SNMP
    WINDOWSAGENT
    VMWARE
    ''' <summary>
    ''' Names the server code uses for the members above.
    ''' </summary>
    Agent = WINDOWSAGENT
End Enum
''' <summary>
''' None is 0, the default, and the others follow as 1 to 7.
''' </summary>
Public Enum DashboardTableStyle
    None = 0
    List
    Detail
    SmallIcon
    LargeIcon
    Tile
    DetailGrouped
    LargeIconGrouped
End Enum
''' <summary>
''' None is 0 and the rest run 1 to 4.
''' </summary>
Public Enum DashboardGaugeStyle
    None = 0
    Square
    RoundDegree180North
    RoundDegree180South
    Round

End Enum
''' <summary>
''' Numbered 0 to 7 by position, not by minutes.
''' </summary>
Public Enum DashboardReportQueryInterval
    MIN5
    MIN10
    MIN15
    MIN30
    MIN45
    MIN60
    MIN120
    MIN3600

    ''' <summary>
    ''' Names the server code uses for the members above.
    ''' </summary>
    _5min = MIN5
    _10min = MIN10
    _15min = MIN15
    _30min = MIN30
    _45min = MIN45
    _1hour = MIN60
    _2hours = MIN120
    _1day = MIN3600
End Enum

''' <summary>
''' Specifies credential type 
''' </summary>
''' <remarks></remarks>
Public Enum DeviceCredentialType
    ''' <summary>
    ''' Numbered by position from 0, so adding a type in the middle renumbers those after it.
    ''' </summary>
    SNMP
    WMI
    VMware
    Telnet
    SSH
    HTTP
    HTTPS
    LDAP
    LDAPS
    ADO
    ODBC
    FTP
    Redfish
    WindowsOS
    GuestOS
End Enum

Public Enum DriveSpaceThreshold
    Normal
    Warning
    Alert

    ''' <summary>
    ''' Names the server code uses for the members above.
    ''' </summary>
    NONE = Normal
    NormalState = Normal
    MoreThanLimit = Normal
    NotEnoughSpace = Alert
    LessThanLimit = Alert

    ''' <summary>
    ''' Alert levels of the server's own drive.
    ''' </summary>
    _25 = 3
    _20
End Enum

Public Enum Devicetype
    ''' <summary>
    ''' Numbers are explicit and have gaps, so a new type needs an unused number. PIX is 0, the
    ''' value of an unset variable.
    ''' </summary>
    PIX = 0
    CISCOVPN = 1
    CISCOACS = 2
    IOSSWITCH = 3
    IOSROUTER = 4
    SNORT = 5
    SYSLOG = 6
    EVTLOG = 7
    VMHOST = 8

    PRINTER = 15

    MERAKIFW = 20
    MERAKIWIFI = 21
    MERAKISW = 22
    CISCOFTD = 25
    QNAPNAS = 30
    SYNOLOGYNAS = 35
    EQUALLOGIC = 40

    WINDOWSAGENT = 254
    NEOSEC = 255

End Enum
Public Enum FlashFileArea
    Flash
    PDM

    ''' <summary>
    ''' Names the server code uses for the members above.
    ''' </summary>
    Image = Flash
    ASDM = PDM
End Enum
Public Enum DatabaseType
    Local
    MSSQL
    MYSQL
    WMI
    POWERSHELL

    ''' <summary>
    ''' Names the server code uses for the members above.
    ''' </summary>
    SQL = MSSQL
    MSSQL_SERVER = MSSQL
    MYSQL_SERVER = MYSQL
End Enum
Public Enum EventProtocol
    Syslog
    SNMPTrap
    WindowsAgent

    ''' <summary>
    ''' Names the server code uses for the members above.
    ''' </summary>
    UDP = Syslog
    AgentEvtelin = WindowsAgent
    WinEventLog = WindowsAgent
    WINDOWSEVENTLOG = WindowsAgent
End Enum
Public Enum IPSLA_RTT_Monitor_Types
    ''' <summary>
    ''' Starts at 1, so 0 is not a member.
    ''' </summary>
    echo = 1
    pathEcho = 2
    fileIO = 3
    script = 4
    udpEcho = 5
    tcpConnect = 6
    http = 7
    dns = 8
    jitter = 9
    dlsw = 10
    dhcp = 11
    ftp = 12
    voip = 13
    rtp = 14
    lspGroup = 15
    icmpjitter = 16
    lspPing = 17
    lspTrace = 18
End Enum
Public Enum IPSLA_RTT_Monitor_Protocols
    notApplicable = 1
    ipIcmpEcho = 2
    ipUdpEchoAppl = 3
    snaRUEcho = 4
    snaLU0EchoAppl = 5
    snaLU2EchoAppl = 6
    snaLU62Echo = 7
    snaLU62EchoAppl = 8
    appleTalkEcho = 9
    appleTalkEchoAppl = 10
    decNetEcho = 11
    decNetEchoAppl = 12
    ipxEcho = 13
    ipxEchoAppl = 14
    isoClnsEcho = 15
    isoClnsEchoAppl = 16
    vinesEcho = 17
    vinesEchoAppl = 18
    xnsEcho = 19
    xnsEchoAppl = 20
    apolloEcho = 21
    apolloEchoAppl = 22
    netbiosEchoAppl = 23
    ipTcpConn = 24
    httpAppl = 25
    dnsAppl = 26
    jitterAppl = 27
    dlswAppl = 28
    dhcpAppl = 29
    ftpAppl = 30
    mplsLspPingAppl = 31
    voipAppl = 32
    rtpAppl = 33
    icmpJitterAppl = 34

End Enum
Public Enum CiscoEntityPhysicalClass
    ''' <summary>
    ''' Only Other is explicit and the rest count on from it, so StorageDrive is 15 and the
    ''' order must be kept.
    ''' </summary>
    Other = 1
    Unknown
    Chassis
    Backplane
    Container
    PowerSupply
    Fan
    Sensor
    ''' <summary>
    ''' Bracketed because Module is a Visual Basic keyword.
    ''' </summary>
    [Module]
    Port
    Stack
    CPU
    energyObject
    Battery
    StorageDrive

End Enum
