''' <summary>
''' Shared contract between the server and every console or agent that calls it. Adding,
''' removing or re-typing a member means changing each implementing class and rebuilding its
''' callers. Optional parameter defaults here are compiled into the calling code, so a changed
''' default reaches a caller only after that caller is rebuilt. Some members key a device by a
''' Device string and others by a DeviceID string. Both are String, so passing one where the
''' other is expected still compiles.
''' </summary>
Public Interface ISyslogServerManager
#Region " Getdata "


#End Region
#Region " Device databasefunctions "

    Function getDevices() As SyslogDevices

    Function CreateNewDeviceinDB(ByVal deviceid As String, ByVal ipaddress As String, ByVal hostname As String, ByVal description As String, ByVal location As String) As Boolean

    Function getDatabaseServerVersion() As String

#End Region

#Region " Syslogserver data "
    ''' <summary>
    ''' Returns an untyped Array, so the contract does not fix the element type. Callers must
    ''' cast each element, and a change in what the server puts in shows up only at run time.
    ''' </summary>
    Function getSyslogGraphData() As Array

#End Region
#Region " Screen functions "
    ''' <summary>
    ''' A Sub, so the caller gets no success value, and a failed change can only surface as an
    ''' exception. The event action is picked by the same Device plus LogMessage pair that
    ''' EventActionExist and getEventAction take.
    ''' </summary>
    Sub EnableDisableEventAction(ByVal Device As String, ByVal LogMessage As String, ByVal EnableDisable As Boolean)

#End Region


#Region " Device functiions "

    Function getDeviceAvailabilityByPercent(ByVal Device As String, ByVal TimeRange As PredefinedReportTime) As AvailabilityByDevice

    ''' <summary>
    ''' StatusSeverity is a plain Integer rather than an enum, so the compiler cannot check the
    ''' values callers pass.
    ''' </summary>
    Function getServiceStatusByDevice(ByVal Device As String, ByVal StatusSeverity As Integer) As Integer

    ''' <summary>
    ''' An omitted Time arrives as DateTime.MinValue, because Nothing for a DateTime is its
    ''' default value. The implementation sees an omitted Time and an explicit MinValue as the
    ''' same. TimeRange is Last24Hours unless given. Device has no ByVal keyword, which in
    ''' Visual Basic still passes it ByVal.
    ''' </summary>
    Function getDeviceAvailabilityByHour(Device As String, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing) As DataSet

    ''' <summary>
    ''' Same defaults as getDeviceAvailabilityByHour: TimeRange is Last24Hours and Time is
    ''' DateTime.MinValue when omitted. MonitorID is an Integer and Device is passed alongside
    ''' it.
    ''' </summary>
    Function getMonitorAvailabilityByHour(ByVal Device As String, ByVal MonitorID As Integer, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing) As DataSet

    Function getMonitorAvailabilityByHours()

    ''' <summary>
    ''' MinuteInterval becomes 2 only when the argument is left out. An explicit 0 or a negative
    ''' value is passed on unchanged.
    ''' </summary>
    Function getDeviceAvailabilityByMinuteInterval(Device As String, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing, Optional MinuteInterval As Integer = 2) As DataSet

    Function getDeviceAvailabilityByMinuteIntervalDateRange(ByVal Device As String, ByVal StartTime As DateTime, ByVal EndTime As DateTime, Optional ByVal MinuteInterval As Integer = 2) As DataSet

    ''' <summary>
    ''' Takes the same Device and TimeRange inputs as getDeviceAvailabilityByPercent and returns
    ''' the same AvailabilityByDevice type. Neither has a default for TimeRange. Check which one
    ''' a caller relies on before changing either.
    ''' </summary>
    Function getDeviceAvailabilityStatus(ByVal Device As String, ByVal TimeRange As PredefinedReportTime) As AvailabilityByDevice

    ''' <summary>
    ''' Keyed by MonitorID alone, with no Device, unlike getMonitorAvailabilityByHour.
    ''' </summary>
    Function getMonitorAvailabilityStatus(ByVal MonitorID As Integer, ByVal TimeRange As PredefinedReportTime) As AvailabilityByMonitor

#End Region

#Region " WMI "
    ''' <summary>
    ''' Takes a monitor configuration and returns one. Callers read the outcome from the return
    ''' value, not from the object they passed in.
    ''' </summary>
    Function WMITestgetDataFromClassAndInstanceReturnMonitor(ByVal Device As String, ByVal Monitor As SNMPMonitorConfiguration) As SNMPMonitorConfiguration

    ''' <summary>
    ''' WMIAgentLessEventLogMonitoring is required, so every caller must state it. Credentials
    ''' go as separate Username, Password and Domain strings rather than a DeviceCredential.
    ''' </summary>
    Function WMITest(ByVal Device As String, ByVal Username As String, ByVal Password As String, ByVal Domain As String, ByVal WMIAgentLessEventLogMonitoring As Boolean) As SNMP_Data

    ''' <summary>
    ''' Returns bare class names. WMIgetPerformanceClassesAsWMIClassInformation takes the same
    ''' Device and returns WMIClassInformation objects instead.
    ''' </summary>
    Function WMIgetPerformanceClasses(ByVal Device As String) As List(Of String)

    Function WMIgetPerformanceClassesAsWMIClassInformation(ByVal Device As String) As List(Of WMIClassInformation)

    ''' <summary>
    ''' Returns bare counter names for WMIClass.
    ''' WMIgetPerformanceCountersFromClassAsWMICounterInformation takes the same pair and
    ''' returns WMICounterInformation objects.
    ''' </summary>
    Function WMIgetPerformanceCountersFromClass(ByVal Device As String, ByVal WMIClass As String) As List(Of String)

    Function WMIgetPerformanceCountersFromClassAsWMICounterInformation(ByVal Device As String, ByVal WMIClass As String) As List(Of WMICounterInformation)

    Function WMIgetAllInstancesFromClass(ByVal Device As String, ByVal WMIClass As String) As List(Of String)

    ''' <summary>
    ''' This, WMIgetAllProcessWithExeFromDevice and WMIgetAllProcessInformationFromDevice all
    ''' return List(Of ProcessInfo). The type alone does not tell a caller which fields each of
    ''' them fills.
    ''' </summary>
    Function WMIgetAllProcessFromDevice(ByVal Device As String) As List(Of ProcessInfo)

    Function WMIgetAllProcessWithExeFromDevice(ByVal Device As String) As List(Of ProcessInfo)

    ''' <summary>
    ''' Get all processes from win32_process class including details for the Process and From win32_performancerawdata
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function WMIgetAllProcessInformationFromDevice(ByVal Device As String) As List(Of ProcessInfo)

    ''' <summary>
    ''' Returns the same MemoryData type as WMIgetWindowsVirtualMemoryInformation,
    ''' SNMPgetWindowsMemoryInformation and getLatestMemoryData. The type alone does not say
    ''' which kind of memory a value describes.
    ''' </summary>
    Function WMIgetWindowsMemoryInformation(ByVal Device As String) As MemoryData

    Function WMIgetWindowsVirtualMemoryInformation(ByVal Device As String) As MemoryData

    ''' <summary>
    ''' Same parameter list and StorageData result as SNMPGetStorageInformation and
    ''' VMwareGetStorageInformation. A call can be switched between the three without a compile
    ''' error.
    ''' </summary>
    Function WMIGetStorageInformation(ByVal Device As String, ByVal StorageDevice As String) As StorageData

    Function WMIgetAllWindowsServicesFromDevice(ByVal Device As String) As List(Of WindowsServiceInfo)

    Function WMIgetWindowsVersionInformation(ByVal Device As String) As String

    ''' <summary>
    ''' An omitted time arrives as 0, since Nothing for an Integer is 0. The implementation
    ''' cannot tell an omitted time from an explicit 0. Comment becomes an empty string when
    ''' omitted, while Enhanced is required.
    ''' </summary>
    Function WMIrebootDevice(ByVal Device As String, ByVal Enhanced As Boolean, Optional ByVal Comment As String = "", Optional time As Integer = Nothing) As Boolean

    ''' <summary>
    ''' Same optional handling as WMIrebootDevice: time becomes 0 and Comment an empty string
    ''' when omitted.
    ''' </summary>
    Function WMIShutdownDevice(ByVal Device As String, ByVal Enhanced As Boolean, Optional ByVal Comment As String = "", Optional time As Integer = Nothing) As Boolean

    ''' <summary>
    ''' Returns an Integer code rather than a Boolean. The codes are not named anywhere in this
    ''' contract, so callers must agree on them with the implementation.
    ''' </summary>
    Function WMIStartWindowsServiceOnDevice(ByVal Device As String, ByVal ServiceName As String) As Integer

    ''' <summary>
    ''' Returns the same kind of Integer code as WMIStartWindowsServiceOnDevice.
    ''' </summary>
    Function WMIStopWindowsServiceOnDevice(ByVal Device As String, ByVal ServiceName As String) As Integer

    Function WMIgetWindowsServiceStatusFromDevice(ByVal Device As String, ByVal ServiceName As String) As WindowsServiceInfo

    Function WMIgetWindowsServiceStatusDetailFromDevice(ByVal Device As String, ByVal ServiceName As String) As WindowsServiceInfo

    ''' <summary>
    ''' Keyed by DeviceID, while WMIgetWindowsServiceStatusDetailFromDevice is keyed by Device.
    ''' Both are strings, so handing one the other's key compiles. DeviceID has no ByVal keyword
    ''' but is still passed ByVal.
    ''' </summary>
    Function WMIgetWindowsServiceStatusDetailFromDeviceByDeviceID(DeviceID As String, ByVal ServiceName As String) As WindowsServiceInfo

    Function WMIStartProcess(ByVal Device As String, ByVal ProcessName As String, ByVal ProcessPath As String) As Boolean

    ''' <summary>
    ''' ProcessID is a String here, while vm_checkIfExistRunningProcessIDInguestByInstanceUUID
    ''' takes a Long ProcessID. Callers moving an ID between the two must convert it.
    ''' </summary>
    Function WMIEndProcessTask(ByVal Device As String, ByVal ProcessID As String) As Boolean

    Function WMIEndAllProcessTask(ByVal Device As String, ByVal ProcessName As String) As Boolean

    Function WMIgetAllInstalledSoftwareFromDevice(Device As String) As List(Of InstalledSoftwareInfo)

    ''' <summary>
    ''' Function to retrieve a list of all installed Hotfixes
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function WMIgetAllInstalledHotFixesFromDevice(Device As String) As List(Of InstalledHotfixInfo)

    ''' <summary>
    ''' Function to retrieve data from a WMI Query String
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <param name="QueryString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function WMIQuery(ByVal Device As String, ByVal QueryString As String) As DataSet

    ''' <summary>
    ''' Function to retrieve data with a WMI Query String by a given DeviceID
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <param name="QueryString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function WMIQueryByDeviceID(ByVal DeviceID As String, ByVal QueryString As String) As DataSet

#End Region
#Region "LDAP - Properties"

    ''' <summary>
    ''' When omitted, Query and BaseDN are empty strings, PropertiesToLoad is a null list, and
    ''' Limit is 500. NetworkAgent_LdapQuery has no Limit parameter, so a query routed through a
    ''' network agent cannot carry a caller-chosen limit.
    ''' </summary>
    Function Ldap_Query(Hostname As String, Timeout As Integer, Cred As DeviceCredential, Optional Query As String = "", Optional BaseDN As String = "", Optional PropertiesToLoad As List(Of String) = Nothing, Optional Limit As Integer = 500) As LDAPResults
#End Region

#Region "Powershell - Properties"

    ''' <summary>
    ''' Snapins is an untyped ArrayList whose element type is not fixed here. Authentication is
    ''' a free String rather than an enum, so its values are not checked at compile time.
    ''' </summary>
    Function PowerShellQuery(Device As String, QueryString As String, Snapins As ArrayList, Authentication As String) As DataSetData

#End Region

#Region " Webclient Properties "

    ''' <summary>
    ''' Username, Password and Domain are empty strings when omitted. Unlike getHTTPSStatus,
    ''' there is no Port parameter.
    ''' </summary>
    Function getHTTPStatus(ByVal DeviceID As String, ByVal URL As String, Optional ByVal Username As String = "", Optional ByVal Password As String = "", Optional ByVal Domain As String = "") As SNMP_Data

    ''' <summary>
    ''' Port is 443, the standard HTTPS port, only when omitted. The URL is passed as well, so a
    ''' port written in the URL and this Port argument can disagree.
    ''' </summary>
    Function getHTTPSStatus(ByVal DeviceID As String, ByVal URL As String, Optional ByVal Username As String = "", Optional ByVal Password As String = "", Optional ByVal Domain As String = "", Optional ByVal Port As Integer = 443) As SNMP_Data

    ''' <summary>
    ''' Protocol is a separate String from URL, and JSONPath is required. Credentials are empty
    ''' strings when omitted.
    ''' </summary>
    Function getHTTPJSONStatus(ByVal DeviceID As String, ByVal Protocol As String, ByVal URL As String, ByVal JSONPath As String, Optional ByVal Username As String = "", Optional ByVal Password As String = "", Optional ByVal Domain As String = "") As SNMP_Data

#End Region

#Region " FTPclient Properties "

    ''' <summary>
    ''' Every argument is required, including Pasv for passive FTP mode and Folder. There are no
    ''' optional defaults here.
    ''' </summary>
    Function getFTPStatus(ByVal DeviceID As String, ByVal Server As String, ByVal Username As String, ByVal Password As String, ByVal Pasv As Boolean, ByVal Folder As String) As SNMP_Data

#End Region

#Region " TCPclient Properties "

    ''' <summary>
    ''' Timeout is a plain Integer, and its unit is not stated in this signature.
    ''' </summary>
    Function getTCPConnectStatus(ByVal DeviceID As String, ByVal Server As String, ByVal Port As Integer, ByVal Timeout As Integer) As SNMP_Data

#End Region

    ''' <summary>
    ''' Returns the same SNMP_Data type as the HTTP, FTP and TCP checks, so callers can handle
    ''' all these results through one path.
    ''' </summary>
    Function WMIGetFileExistInformation(ByVal Device As String, ByVal Path As String) As SNMP_Data


#Region " Agent Integration "

    ''' <summary>
    ''' A Sub, so the agent gets no confirmation back from this call.
    ''' </summary>
    Sub UpdateAgent(ByVal DeviceID As String, ByVal IPAddress As String)

    ''' <summary>
    ''' Returns a String, while AgentImAlive with the same two arguments returns a Boolean.
    ''' </summary>
    Function AgentHereIAm(ByVal DeviceID As String, ByVal IPAddress As String) As String

    Function AgentImAlive(ByVal DeviceID As String, ByVal IPAddress As String) As Boolean

    ''' <summary>
    ''' The event time is carried twice, as utctime Long and as indate DateTime, and both are
    ''' required. A caller holding only one form must still supply the other. remotePutEvent
    ''' takes the same data with inEvent before the two times.
    ''' </summary>
    Function AgentSendEvent(ByVal DeviceID As String, ByVal IPAddress As String, ByVal utctime As Long, ByVal indate As DateTime, ByVal inEvent As String) As Boolean

    ''' <summary>
    ''' CPUUsage is an Integer, so any fractional part is gone before the value reaches the
    ''' server.
    ''' </summary>
    Function AgentPerfCPU(ByVal DeviceID As String, ByVal IPAddress As String, ByVal UTCTime As Long, ByVal CPUUsage As Integer) As Boolean

    ''' <summary>
    ''' MemoryUsed and MemoryFree are both Long and both required. Their unit is not named in
    ''' the signature.
    ''' </summary>
    Function AgentPerfMemory(ByVal DeviceID As String, ByVal IPAddress As String, ByVal UTCTime As Long, ByVal MemoryUsed As Long, ByVal MemoryFree As Long) As Boolean

    ''' <summary>
    ''' Agent-side monitor results travel in the SNMP_Data type, the same one used for SNMP and
    ''' network checks.
    ''' </summary>
    Function AgentSendPerfData(ByVal DeviceID As String, ByVal IPAddress As String, ByVal MonitorID As Integer, ByVal MonitorData As SNMP_Data) As Boolean

    ''' <summary>
    ''' IPAddress comes before DeviceID here, the reverse of every other Agent member. Both are
    ''' strings, so swapped arguments compile and run.
    ''' </summary>
    Function AgentSendEventDbQueue(ByVal IPAddress As String, ByVal DeviceID As String, ByVal Eventdata As DbQueueData) As Boolean

    ''' <summary>
    ''' Agent function to update SNMP Monitor
    ''' </summary>
    ''' <param name="SNMPMonitor"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function AgentSNMPUpdateMonitor(ByVal SNMPMonitor As SNMPMonitorConfiguration) As Boolean

    ''' <summary>
    ''' Agent function to send monitordata from a SNMP Monitor
    ''' </summary>
    ''' <param name="SNMPMonitor"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function AgentSNMPSendMonitorData(ByVal SNMPMonitor As SNMPMonitorConfiguration) As Boolean

    ''' <summary>
    ''' Services are sent as an untyped ArrayList, while getWindowsServiceInfo reads them back
    ''' as a List(Of WindowsServiceInfo). The parameter has the same name as that type, and
    ''' inside the signature the name refers to the parameter.
    ''' </summary>
    Function AgentSendWindowsServiceInfo(ByVal DeviceID As String, ByVal IPAddress As String, WindowsServiceInfo As ArrayList) As Boolean

    ''' <summary>
    ''' Keyed by Device, while AgentSendWindowsServiceInfo stores by DeviceID and IPAddress.
    ''' </summary>
    Function getWindowsServiceInfo(ByVal Device As String) As List(Of WindowsServiceInfo)

    ''' <summary>
    ''' A Sub, so the agent receives no result. ResponseTime is an Integer with no unit in the
    ''' signature.
    ''' </summary>
    Sub AgentSendResponseTime(ByVal DeviceID As String, ByVal IPAddress As String, ByVal ResponseTime As Integer)

    Function getAgentPing(ByVal DeviceID As String, ByVal IPAddress As String) As PingReplyStatus

    Function getAgentList() As List(Of AgentLocalDevice)

    ''' <summary>
    ''' Filters by AgentState. getAgentList takes no filter and returns the same List(Of
    ''' AgentLocalDevice).
    ''' </summary>
    Function getAgentListFromState(ByVal State As AgentState) As List(Of AgentLocalDevice)

    ''' <summary>
    ''' Function to retrieve agent version
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <param name="IPAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getAgentVersion(DeviceID As String, IPAddress As String) As String

    ''' <summary>
    ''' Get all agent information from Agent
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <param name="IPAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getAgentInformation(DeviceID As String, IPAddress As String) As AgentLocalDevice

    ''' <summary>
    ''' Returns a plain DateTime, not a nullable one, so the state of no access yet has to be
    ''' expressed as some DateTime value.
    ''' </summary>
    Function getAgentLastAccess(ByVal DeviceID As String, ByVal IPAddress As String) As DateTime

    ''' <summary>
    ''' Takes AgentName as its second argument, where the neighbouring agent members take
    ''' IPAddress. Both are strings, so mixing them up compiles.
    ''' </summary>
    Function setDeviceIDOnAgent(ByVal DeviceID As String, ByVal AgentName As String) As Boolean

    ''' <summary>
    ''' Takes Device and AgentID. NetworkAgent_RemoveAgentFromAgentList takes only
    ''' NetworkAgentID.
    ''' </summary>
    Function AgentRemoveAgentFromAgentList(ByVal Device As String, ByVal AgentID As String) As Boolean

    ''' <summary>
    ''' set the Agent update URL
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <param name="URL"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SetAgentUpdateURL(DeviceID As String, URL As String) As Boolean

    ''' <summary>
    ''' Paired with AgentUpdateAgentConfiguration, which takes the same agenconfigurationClass
    ''' type back together with DeviceID.
    ''' </summary>
    Function getAgentConfiguration(DeviceID As String) As agenconfigurationClass

    ''' <summary>
    ''' Function to Update the agent settings with the new Timer value
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <param name="ConnectTimeout"></param>
    ''' <param name="ReconnectTimer"></param>
    ''' <returns>ActionResult</returns>
    ''' <remarks></remarks>
    Function AgentUpdateTimeoutSettings(ByVal DeviceID As String, ByVal ConnectTimeout As Integer, ByVal ReconnectTimer As Integer) As ActionResult

    ''' <summary>
    ''' Function to Update the agent settings with New Configuration from Syslogserver
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <param name="Configuration"></param>
    ''' <returns>ActionResult</returns>
    ''' <remarks></remarks>
    Function AgentUpdateAgentConfiguration(ByVal DeviceID As String, ByVal Configuration As agenconfigurationClass) As ActionResult

#End Region


#Region " NetworkAgents "

    ''' <summary>
    ''' Function to check if the networkagent is added to the syslogserver
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_Exist(ByVal NetworkAgentID As String) As Boolean

    ''' <summary>
    ''' Removes a network agent by the whole NetworkAgentLocalDevice object.
    ''' NetworkAgent_RemoveAgentFromAgentList removes one by NetworkAgentID alone.
    ''' </summary>
    Function NetworkAgent_DeleteNetworkAgent(ByVal NetworkAgent As NetworkAgentLocalDevice) As Boolean

    ''' <summary>
    ''' Get all networkagents from the syslogserver
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_getNetworkAgentsList() As List(Of NetworkAgentLocalDevice)

    ''' <summary>
    ''' Get All Running Networkagents
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_getRunningNetworkAgentsList() As List(Of NetworkAgentLocalDevice)

    ''' <summary>
    ''' Search for and Get Running Networkagent
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_getRunningNetworkAgentStatus(ByVal NetworkAgentID As String) As NetworkAgentLocalDevice

    ''' <summary>
    ''' Function to retrieve the amount of all networkagents
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_getNetworkAgentCount() As Integer

    ''' <summary>
    ''' Remove an Networkagent from the Server
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_RemoveAgentFromAgentList(ByVal NetworkAgentID As String) As Boolean

    ''' <summary>
    ''' Add a Networkagent to the Syslogserver Networkagentlist
    ''' </summary>
    ''' <param name="NetworkAgent"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_AddNetworkAgent(ByVal NetworkAgent As NetworkAgentLocalDevice) As Boolean

    ''' <summary>
    ''' Function to set the Network Agent ID of a session on the Syslogserver
    ''' </summary>
    ''' <param name="SessionID"></param>
    ''' <param name="NetworkAgentID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_SetNetworkAgentID(ByVal SessionID As String, ByVal NetworkAgentID As String) As Boolean

    ''' <summary>
    ''' Function to get the Networkagent
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_getNetworkAgent(ByVal NetworkAgentID As String) As NetworkAgentLocalDevice

    ''' <summary>
    ''' Function to update the description of a Networkagent
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <param name="Description"></param>
    ''' <returns>ActionResult</returns>
    ''' <remarks></remarks>
    Function NetworkAgent_UpdateDescription(ByVal NetworkAgentID As String, ByVal Description As String) As ActionResult

    ''' <summary>
    ''' Function to get the Syslogserverbindings of an Network Agent as a List
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_getSyslogserverBindingsAsList(ByVal NetworkAgentID As String) As List(Of SyslogBindingInfo)

    ''' <summary>
    ''' Function to add a Syslogserver binding to the specified Network Agent
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <param name="Binding"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_AddSyslogserverBinding(ByVal NetworkAgentID As String, ByVal Binding As SyslogBinding) As Boolean

    ''' <summary>
    ''' Function to remove a Syslogserver binding to the specified Network Agent
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <param name="BindingUUID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_RemoveSyslogserverBinding(ByVal NetworkAgentID As String, ByVal BindingUUID As String) As Boolean

    ''' <summary>
    ''' Function to start a Syslogserver binding to the specified Network Agent
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <param name="BindingUUID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_StartSyslogServerBinding(ByVal NetworkAgentID As String, ByVal BindingUUID As String) As Boolean

    ''' <summary>
    ''' Function to stop a Syslogserver binding to the specified Network Agent
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <param name="BindingUUID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_StopSyslogServerBinding(ByVal NetworkAgentID As String, ByVal BindingUUID As String) As Boolean

    ''' <summary>
    ''' Function to add a Syslog forward configuration to the Network Agent row
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <param name="LogConf"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_AddSyslogLogconfguration(ByVal NetworkAgentID As String, ByVal LogConf As SyslogLogConfiguration) As Boolean

    ''' <summary>
    ''' Function to remove a Syslog forward configuration to the Network Agent row
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <param name="LogConf"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_RemoveSyslogLogconfguration(ByVal NetworkAgentID As String, ByVal LogConf As SyslogLogConfiguration) As Boolean

    ''' <summary>
    ''' Function to Get all sylogforward configurations added to an Network Agent
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_GetSyslogLogConfigurationsAsList(ByVal NetworkAgentID As String) As List(Of SyslogLogConfiguration)

#Region " SNMP Networkagent Functions "

    ''' <summary>
    ''' Performs SNMP GET request.
    ''' </summary>
    ''' <param name="SiteID"></param>
    ''' <param name="IPAddress"></param>
    ''' <param name="OID"></param>
    ''' <param name="SNMPCredentials"></param>
    ''' <param name="Timeout"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_SNMPGet(ByVal SiteID As String, ByVal IPAddress As String, ByVal OID As String, ByVal SNMPCredentials As DeviceCredential, ByVal Timeout As Integer) As SNMP_Data

    ''' <summary>
    ''' Performs SNMP GET request. Will query for multiple OIDs in one request.
    ''' </summary>
    ''' <param name="SiteID"></param>
    ''' <param name="IPAddress"></param>
    ''' <param name="SNMPValues"></param>
    ''' <param name="SNMPCredentials"></param>
    ''' <param name="Timeout"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_SNMPgetArray(ByVal SiteID As String, ByVal IPAddress As String, ByVal SNMPValues As List(Of SNMP_Data_Value), ByVal SNMPCredentials As DeviceCredential, ByVal Timeout As Integer) As List(Of SNMP_Walk_Data)

    ''' <summary>
    ''' Performs SNMP GETNEXT request. Will query for multiple OIDs in one request.
    ''' </summary>
    ''' <param name="SiteID"></param>
    ''' <param name="IPAddress"></param>
    ''' <param name="SNMPValues"></param>
    ''' <param name="SNMPCredentials"></param>
    ''' <param name="Timeout"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_SNMPgetnextArray(ByVal SiteID As String, ByVal IPAddress As String, ByVal SNMPValues As List(Of SNMP_Data_Value), ByVal SNMPCredentials As DeviceCredential, ByVal Timeout As Integer) As List(Of SNMP_Walk_Data)

    ''' <summary>
    ''' Performs SNMP SET request. Function does NOT verify if set was successful.
    ''' </summary>
    ''' <param name="SiteID"></param>
    ''' <param name="IPAddress"></param>
    ''' <param name="Values"></param>
    ''' <param name="SNMPCredentials"></param>
    ''' <param name="Timeout"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_SNMPSet(ByVal SiteID As String, ByVal IPAddress As String, ByVal Values As List(Of SNMP_Data_Value), ByVal SNMPCredentials As DeviceCredential, ByVal Timeout As Integer) As SNMP_Data

    ''' <summary>
    ''' Function to Perform a SNMP Walk of a Device on A site.
    ''' </summary>
    ''' <param name="SiteID"></param>
    ''' <param name="IPAddress"></param>
    ''' <param name="OID"></param>
    ''' <param name="SNMPCredentials"></param>
    ''' <param name="Timeout"></param>
    ''' <param name="Method"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_SNMPWalk(ByVal SiteID As String, ByVal IPAddress As String, ByVal OID As String, ByVal SNMPCredentials As DeviceCredential, ByVal Timeout As Integer, ByVal Method As SNMPWalkMethod) As List(Of SNMP_Walk_Data)

    ''' <summary>
    ''' Collect SNMP Device Information over an NetworkAgent
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <param name="IPAddress"></param>
    ''' <param name="SNMPCredential"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_SNMPGetSystemInfo(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal SNMPCredential As DeviceCredential, ByVal Timeout As Integer) As SNMP_SystemInfo


    ''' <summary>
    ''' Function to Perform a SNMP Get Next from a second NetworkAgent over a site
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <param name="IPAddress"></param>
    ''' <param name="OID"></param>
    ''' <param name="SNMPCredential"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_SNMPGetNext(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal OID As String, ByVal SNMPCredential As DeviceCredential) As SNMP_Walk_Data

#End Region

    ''' <summary>
    ''' Function to Perform a ping with options from a NetworkAgent on a site
    ''' </summary>
    ''' <param name="SiteID"></param>
    ''' <param name="IPAddress"></param>
    ''' <param name="TTL"></param>
    ''' <param name="DontFragment"></param>
    ''' <param name="MTUSize"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_PingWithOptions(SiteID As String, ByVal IPAddress As String, ByVal Timeout As Integer, Optional ByVal TTL As Integer = 128, Optional ByVal DontFragment As Boolean = False, Optional ByVal MTUSize As Integer = 0) As PingReplyStatus

    ''' <summary>
    ''' SNMP Availability Ping over site from a networkagent
    ''' </summary>
    ''' <param name="SiteID"></param>
    ''' <param name="IPAddress"></param>
    ''' <param name="Timeout"></param>
    ''' <param name="Retries"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_AvailabilityPing(ByVal SiteID As String, IPAddress As String, Timeout As Integer, Retries As Integer) As SNMP_Data

    ''' <summary>
    ''' Function to resolve IP address to DNS Hostname from a second NetworkAgent over a site
    ''' </summary>
    ''' <param name="SiteID"></param>
    ''' <param name="IPAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_GetDNSName(ByVal SiteID As String, ByVal IPAddress As String) As String

    ''' <summary>
    ''' Function to resolve DNS to IP Address from a second NetworkAgent over a site
    ''' </summary>
    ''' <param name="SiteID"></param>
    ''' <param name="DNSName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_GetIPAddressFromDNS(ByVal SiteID As String, ByVal DNSName As String) As String

    ''' <summary>
    ''' Function to Perform an Arp Ping from second NetworkAgent over a site
    ''' </summary>
    ''' <param name="SiteID"></param>
    ''' <param name="IPAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_PingArp(ByVal SiteID As String, ByVal IPAddress As String) As PingReplyStatus

    ''' <summary>
    ''' Function to Perform a ping from second NetworkAgent over a site
    ''' </summary>
    ''' <param name="SiteID"></param>
    ''' <param name="IPAddress"></param>
    ''' <param name="Timeout"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_Ping(ByVal SiteID As String, ByVal IPAddress As String, ByVal Timeout As Integer) As PingReplyStatus

    ''' <summary>
    ''' Function to query LDAP-Directory from a second NetworkAgent on a site
    ''' </summary>
    ''' <param name="SiteID"></param>
    ''' <param name="Hostname"></param>
    ''' <param name="Timeout"></param>
    ''' <param name="Cred"></param>
    ''' <param name="Query"></param>
    ''' <param name="BaseDN"></param>
    ''' <param name="PropertiesToLoad"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_LdapQuery(SiteID As String, Hostname As String, Timeout As Integer, Cred As DeviceCredential, Optional Query As String = "", Optional BaseDN As String = "", Optional PropertiesToLoad As List(Of String) = Nothing) As LDAPResults

    ''' <summary>
    ''' Function to perform a WMI query from second remote workerdevice on a site to a monitored device
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <param name="IPAddress"></param>
    ''' <param name="Credential"></param>
    ''' <param name="WMIQuery"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetworkAgent_WMIQuery(ByVal NetworkAgentID As String,
                                   ByVal IPAddress As String,
                                   ByVal Credential As DeviceCredential,
                                   ByVal WMIQuery As String) As DataSet

#End Region

#Region " Device Update path functions "

    Function AddUpdatePath(ByVal PathData As UpdatePath) As Boolean

    Function UpdateUpdatePath(ByVal PathData As UpdatePath) As Boolean

    ''' <summary>
    ''' Update paths are added and updated as whole UpdatePath objects but deleted by PathID
    ''' alone.
    ''' </summary>
    Function DeleteUpdatePath(ByVal PathID As String) As Boolean

    Function getAllUpdatePathsAsList() As List(Of UpdatePath)

    ''' <summary>
    ''' Checks existence with a whole UpdatePath rather than an ID, so which fields decide a
    ''' match is up to the implementation.
    ''' </summary>
    Function checkUpdatePathExist(ByVal PathData As UpdatePath) As Boolean

#End Region

#Region "Event Action Routines"
    ''' <summary>
    ''' An event action is identified by the Device plus log message text pair. getEventAction
    ''' and RemoveEventAction use the same pair.
    ''' </summary>
    Function EventActionExist(ByVal Device As String, ByVal Logmessage As String) As Boolean

    ''' <summary>
    ''' Returns an untyped Array. getEventActionCollection returns the same device's actions as
    ''' a typed EventActionCollection.
    ''' </summary>
    Function getEventActionList(ByVal Device As String) As Array

    ''' <summary>
    ''' Returns a Boolean, while AddEventAction takes the same kind of argument as a Sub with no
    ''' result.
    ''' </summary>
    Function SaveEventAction(ByVal Device As String, ByVal EventAction As mLogMessageEventAction) As Boolean

    Function getEventAction(ByVal device As String, ByVal LogMessage As String) As mLogMessageEventAction

    ''' <summary>
    ''' A Sub, so a failed add gives no return value and can only surface as an exception.
    ''' </summary>
    Sub AddEventAction(ByVal device As String, ByVal EventAction As mLogMessageEventAction)

    ''' <summary>
    ''' A Sub keyed by Device and LogMessage, so a caller cannot learn from the return whether
    ''' anything was removed.
    ''' </summary>
    Sub RemoveEventAction(ByVal Device As String, ByVal LogMessage As String)

    Function getEventActionCollection(ByVal Device As String) As EventActionCollection

    Function SaveAsPolicyCollection(ByVal Device As String, ByVal Filename As String, ByVal FilePath As String, ByVal PolicyDesction As String) As RemoteFileReturnEvent

    ''' <summary>
    ''' PolicyDesction is required on open as well as on save, with the same four-string order
    ''' as SaveAsPolicyCollection.
    ''' </summary>
    Function OpenPolicyCollection(ByVal Device As String, ByVal Filename As String, ByVal FilePath As String, ByVal PolicyDesction As String) As RemoteFileReturnEvent

    ''' <summary>
    ''' Filepath and FilePattern are both strings. A swapped pair compiles.
    ''' </summary>
    Function getRemoteDirFiles(Filepath As String, FilePattern As String) As RemoteFileReturnEvent

    Function getRemoteDirFilesWithInfo(Filepath As String, FilePattern As String) As RemoteFileReturnEvent
#End Region
#Region "Alert"
    Function getAlertRecordProperties(ByVal AlertID As String) As DataSetData
#End Region
#Region "Event"
    Function getEventRecordProperties(ByVal EventID As String) As DataSetData
#End Region

#Region "Set Event Resolution"

    ''' <summary>
    ''' State is a plain Integer, and User is required here. The alert resolution members
    ''' instead take Resolution as an Integer and default user to an empty string.
    ''' </summary>
    Function setEventResolution(ByVal EventID As String, ByVal State As Integer, ByVal User As String) As Boolean

#End Region
#Region "Policy Manager"
    Function OpenPolicyTemplate(ByVal Filename As String) As RemoteFileReturnEvent

    ''' <summary>
    ''' overwrite is False unless the caller passes True.
    ''' </summary>
    Function SaveAsPolicyTemplate(ByVal Template As PolicyTemplates, ByVal Filename As String, Optional ByVal overwrite As Boolean = False) As RemoteFileReturnEvent

    Function getRemotePolicyDirFiles() As RemoteFileReturnEvent

    ''' <summary>
    ''' MessageType is a free String, so its values are not checked at compile time.
    ''' </summary>
    Function RemoveAllEventActions(ByVal device As String, ByVal MessageType As String) As Boolean

    Function DeletePolicyTemplate(ByVal FileName As String) As RemoteFileReturnEvent

    Function DeployTemplateToDevice(ByVal Template As PolicyTemplates, ByVal Device As String, ByVal replace As Boolean) As RemoteFileReturnEvent

#End Region

#Region "Device functions"
    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="IPaddress"></param>
    ''' <param name="Hostname"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function AddDevice(ByVal IPaddress As String, ByVal Hostname As String, ByVal DeviceType As Integer, ByVal Enabled As Boolean) As AddDeviceError

    ''' <summary>
    ''' Retrieve the total of Devices in the Syslogserver.
    ''' </summary>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Function getDeviceCount() As Integer

    Function getDeviceSeverity(ByVal device As String) As DeviceSeverity

    ''' <summary>
    ''' Timerange and SelectedTimeRangeTime are both required here, with no Last24Hours default
    ''' as in the report members.
    ''' </summary>
    Function getDeviceEventSeverity(ByVal device As String, ByVal Timerange As PredefinedReportTime, ByVal SelectedTimeRangeTime As DateTime) As DeviceSeverity

    Function getDeviceLogMessages(ByVal device As String) As List(Of LogMessageClass)

    ''' <summary>
    ''' Keepdata is False when omitted. DeviceID and IPAddress are both required strings, so
    ''' swapping them compiles.
    ''' </summary>
    Function DeleteDevice(ByVal DeviceID As String, ByVal IPAddress As String, Optional ByVal Keepdata As Boolean = False) As Boolean

    Function renameDevice(ByVal Device As String, ByVal HostName As String) As Boolean

    ''' <summary>
    ''' Returns an untyped Array, so callers cast each element.
    ''' </summary>
    Function getDevicesSeverityCount() As Array

    ''' <summary>
    ''' Returns an untyped Array for a single device.
    ''' </summary>
    Function getDeviceDenySrcStatus(ByVal device As String) As Array

    Function getDeviceSettings(ByVal Device As String) As DeviceSettings

    ''' <summary>
    ''' Function to retrieve a devicesettings object by a given DeviceID.
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getDeviceSettingsByDeviceID(ByVal DeviceID As String) As DeviceSettings


    Function getDeviceSettingsCollection() As DeviceSettingsCollection

    ''' <summary>
    ''' Function to Get DeviceSettings by Device Group
    ''' </summary>
    ''' <param name="DeviceGroup"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getDeviceSettingsByDeviceGroup(ByVal DeviceGroup As Integer) As List(Of DeviceSettings)

    ''' <summary>
    ''' Function to Get DeviceSettings by Devicetype
    ''' </summary>
    ''' <param name="DevType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getDeviceSettingsByDeviceType(ByVal DevType As Devicetype) As List(Of DeviceSettings)

    ''' <summary>
    ''' Function to Get DeviceSettings by Device OID
    ''' </summary>
    ''' <param name="DeviceOID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getDeviceSettingsByDeviceOID(ByVal DeviceOID As String) As List(Of DeviceSettings)

    ''' <summary>
    ''' Function to Get DeviceSettings by Device NetworkAgent ID
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getDeviceSettingsByNetworkAgentID(ByVal NetworkAgentID As String) As List(Of DeviceSettings)

    ''' <summary>
    ''' Function to Get DeviceSettings by Device Vendor
    ''' </summary>
    ''' <param name="Vendor"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getDeviceSettingsByVendor(ByVal Vendor As String) As List(Of DeviceSettings)

    ''' <summary>
    ''' Returns the same AddDeviceError type as AddDevice, which takes the fields separately.
    ''' </summary>
    Function AddNewDevice(ByVal inDevicesettings As DeviceSettings) As AddDeviceError

    ''' <summary>
    ''' A Sub taking both Device and a DeviceSettings object, so a failed save gives no return
    ''' value.
    ''' </summary>
    Sub SaveDeviceSettings(ByVal Device As String, ByVal inDeviceSettings As DeviceSettings)

    ''' <summary>
    ''' Function reload the Devicesettings on Syslogserver
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ReloadDeviceSettings(ByVal Device As String) As Boolean

    ''' <summary>
    ''' Returns the device type as a String. getDeviceSettingsByDeviceType takes a Devicetype
    ''' enum, and AddDevice and CreateDeviceGroup take an Integer.
    ''' </summary>
    Function getDeviceType(ByVal device As String) As String

    Function getDeviceHostname(ByVal device As String) As String

    ''' <summary>
    ''' DeviceType is a plain Integer here rather than the Devicetype enum.
    ''' </summary>
    Function CreateDeviceGroup(ByVal GroupDescription As String, ByVal DeviceType As Integer, ByVal BindToDeviceType As Boolean) As Boolean

    Function GetAllDeviceGroups() As DeviceGroupCollection

    Function UpdateDeviceGroup(ByVal GroupID As Integer, ByVal GroupDescription As String) As Boolean

    Function DeleteDeviceGroup(ByVal GroupID As Integer) As Boolean

    ''' <summary>
    ''' Only the order of the two Integer arguments separates the source group from the target
    ''' group. Swapped values compile.
    ''' </summary>
    Function ChangeDeviceGroupOnDevices(ByVal DeviceGroup As Integer, ByVal ToDeviceGroup As Integer) As Boolean

    Function ChangeDeviceGroupOnDevice(ByVal Device As String, ByVal DeviceGroup As Integer) As Boolean

    ''' <summary>
    ''' Function to retrieve a list of all devicegroups
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getAllDeviceGroupsList() As List(Of DeviceGroupData)

    ''' <summary>
    ''' Function to retrieve devicegroup information by given DeviceGroupId
    ''' </summary>
    ''' <param name="DeviceGroupId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getDeviceGroup(ByVal DeviceGroupId As Integer) As DeviceGroupData

#End Region

#Region "Monitorlists"

    ''' <summary>
    ''' Function to Retrieve a list of all Monitorlists on Server
    ''' </summary>
    ''' <returns>List(Of MonitorListInfo)</returns>
    ''' <remarks></remarks>
    Function getAllMonitorListsFromServer() As List(Of MonitorListInfo)

    ''' <summary>
    ''' Takes the same Device and monitorID pair as getMonitorLoaded. monitorID is an Integer.
    ''' </summary>
    Function getMonitorLoadedExist(ByVal device As String, ByVal monitorID As Integer) As Boolean

    Function getMonitorLoaded(ByVal device As String, ByVal monitorID As Integer) As SNMPMonitorConfiguration

    ''' <summary>
    ''' Function to create a new Monitorlist
    ''' </summary>
    ''' <param name="GroupDescription"></param>
    ''' <returns>ID of new Monitorlist</returns>
    ''' <remarks></remarks>
    Function CreateMonitorList(ByVal GroupDescription As String) As Integer

    ''' <summary>
    ''' Function to add monitors to MonitorList
    ''' </summary>
    ''' <param name="MonitorListID"></param>
    ''' <param name="Monitors"></param>
    ''' <returns>boolean</returns>
    ''' <remarks></remarks>
    Function AddMonitorsToMonitorList(ByVal MonitorListID As Integer, ByVal Monitors As ArrayList) As Boolean

    ''' <summary>
    ''' Function to retrieve a List of Monitorlistitems by MonitorlistID
    ''' </summary>
    ''' <param name="MonitorListID"></param>
    ''' <returns>List of MonitorListItem</returns>
    ''' <remarks></remarks>
    Function getMonitorsFromMonitorList(ByVal MonitorListID As Integer) As List(Of MonitorListItem)

    ''' <summary>
    ''' Function to return a List of all DeviceIPs in a Monitorlist
    ''' </summary>
    ''' <param name="MonitorListID"></param>
    ''' <returns>List(Of String)</returns>
    ''' <remarks></remarks>
    Function getDeviceIPsFromMonitorList(ByVal MonitorListID As Integer) As List(Of String)

    ''' <summary>
    ''' Function to retrieve Monitorlist information
    ''' </summary>
    ''' <param name="MonitorListID"></param>
    ''' <returns>MonitorListInfo</returns>
    ''' <remarks></remarks>
    Function getMonitorListInfo(ByVal MonitorListID As Integer) As MonitorListInfo

    ''' <summary>
    ''' Function to update a Monitorlist. 
    ''' </summary>
    ''' <param name="MonitorListID"></param>
    ''' <param name="Monitors"></param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Function UpdateMonitorList(ByVal MonitorListID As Integer, ByVal Monitors As ArrayList) As Boolean

    ''' <summary>
    ''' Function to update Monitorlist information
    ''' </summary>
    ''' <param name="MonitorList"></param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Function UpdateMonitorListInfo(ByVal MonitorList As MonitorListInfo) As Boolean

#End Region

#Region "Monitoring "

    ''' <summary>
    ''' Device is a Long here, while most members take a String Device, so callers holding a
    ''' string key must convert it. The result is SNMP_Data rather than a Boolean.
    ''' </summary>
    Function MonitorExist(ByVal Device As Long, ByVal OID As String, ByVal MonagentType As MonitorAgentType, ByVal MonType As MonitorType, ByVal Description As String) As SNMP_Data

    Function ServerLogin(ByVal Username As String, ByVal Password As String) As UserCredential

    ''' <summary>
    ''' UserID is a String here, while the UsrMgmt members take an Integer UserID.
    ''' </summary>
    Function loadRemoteUserProfile(ByVal UserID As String) As UserProfile

    ''' <summary>
    ''' Userid is a String, matching loadRemoteUserProfile rather than the Integer IDs in the
    ''' UsrMgmt members.
    ''' </summary>
    Function saveRemoteUserProfile(ByVal Userid As String, ByVal LocalUserProfile As UserProfile) As Boolean

    Function getServerStats() As ServerStatsData

    Function getServerInfo() As ServerInfoData

    Function getServerDeviceTypes() As mDeviceTypesCollection

    ''' <summary>
    ''' Function to retrieve all devicevendors as a list
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetAllDeviceVendors() As List(Of String)


    Function getServerConfiguration() As ServerConfigurationClass

    ''' <summary>
    ''' Returns SettingsStatus rather than a Boolean.
    ''' </summary>
    Function SaveServerConfiguration(ByVal Configuration As ServerConfigurationClass) As SettingsStatus

    Function getDBErrorCounts() As Integer

    ''' <summary>
    ''' Entries is an Integer, and the result is an untyped Array whose elements callers must
    ''' cast.
    ''' </summary>
    Function getDBErrorCollection(ByVal Entries As Integer) As Array

    Function getLocalDBAvailable() As Boolean

    ''' <summary>
    ''' Returns a Boolean. getDBLogTimerState reads the state back.
    ''' </summary>
    Function setDBLogTimerState(ByVal State As Boolean) As Boolean

    Function getDBLogTimerState() As Boolean

    Function getDBFileQueuePath() As String

    ''' <summary>
    ''' Returns an Integer. getDBLogQueue also returns an Integer, and the signatures alone do
    ''' not separate the two.
    ''' </summary>
    Function getDBFileLogQueue() As Integer

    ''' <summary>
    ''' Returns a String, so callers must parse it before comparing or doing arithmetic.
    ''' </summary>
    Function getDBLastFileQueueTick() As String

    ''' <summary>
    ''' Returns a String, not a number, so callers must parse it before any arithmetic.
    ''' </summary>
    Function getDBFileDataWriteQueueCounter() As String

    ''' <summary>
    ''' Returns a String, not a number, so callers must parse it before any arithmetic.
    ''' </summary>
    Function getDBGlobalReturnFileCounter() As String

    Function getDBLogQueue() As Integer

    Function getDBLogTimerInterval() As Integer

    ''' <summary>
    ''' Interval is an Integer with no unit given. getDBLogTimerInterval returns the same
    ''' Integer form.
    ''' </summary>
    Function SetDBLogTimerInterval(ByVal Interval As Integer) As Boolean

    Function getDBErrorConnectionAttempts() As Integer

    ''' <summary>
    ''' Returns an untyped Array, so callers cast each element.
    ''' </summary>
    Function getDBStatistics() As Array

    ''' <summary>
    ''' Put Dbqueue data to server dbqueue
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function PutDBQueueDataToDBQueue(ByVal QueueData As DbQueueData) As Boolean

    Function setDebugLogFileTimerState(ByVal State As Boolean) As Boolean

    Function getDebugLogQueueCount() As Integer
    ''' <summary>
    ''' Applies the state to all devices at once, with no per-device form in this contract.
    ''' </summary>
    Function setLogfileTimerStateOnAllDevices(ByVal state As Boolean) As Boolean
    ''' <summary>
    ''' Interval is an Integer with no unit given. getLogfileTimerInterval returns it in the
    ''' same form.
    ''' </summary>
    Function setLogfileTimerInterval(ByVal Interval As Integer) As Boolean
    Function getLogfileTimerInterval() As Integer

    ''' <summary>
    ''' Returns an untyped Array.
    ''' </summary>
    Function getServerSyslogWrites() As Array


#End Region

#Region "Device Report functions"
    ''' <summary>
    ''' functions to get usage report data.
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <param name="TimeRange"></param>
    ''' <param name="Time"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getDeviceAvailability(ByVal Device As String, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing) As ReportData

    ''' <summary>
    ''' TimeRange is Last24Hours and Time is DateTime.MinValue when omitted, the same as in
    ''' every report member below that carries a Time parameter.
    ''' </summary>
    Function getDeviceMemoryUsage(ByVal Device As String, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing) As ReportData

    Function getDeviceCpuUsage(ByVal Device As String, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing) As ReportData

    Function getDeviceVirtualMemoryUsage(ByVal Device As String, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing) As ReportData

    ''' <summary>
    ''' MonitorID is an Integer. The TimeRange and Time defaults match the device reports.
    ''' </summary>
    Function getProcessAvailability(ByVal Device As String, ByVal MonitorID As Integer, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing) As ReportData

    Function getProcessMemUsage(ByVal Device As String, ByVal MonitorID As Integer, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing) As ReportData

    Function getProcessCPUUsage(ByVal Device As String, ByVal MonitorID As Integer, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing) As ReportData

    Function getProcessPageFileUsage(ByVal Device As String, ByVal MonitorID As Integer, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing) As ReportData

    Function getProcessVirtualMemUsage(ByVal Device As String, ByVal MonitorID As Integer, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing) As ReportData

    ''' <summary>
    ''' InterfaceID is an Integer here but a Long in getLatestNetworkInterfaceTrafficData.
    ''' InterfaceType is required, ahead of the optional TimeRange and Time.
    ''' </summary>
    Function getInterfaceAvailability(ByVal Device As String, ByVal InterfaceID As Integer, ByVal InterfaceType As SNMP_InterfaceType, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing) As ReportData

    ''' <summary>
    ''' Same required Device, InterfaceID and InterfaceType as getInterfaceAvailability, with
    ''' the same defaults.
    ''' </summary>
    Function getInterfaceBPS(ByVal Device As String, ByVal InterfaceID As Integer, ByVal InterfaceType As SNMP_InterfaceType, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing) As ReportData

    Function getInterfaceBytes(ByVal Device As String, ByVal InterfaceID As Integer, ByVal InterfaceType As SNMP_InterfaceType, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing) As ReportData

    Function getInterfaceErrors(ByVal Device As String, ByVal InterfaceID As Integer, ByVal InterfaceType As SNMP_InterfaceType, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing) As ReportData

    Function getInterfaceDiscards(ByVal Device As String, ByVal InterfaceID As Integer, ByVal InterfaceType As SNMP_InterfaceType, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing) As ReportData

    Function getInterfaceUnicast(ByVal Device As String, ByVal InterfaceID As Integer, ByVal InterfaceType As SNMP_InterfaceType, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing) As ReportData

    Function getInterfaceMulticast(ByVal Device As String, ByVal InterfaceID As Integer, ByVal InterfaceType As SNMP_InterfaceType, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing) As ReportData
#End Region

#Region " SNMP Interface Functions "

    ''' <summary>
    ''' Function to get a device InterfaceInfo By DeviceID and InterfaceID
    ''' </summary>
    ''' <param name="device"></param>
    ''' <param name="InterfaceId"></param>
    ''' <param name="InterfaceType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPGetInterfaceByDevice(ByVal device As String, ByVal InterfaceId As Integer, ByVal InterfaceType As SNMP_InterfaceType) As SNMP_Interface

    ''' <summary>
    ''' Keyed by MonitorID alone, and returns WMI_ProcessData rather than the MonitorData of
    ''' getLatestMonitorData.
    ''' </summary>
    Function getLatestProcessMonitorData(ByVal MonitorID As Integer) As WMI_ProcessData

    ''' <summary>
    ''' Function to retrieve a list of All Interfaces By Device
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPGetAllInterfacesByDeviceAsList(ByVal Device As String) As List(Of SNMP_Interface)

    ''' <summary>
    ''' Function to retrieve a list of interfaces by Admin status and Operational status
    ''' </summary>
    ''' <param name="AdminStatus"></param>
    ''' <param name="OperStatus"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPGetAllInterfacesByStatusAsList(ByVal AdminStatus As Interface_AdminStatus,
                                                ByVal OperStatus As Interface_OperStatus) As List(Of SNMP_Interface_status)


    ''' <summary>
    ''' Function to retrieve a list of interfaces by Admin status and Operational status to show interfaces that are monitored
    ''' </summary>
    ''' <param name="AdminStatus"></param>
    ''' <param name="OperStatus"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPGetAllInterfacesMonitoredByStatusAsList(ByVal AdminStatus As Interface_AdminStatus,
                                                ByVal OperStatus As Interface_OperStatus) As List(Of SNMP_Interface_status)

    ''' <summary>
    ''' Function to retrieve a list of interfaces by CollectStats Integer to show interfaces that are monitored
    ''' </summary>
    ''' <param name="CollectStats"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPGetAllInterfacesMonitoredByCollectStatsAsList(ByVal CollectStats As Integer) As List(Of SNMP_Interface_status)

    ''' <summary>
    ''' Function to retrieve a list of All visible Interfaces By Devices by Alias name
    ''' </summary>
    ''' <param name="AliasName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPGetAllInterfacesByAliasAsList(ByVal AliasName As String, Optional ByVal CollectStats As Tristates = Tristates.TriNull) As List(Of SNMP_Interface_status)

    ''' <summary>
    ''' Function to retrieve a list of All Interfaces By Device with stats data
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPGetAllInterfacesByDeviceAsListWithStats(ByVal Device As String) As List(Of SNMP_Interface_with_stats)


#End Region

#Region " SNMP Monitors "
    Function getLatestMonitorData(ByVal MonitorID As Integer) As MonitorData

    ''' <summary>
    ''' TimeRange is Last24Hours and Time is DateTime.MinValue when omitted.
    ''' </summary>
    Function getMonitorData(ByVal Device As String, ByVal MonitorID As Integer, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing) As ReportData

    Function getMonitorAvailability(ByVal Device As String, ByVal MonitorID As Integer, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing) As ReportData

#End Region


#Region "SNMP CPU"
    '' Get Latest Cpudata for a SNMP Device

    Function getLatestCPUData(ByVal Device As String) As CPUData

    ''' <summary>
    ''' Function to retrieve the latest unixstoragedata
    ''' </summary>
    ''' <param name="MonitorID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getLatestStorageData(ByVal MonitorID As Integer) As StorageData

#End Region

#Region " SNMP Storage Functions "

    ''' <summary>
    ''' Same defaults as the other report members: Last24Hours and DateTime.MinValue.
    ''' </summary>
    Function getStorageUsage(ByVal Device As String, ByVal MonitorID As Integer, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing) As ReportData

    ''' <summary>
    ''' Same arguments and defaults as getStorageUsage, and the same ReportData return type.
    ''' </summary>
    Function getStorageUsageWithTrend(ByVal Device As String, ByVal MonitorID As Integer, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing) As ReportData

    Function getStorageAvailability(ByVal Device As String, ByVal MonitorID As Integer, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As DateTime = Nothing) As ReportData

#End Region

#Region " SNMP CPU Functions "

    ''' <summary>
    ''' Unlike the other usage reports, there is no Time parameter. Only TimeRange is given,
    ''' defaulting to Last24Hours.
    ''' </summary>
    Function getCPUUsage(ByVal Device As String, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours) As ReportData

#End Region

#Region " Get Latest Memdata "
    '' Get Latest Memdata for a SNMP Device

    Function getLatestMemoryData(ByVal Device As String) As MemoryData


#End Region

#Region " Network Interface Traffic "

    ''' <summary>
    ''' InterfaceId is a Long here, while the interface reports and tag members use an Integer.
    ''' Neither parameter has a ByVal keyword, which still means ByVal.
    ''' </summary>
    Function getLatestNetworkInterfaceTrafficData(ByVal Device As String, InterfaceId As Long) As NetworkInterfaceData


#End Region


#Region "Testmode"
    ''' <summary>
    ''' A Sub with no arguments and no result.
    ''' </summary>
    Sub StopCheckFileLogData()
#End Region

#Region " PutFileLogToArchive"
    Function getLogFilesSentToArchive() As List(Of FileLogProperties)
#End Region

#Region " DB Commandtimeout "

    Function getDBCommandTimeout() As Integer

    ''' <summary>
    ''' A Sub, so a rejected value cannot be reported back. Read getDBCommandTimeout to see what
    ''' value is in effect.
    ''' </summary>
    Sub setDBCommandTimeout(ByVal Timeout As Integer)

#End Region

#Region " RetryDBConnectionAttempt "

    ''' <summary>
    ''' Retry the database connection
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function RetryDBConnectionAttempt() As Boolean

#End Region


#Region " Server notgranted DevicesList "

    ''' <summary>
    ''' Returns an untyped Array, so callers cast each element.
    ''' </summary>
    Function getNotGrantedDevicesList() As Array

#End Region

#Region "DNS lookup Client Host to DNS"

    ''' <summary>
    ''' getDNSHostName and GetDNSFromIPAddress both take an IPAddress String and return a
    ''' String. GetIPAddressFromDNS and GetIPAddressFromHostName do the same for a name. The
    ''' signatures do not tell the pairs' members apart.
    ''' </summary>
    Function getDNSHostName(ByVal IPAddress As String) As String

    Function GetIPAddressFromDNS(ByVal DNSName As String) As String

    Function GetDNSFromIPAddress(ByVal IPAddress As String) As String

    Function GetIPAddressFromHostName(ByVal DNSName As String) As String


#End Region

#Region "Get Netrange from Server"

    Function getIPNetRangeByID(ByVal ID As Integer) As ReportInternIPData

    Function UpdateIPNetRange(ByVal Netrange As ReportInternIPData) As Boolean

    ''' <summary>
    ''' Function to set Alert resolution
    ''' </summary>
    ''' <param name="Alertid"></param>
    ''' <param name="Resolution"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SetAlertResolution(ByVal Alertid As String, ByVal Resolution As Integer, Optional ByVal user As String = "") As Boolean

    ''' <summary>
    ''' Function to set Alert resolution
    ''' If answer is yes, Follow up on alert for one day
    ''' </summary>
    ''' <param name="AlertID"></param>
    ''' <param name="Resolution"></param>
    ''' <param name="user"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SetAlertResolutionAcknowledge(ByVal AlertID As String, ByVal Resolution As Integer, Optional ByVal user As String = "") As Boolean


    ''' <summary>
    ''' Function to save AlertView
    ''' </summary>
    ''' <param name="AlertViewName"></param>
    ''' <param name="AlertViewDescription"></param>
    ''' <param name="AlertView"></param>
    ''' <remarks></remarks>
    Sub SaveAlertView(ByVal AlertViewName As String, ByVal AlertViewDescription As String, ByVal AlertView As String)

    ''' <summary>
    ''' Function to Get All AlertViews
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getAllAlertViews() As AlertViewCollection

    ''' <summary>
    ''' DeleteUnderlayingEvents is False unless the caller passes True. DeleteAlerts takes the
    ''' same flag for an array of IDs.
    ''' </summary>
    Function DeleteAlert(ByVal AlertID As String, Optional ByVal DeleteUnderlayingEvents As Boolean = False) As Boolean

    ''' <summary>
    ''' Delete Mulitiple Alerts
    ''' </summary>
    ''' <param name="AlertID"></param>
    ''' <param name="DeleteUnderlayingEvents"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function DeleteAlerts(ByVal AlertID() As String, Optional ByVal DeleteUnderlayingEvents As Boolean = False) As Boolean

    ''' <summary>
    ''' A Sub, so the sender gets no result.
    ''' </summary>
    Sub BroadCastMessage(ByVal msg As String)

    ''' <summary>
    ''' Every implementing class must declare a matching event that implements MessageArrived,
    ''' typed as MessageArrivedHandler.
    ''' </summary>
    Event MessageArrived As MessageArrivedHandler

#End Region

#Region " Cisco PIX Commands "

    ''' <summary>
    ''' An omitted Port arrives as 0, since Nothing for an Integer is 0. An explicit 0 looks the
    ''' same to the implementation.
    ''' </summary>
    Function getPIXConfiguration(ByVal Username As String, ByVal Password As String, ByVal Host As String, Optional ByVal Port As Integer = Nothing) As String

    ''' <summary>
    ''' filename is an empty string when omitted. Port is 0 when omitted, as in the other PIX
    ''' members.
    ''' </summary>
    Function getPIXShowVersion(ByVal Username As String, ByVal Password As String, ByVal Host As String, Optional ByVal filename As String = "", Optional ByVal Port As Integer = Nothing) As String

    ''' <summary>
    ''' Port is 0 when omitted.
    ''' </summary>
    Function getPIXShowInterfaces(ByVal Username As String, ByVal Password As String, ByVal Host As String, Optional ByVal Port As Integer = Nothing) As String

    ''' <summary>
    ''' Port is 0 when omitted.
    ''' </summary>
    Function getPIXShowUser(ByVal Username As String, ByVal Password As String, ByVal Host As String, Optional ByVal Port As Integer = Nothing) As String

    ''' <summary>
    ''' Port is 0 when omitted.
    ''' </summary>
    Function getPIXShowCryptoIsakmp(ByVal Username As String, ByVal Password As String, ByVal Host As String, Optional ByVal Port As Integer = Nothing) As String

    ''' <summary>
    ''' Port is 0 when omitted.
    ''' </summary>
    Function getPIXShowCryptoSa(ByVal Username As String, ByVal Password As String, ByVal Host As String, Optional ByVal Port As Integer = Nothing) As String

    ''' <summary>
    ''' Takes a Device rather than credentials and Host, and returns an untyped Array.
    ''' </summary>
    Function getPIXConnectionStatsCount(ByVal Device As String) As Array

#Region "Write Configuration"

    ''' <summary>
    ''' Has no Port parameter, unlike the other PIX members. TFTP_Server and Filename are
    ''' required strings.
    ''' </summary>
    Function getPIXSaveConfigurationToServer(ByVal Username As String, ByVal Password As String, ByVal Host As String, ByVal TFTP_Server As String, ByVal Filename As String) As String

    ''' <summary>
    ''' Command is a single String. getPIX_Push_CLI takes several commands as an ArrayList.
    ''' </summary>
    Function getPIX_CLI(ByVal Username As String, ByVal Password As String, ByVal Host As String, ByVal Command As String, Optional ByVal Port As Integer = Nothing) As String

    ''' <summary>
    ''' Function to push PIX configuration
    ''' </summary>
    ''' <param name="Username"></param>
    ''' <param name="Password"></param>
    ''' <param name="Host"></param>
    ''' <param name="Command"></param>
    ''' <returns>Configuration</returns>
    ''' <remarks></remarks>
    Function getPIX_Push_CLI(ByVal Username As String, ByVal Password As String, ByVal Host As String, ByVal Command As ArrayList, Optional ByVal WriteToMemory As Boolean = False, Optional ByVal Port As Integer = Nothing) As String

    ''' <summary>
    ''' Function to push PIX configuration to given IP-addresses
    ''' </summary>
    ''' <param name="SelectedDevices"></param>
    ''' <param name="Command"></param>
    ''' <returns>Configuration</returns>
    ''' <remarks></remarks>
    Function getPIX_SelectedDevices_Push_CLI(ByVal SelectedDevices As DeviceSettingsCollection, ByVal Command As ArrayList, Optional ByVal WriteToMemory As Boolean = False) As ArrayList

    ''' <summary>
    ''' Eight positional strings come before the optional Port, so a misordered call compiles.
    ''' FlashLocation is a String here but a FlashFileArea enum in getPIXUploadImage.
    ''' </summary>
    Function getPIXLoadNewFirmwareFromTFTP(ByVal Username As String, ByVal Password As String, ByVal Host As String, ByVal Filename As String, ByVal FlashLocation As String, ByVal DataPath As String, ByVal tftpserver As String, Optional ByVal Port As Integer = Nothing) As String

    ''' <summary>
    ''' Function to get PIX configuration
    ''' </summary>
    ''' <param name="SelectedDevices"></param>
    ''' <returns>Configuration</returns>
    ''' <remarks></remarks>
    Function getPIXSaveSelectedDevicesConfigurationToServer(ByVal SelectedDevices As DeviceSettingsCollection) As ArrayList


    ''' <summary>
    ''' Port is 0 when omitted.
    ''' </summary>
    Function getPIXReload_Noconfirm(ByVal Username As String, ByVal Password As String, ByVal Host As String, Optional ByVal Port As Integer = Nothing) As String

    ''' <summary>
    ''' FlashLocation is a FlashFileArea enum here. Port is 0 when omitted.
    ''' </summary>
    Function getPIXUploadImage(ByVal Username As String, ByVal Password As String, ByVal Host As String, ByVal Filename As String, ByVal FlashLocation As FlashFileArea, Optional ByVal Port As Integer = Nothing) As String

#End Region

#End Region

#Region " Cisco Switch Commands "

    ''' <summary>
    ''' Port is 0 when omitted.
    ''' </summary>
    Function getCiscoSwitchShowInterfaces(ByVal Username As String, ByVal Password As String, ByVal Host As String, Optional ByVal Port As Integer = Nothing) As String

    ''' <summary>
    ''' Port is 0 when omitted.
    ''' </summary>
    Function getCiscoSwitchShowConfiguration(ByVal Username As String, ByVal Password As String, ByVal Host As String, Optional ByVal Port As Integer = Nothing) As String

    ''' <summary>
    ''' Function to Get VLAN configuration on interface and which VLANs are active on a Cisco Switch.
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getCiscoVLANConfiguration(ByVal Device As String) As List(Of SNMP_Interface_VLAN_conf)

    ''' <summary>
    ''' Keyed by Device alone, with no credentials in the signature.
    ''' </summary>
    Function getCiscoActiveVLANS(ByVal Device As String) As List(Of SNMP_vtpVLAN)

    ''' <summary>
    ''' Function to SET an Interface VLAN Access ID
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <param name="IfIndex"></param>
    ''' <param name="VLAN"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function setCiscoAccessVLAN(ByVal Device As String, ByVal IfIndex As Integer, ByVal VLAN As Integer) As SNMP_Data

#End Region

#Region " Debug to file "

    Sub setDebugDBClass(ByVal State As Boolean)

    Sub setDebugDBToFile(ByVal State As Boolean)

    Sub setDebugChartCache(ByVal State As Boolean)

    Function getDebugDBClass() As Boolean

    Function getDebugChartCacheState() As Boolean


#End Region


#Region " SNMP Discovery "

    ''' <summary>
    ''' Function to make a SNMP Discovery
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPDiscovery(ByVal Device As String) As Boolean

    ''' <summary>
    ''' Function to Retrieve all Network interfaces discovered on a Device by SNMP Discovery
    ''' </summary>
    ''' <param name="device"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPGetAllInterfaces(ByVal device As String) As DataSetData

    Function SNMPGetAllInterfacesWithStats(ByVal device As String) As DataSetData

    ''' <summary>
    ''' SNMPInterfaces is an untyped ArrayList, so its element type is not checked at compile
    ''' time.
    ''' </summary>
    Function SNMPAddStatisticsInterfaces(ByVal Device As String, ByVal SNMPInterfaces As ArrayList) As Boolean

    ''' <summary>
    ''' Returns an untyped ArrayList, so callers cast each element.
    ''' </summary>
    Function SNMPGetSelectedInterfaces(ByVal Device As String) As ArrayList

    ''' <summary>
    '''  Re-Discovers all Network Interfaces on Device and Updates All database info
    '''  for the Network Interface if it exists.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPReDiscoverAllInterfaces(ByVal Device As String) As DataSetData

    ''' <summary>
    ''' Re-Discovers all Network Interfaces on Device and Updates All database info
    ''' for the Network Interface if it exists. Returns List of SNMP_Interface
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPReDiscoverAllInterfacesReturnList(ByVal Device As String) As List(Of SNMP_Interface)

    ''' <summary>
    ''' Device is a Long here, while the other interface members take a String Device.
    ''' </summary>
    Function SNMPgetInterfaceDescription(ByVal Device As Long, ByVal InterfaceId As Integer) As String

    ''' <summary>
    ''' snmpversion is declared Int32, the same type as Integer in the other SNMP members.
    ''' </summary>
    Function getSNMPInfo(ByVal Device As String, ByVal ReadCommunity As String, ByVal snmpversion As Int32) As SNMP_SystemInfo

    ''' <summary>
    ''' Function to get SNMPInfo by DeviceID
    ''' </summary>
    ''' <param name="DeviceId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getSNMPInfoByDeviceID(ByVal DeviceId As String) As SNMP_SystemInfo

    ''' <summary>
    ''' Takes both Device and a whole SNMP_Interface object.
    ''' </summary>
    Function UpdateNetworkInterfaceByDevice(ByVal Device As String, ByVal NetworkInterface As SNMP_Interface) As Boolean

    ''' <summary>
    ''' Function to Retrieve all Network interfaces as List discovered on a Device by SNMP Discovery
    ''' </summary>
    ''' <param name="device"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPGetAllInterfaces_StatusByDeviceAsList(ByVal device As String) As List(Of SNMP_Interface_status)

    ''' <summary>
    ''' Function to Discover all LLDP remote neigbours on a Cisco Device
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function DiscoverAllLLDPRemoteInterfaceNeighbours(ByVal DeviceID As String) As List(Of SNMP_LLDP_Interface)

    ''' <summary>
    ''' Function to Discover LLDP Remote Device and Interfaces on Devices by Device ID
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function DiscoverLLDPRemoteNeighboursByDeviceID(ByVal DeviceID As String) As ActionResult

    ''' <summary>
    ''' Function to retrieve a LLDP Remote interfaces by DeviceID and IfIndex
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <param name="IfIndex"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getLLDP_InterfaceByDeviceIDAndIfIndex(ByVal DeviceID As String, ByVal IfIndex As Integer) As SNMP_LLDP_Interface


    ''' <summary>
    ''' Function to retrieve a list of all LLDP remote interface by DeviceID
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getLLDP_InterfacesByDeviceIDAsList(ByVal DeviceID As String) As List(Of SNMP_LLDP_Interface)


    ''' <summary>
    ''' Uses community and version, and returns SNMPWalkCollection.
    ''' SNMPWalkWithDeviceCredentials uses a DeviceCredential and returns a List(Of
    ''' SNMP_Walk_Data).
    ''' </summary>
    Function SNMPWalk(ByVal Device As String, ByVal ReadCommunity As String, ByVal SNMPVersion As Integer) As SNMPWalkCollection

    ''' <summary>
    ''' Timeout and Method are required. OID is passed separately from the credential.
    ''' </summary>
    Function SNMPWalkWithDeviceCredentials(ByVal IPAddress As String,
                                           ByVal OID As String,
                                           ByVal SNMPCredentials As DeviceCredential,
                                           ByVal Timeout As Integer,
                                           ByVal Method As SNMPWalkMethod) As List(Of SNMP_Walk_Data)

    ''' <summary>
    ''' Returns a List(Of SNMP_Walk_Data), not the SNMPWalkCollection of SNMPWalk.
    ''' </summary>
    Function SNMPWalkSubtree2(ByVal Device As String, ByVal ReadCommunity As String, ByVal SNMPVersion As Integer, ByVal OID As String) As List(Of SNMP_Walk_Data)

    ''' <summary>
    ''' OID comes last here, after Timeout, while SNMPWalkWithDeviceCredentials takes OID
    ''' second.
    ''' </summary>
    Function SNMPWalkSubtree2WithDeviceCredentials(ByVal IPAddress As String, ByVal SNMPCredentials As DeviceCredential, ByVal Timeout As Integer, ByVal OID As String) As List(Of SNMP_Walk_Data)

    ''' <summary>
    ''' Function to retrieve a SNMP Get Next
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <param name="OID"></param>
    ''' <param name="SNMPCredential"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPGetNext(ByVal Device As String, ByVal OID As String, ByVal SNMPCredential As DeviceCredential) As SNMP_Walk_Data

    ''' <summary>
    ''' Function to read SNMP Walk 
    ''' </summary>
    ''' <param name="Filename"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function OpenSNMPWalk(ByVal Filename As String) As RemoteFileReturnEvent

    ''' <summary>
    ''' Takes the SNMPWalkCollection form, so a List(Of SNMP_Walk_Data) result must be converted
    ''' before saving.
    ''' </summary>
    Function SaveSNMPWalk(ByVal Device As String, ByVal SNMPWalkData As SNMPWalkCollection) As Boolean

    ''' <summary>
    ''' Version is an Integer, and both community strings are required.
    ''' </summary>
    Function SNMPMonitorTest(ByVal Device As String, ByVal Readcommunity As String, ByVal WriteCommunity As String, ByVal OID As String, ByVal Version As Integer) As SNMP_Data

    ''' <summary>
    ''' Function to Retrieve all SNMP Monitors Loaded
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPGetAllMonitors(ByVal device As String) As DataSetData


    Function SNMPGetAllMonitorsByDevice(ByVal device As String) As DataSetData

    ''' <summary>
    ''' Function to get SNMPLoaded Monitors as a list
    ''' </summary>
    ''' <param name="device"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPGetAllMonitorsByDeviceAsList(ByVal device As String) As List(Of SNMPMonitorConfiguration)

    ''' <summary>
    ''' Function to retrieve all Monitoring as a List of SNMPMonitorConfiguration
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPGetAllMonitorsAsList() As List(Of SNMPMonitorConfiguration)

    ''' <summary>
    ''' Function to retrieve Monitoring from Servers running Configuration by TagID as a List of SNMPMonitorConfiguration
    ''' </summary>
    ''' <param name="TagID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPGetAllMonitorsByTagIDAsList(ByVal TagID As String) As List(Of SNMPMonitorConfiguration)

    ''' <summary>
    ''' MonTypes is a list, so several monitor types can be requested in one call.
    ''' </summary>
    Function SNMPGetAllMonitorsByMonitorTypeAsList(ByVal MonTypes As List(Of MonitorType)) As List(Of SNMPMonitorConfiguration)

    ''' <summary>
    ''' Function to Add a monitor 
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <param name="OID"></param>
    ''' <param name="Description"></param>
    ''' <param name="Interval"></param>
    ''' <param name="Active"></param>
    ''' <param name="Legend"></param>
    ''' <param name="DataType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPAddMonitor(ByVal Device As String,
                            ByVal OID As String,
                            ByVal Description As String,
                            ByVal Interval As Integer,
                            ByVal Active As Boolean,
                            ByVal Legend As String,
                            ByVal DataType As Long) As SNMP_Data

    ''' <summary>
    ''' Function to Add a Monitor
    ''' </summary>
    ''' <param name="SNMPMonitor"> SNMPMonitorConfiguration</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPAddMonitor(ByVal SNMPMonitor As SNMPMonitorConfiguration, Optional ByVal AllowDuplicateMonitor As Boolean = Nothing) As SNMP_Data

    ''' <summary>
    ''' Function to retrieve a monitor
    ''' </summary>
    ''' <param name="device"></param>
    ''' <param name="OID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPGetMonitorByDevice(ByVal device As String, ByVal OID As String) As SNMPMonitorConfiguration

    ''' <summary>
    ''' Returns a Boolean, while SNMPAddMonitor returns SNMP_Data. This form gives the caller
    ''' only success or failure.
    ''' </summary>
    Function SNMPAddMonitorToDevice(ByVal device As String, ByVal snmpmonitor As SNMPMonitorConfiguration) As Boolean

    ''' <summary>
    ''' monitorID is an Integer, while SNMPDeleteMonitor takes a Long ID.
    ''' </summary>
    Function SNMPgetMonitor(ByVal device As String, ByVal monitorID As Integer) As SNMPMonitorConfiguration

    ''' <summary>
    ''' Function to Update SNMP Monitor
    ''' </summary>
    ''' <param name="monitorID"></param>
    ''' <param name="Device"></param>
    ''' <param name="OID"></param>
    ''' <param name="Description"></param>
    ''' <param name="Interval"></param>
    ''' <param name="Active"></param>
    ''' <param name="Legend"></param>
    ''' <param name="DataType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPUpdateMonitor(ByVal monitorID As Integer, ByVal Device As String, ByVal OID As String, ByVal Description As String, ByVal Interval As Integer, ByVal Active As Boolean, ByVal Legend As String, ByVal DataType As Long) As SNMP_Data

    ''' <summary>
    ''' Overload of the SNMPUpdateMonitor form that takes each field separately. This one takes
    ''' the whole configuration, and both return SNMP_Data.
    ''' </summary>
    Function SNMPUpdateMonitor(ByVal SNMPMonitor As SNMPMonitorConfiguration) As SNMP_Data

    ''' <summary>
    ''' Returns a Boolean, unlike the SNMPUpdateMonitor overloads.
    ''' </summary>
    Function SNMPUpdateMonitorOnDevice(ByVal Device As String, ByVal snmpmonitor As SNMPMonitorConfiguration) As Boolean

    ''' <summary>
    ''' Function to Delete SNMP Monitor
    ''' </summary>
    ''' <param name="device"></param>
    ''' <param name="ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPDeleteMonitor(ByVal device As Long, ByVal ID As Long) As Boolean


    ''' <summary>
    ''' Get All Monitors with WARNING status as a List
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPgetAllMonitorsWithStatusWarning() As List(Of MonitorAvailabilityInfo)

    Function SNMPgetMonitorCountsForStatus(ByVal Status As MonitorStatus) As Integer

    ''' <summary>
    ''' ReadCommunity, WriteCommunity and Value are three positional strings, so swapping them
    ''' compiles.
    ''' </summary>
    Function SNMPWriteLocationToDevice(ByVal Device As String, ByVal ReadCommunity As String, ByVal WriteCommunity As String, ByVal Value As String) As SNMP_Data

    ''' <summary>
    ''' Function to Write to SNMPcontact
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <param name="ReadCommunity"></param>
    ''' <param name="WriteCommunity"></param>
    ''' <param name="Value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPWriteContactToDevice(ByVal Device As String, ByVal ReadCommunity As String, ByVal WriteCommunity As String, ByVal Value As String) As SNMP_Data

    ''' <summary>
    ''' Same three-string order as SNMPWriteLocationToDevice.
    ''' </summary>
    Function SNMPWriteSysNameToDevice(ByVal Device As String, ByVal ReadCommunity As String, ByVal WriteCommunity As String, ByVal Value As String) As SNMP_Data

    ''' <summary>
    ''' Takes no community arguments, unlike SNMPWriteLocationToDevice and
    ''' SNMPWriteSysNameToDevice.
    ''' </summary>
    Function SNMPWriteAliasToInterface(ByVal Device As String, ByVal IfIndex As Integer, ByVal IfAlias As String) As SNMP_Data

    ''' <summary>
    ''' Function to enable Interface on Device
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <param name="IfIndex"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPEnableNetworkInterface(ByVal Device As String, ByVal IfIndex As Integer) As SNMP_Data

    ''' <summary>
    ''' Function to disable Interface on Device
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <param name="IfIndex"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPDisableNetworkInterface(ByVal Device As String, ByVal IfIndex As Integer) As SNMP_Data

    ''' <summary>
    ''' Function to get the interface change status
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPgetNetworkConfigurationChangeStatus(ByVal DeviceID As String) As SNMP_NetworkConfigurationStatus

    ''' <summary>
    ''' Returns ActionResult rather than a Boolean.
    ''' </summary>
    Function SNMPRemoveAllInterfacesByDeviceID(ByVal DeviceID As String) As ActionResult

#End Region

#Region "SNMP Memory"

    ''' <summary>
    ''' Get latest SNMP Windows Memorydata
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPgetWindowsMemoryInformation(ByVal Device As String) As MemoryData

    ''' <summary>
    ''' Function to get Latest Unix StorageData
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <param name="StorageDevice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPGetStorageInformation(ByVal Device As String, ByVal StorageDevice As String) As StorageData

    ''' <summary>
    ''' Get lastest Memorydata from SNMP
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPgetLinuxMemoryInformation(ByVal Device As String) As MemoryData

    ''' <summary>
    ''' Function to get SNMPgetMemoryInformation for other devices than windows,linux and cisco
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SNMPgetMemoryInformation(ByVal Device As String) As MemoryData


#End Region

#Region "SNMP ProcessList"
    ''' <summary>
    ''' Keyed by DeviceID, while the SNMP memory members take Device.
    ''' </summary>
    Function SNMPgetUnixProcessList(ByVal DeviceID As String) As List(Of ProcessInfo)
#End Region

    ''' <summary>
    ''' Counts come back as Long.
    ''' </summary>
    Function SNMPGetCountAllOperationalInterfacesUp() As Long

    Function SNMPGetCountAllOperationalInterfacesDown() As Long

    Function SNMPGetCountAllOperationalInterfaces() As Long

    Function SNMPGetCountAllInterfacesMonitored() As Long

    Function SNMPGetCountAllInterfacesNotMonitored() As Long

    ''' <summary>
    ''' VLAN is 0 when omitted. An explicit 0 looks the same.
    ''' </summary>
    Function getSNMP_MacAddresTableAsList(ByVal DeviceID As String, Optional ByVal VLAN As Integer = 0) As List(Of SNMP_MacAddressTable)

    Function getSNMP_IPSLA_Monitors(ByVal Device As String, ByVal ReadCommunity As String, ByVal Version As Integer) As List(Of SNMP_rttMonCtrlAdminTable)

    ''' <summary>
    ''' IPSLAIndex is an Integer. Both community strings are required.
    ''' </summary>
    Function removeSNMP_IPSLA_Monitor(ByVal Device As String, ByVal ReadCommunity As String, ByVal WriteCommunity As String, ByVal Version As Integer, ByVal IPSLAIndex As Integer) As Boolean

    Function AddSNMP_IPSLA_Monitor(ByVal Device As String, ByVal ReadCommunity As String, ByVal WriteCommunity As String, ByVal Version As Integer, ByVal IPSLAMonitor As SNMP_rttMonitor) As SNMP_IPSLAData

    ''' <summary>
    ''' Takes a single Community String, not a read and write pair.
    ''' </summary>
    Function getSNMPRoutingTable(ByVal device As String, ByVal Community As String, ByVal Version As Integer) As SNMPWalkCollection

    Function getSNMPArpTable(ByVal device As String, ByVal Community As String, ByVal Version As Integer) As List(Of SNMP_ipnetToMediaTable)

#Region " File Functions "

    Function OpenMonitorFile(ByVal MonAgentType As MonitorAgentType) As RemoteFileReturnEvent

    ''' <summary>
    ''' The same MonitorAgentType value passed on save must be passed to OpenMonitorFile to read
    ''' the collection back.
    ''' </summary>
    Function SaveMonitorFile(ByVal MonitorCol As SNMPMonitorCollection, ByVal MonAgentType As MonitorAgentType) As RemoteFileReturnEvent

#End Region


#Region "SNMP Monitorfunctions "

    Function getAllLoadedMonitors(ByVal device As String) As SNMPMonitorCollection

    Function getMonitorStatus(ByVal device As String, ByVal monitorid As Integer) As SNMPMonitorConfiguration

    ''' <summary>
    ''' monitorid is an Integer, and Active is required.
    ''' </summary>
    Function setMonitorActive(ByVal Device As String, ByVal monitorid As Integer, ByVal Active As Boolean) As Boolean

#End Region


#Region " Send Test mail "

    ''' <summary>
    ''' Function to send a SMPT testmessage to SMTP server.
    ''' </summary>
    ''' <param name="Sender">string type</param>
    ''' <param name="Message">string type</param>
    ''' <param name="Subject">string type</param>
    ''' <param name="Receiver">string type</param>
    ''' <param name="attachments">string() type array</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Function SendSMTPTestMessage(ByVal Sender As String, ByVal Message As String, ByVal Subject As String, ByVal Receiver As String, ByVal attachments() As String) As Boolean

    ''' <summary>
    ''' Function to discover and add HostResourceMaps to a device.
    ''' </summary>
    ''' <param name="ipaddress">IP address of the host</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Function DiscoverHostResources(ByVal ipaddress As String) As Boolean

#End Region

#Region " Notificationsettings functions "

    ''' <summary>
    ''' Function to retrieve notificationsettings for server
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getNotificationSettingsCollection() As NotificationSettingsCollection

    ''' <summary>
    ''' Every field is required, including Enabled. CreateNotification takes a whole
    ''' NotificationSettings object and returns ActionResult instead.
    ''' </summary>
    Function CreateEmailNotification(ByVal Enabled As Boolean, ByVal Description As String, ByVal MailFrom As String, ByVal MailTo As String, ByVal Subject As String, ByVal EMailBody As String) As Boolean

    Function DeleteNotification(ByVal NotificationID As String) As Boolean

    ''' <summary>
    ''' UserID is a String here, while the UsrMgmt members take an Integer UserID.
    ''' </summary>
    Function CreateSMSNotification(ByVal Enabled As Boolean, ByVal Description As String, ByVal UserID As String, ByVal Message As String) As Boolean

    ''' <summary>
    ''' Update a SMS Notification
    ''' </summary>
    ''' <param name="NotificationID"></param>
    ''' <param name="Enabled"></param>
    ''' <param name="Description"></param>
    ''' <param name="UserID"></param>
    ''' <param name="Message"></param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Function UpdSMSNotification(ByVal NotificationID As String, ByVal Enabled As Boolean, ByVal Description As String, ByVal UserID As String, ByVal Message As String) As Boolean

    ''' <summary>
    ''' Function to send Testmessage
    ''' </summary>
    ''' <param name="UserID"></param>
    ''' <param name="Message"></param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Function TstSMSNotification(ByVal UserID As String, ByVal Message As String) As Boolean

    ''' <summary>
    ''' Function to send SMS Message
    ''' </summary>
    ''' <param name="MobileNumber"></param>
    ''' <param name="Message"></param>
    ''' <returns>ActionResult</returns>
    ''' <remarks></remarks>
    Function Send_SMSMessage(ByVal MobileNumber As String, ByVal Message As String) As ActionResult

    ''' <summary>
    ''' Function to update MailNotification
    ''' </summary>
    ''' <param name="NotificationID"></param>
    ''' <param name="Enabled"></param>
    ''' <param name="Description"></param>
    ''' <param name="MailFrom"></param>
    ''' <param name="MailTo"></param>
    ''' <param name="Subject"></param>
    ''' <param name="EmailBody"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function UpdMailNotification(ByVal NotificationID As String, ByVal Enabled As Boolean, ByVal Description As String, ByVal MailFrom As String, ByVal MailTo As String, ByVal Subject As String, ByVal EmailBody As String) As Boolean

    ''' <summary>
    ''' Function to Create a Notification
    ''' </summary>
    ''' <param name="Notification"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function CreateNotification(ByVal Notification As NotificationSettings) As ActionResult

    ''' <summary>
    ''' Function to update a Notification
    ''' </summary>
    ''' <param name="Notification"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function UpdateNotification(ByVal Notification As NotificationSettings) As ActionResult


    ''' <summary>
    ''' Function to send Testmessage to MSTeams Channel
    ''' </summary>
    ''' <param name="NotificationID"></param>
    ''' <param name="Message"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function TstMSTeamsNotification(ByVal NotificationID As String, ByVal Message As String) As ActionResult

    ''' <summary>
    ''' Function to send Testmessage to Slack
    ''' </summary>
    ''' <param name="NotificationID"></param>
    ''' <param name="Message"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function TstSlackNotification(NotificationID As String, Message As String) As ActionResult
#End Region

#Region "IP Net Range Report functions"
    Function getFirstLastStatsData(ByVal device As String) As String

    ''' <summary>
    ''' IPnetStart and IPnetEnd are both strings, so swapping them compiles.
    ''' </summary>
    Function CreateIPnetRange(ByVal device As String, ByVal description As String, ByVal IPnetStart As String, ByVal IPnetEnd As String) As Boolean

    Function GetIPNetRangesFromDevice(ByVal device As String) As DataSetData

    Function GetAllIPNetRanges() As ReportIPnetCollection

    ''' <summary>
    ''' IPnetID is an Integer, while getIPNetRangeByID takes an Integer ID too.
    ''' </summary>
    Function DeleteIPnet(ByVal IPnetID As Integer) As Boolean
#End Region

#Region " Remote Management funtions "

    Function RemoteManagement_UploadFileToServer(ByVal Server As String, Username As String, Password As String, Filename As String) As Boolean

#End Region

#Region " Usermgmt "

    Function UsrMgmtgetAllUsers() As DataSetData

    ''' <summary>
    ''' Function to get usermanagement users as List(of usersettings
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function UsrMgmtgetAllUsersList() As List(Of UserSettings)

    Function UsrMgmtgetAllUsersEmail() As DataSetData

    ''' <summary>
    ''' UserID is an Integer and the result is DataSetData. UsrMgmt_getUsersettingsByUsername
    ''' returns a typed UserSettings instead.
    ''' </summary>
    Function UsrMgmt_getUser(ByVal UserID As Integer) As DataSetData

    ''' <summary>
    ''' Function to get usersettings object by a given Username
    ''' </summary>
    ''' <param name="UserName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function UsrMgmt_getUsersettingsByUsername(ByVal UserName As String) As UserSettings

    ''' <summary>
    ''' UserRole is a plain Integer. UsrMgmt_getUserRoles returns the roles as DataSetData.
    ''' ChangePassword is required.
    ''' </summary>
    Function UsrMgmtAddUser(ByVal UserName As String, ByVal Password As String, ByVal FirstName As String, ByVal LastName As String, ByVal Email As String, ByVal MobileNr As String, ByVal UserRole As Integer, ByVal ChangePassword As Boolean) As Boolean

    ''' <summary>
    ''' Same field order as UsrMgmtAddUser with UserID in front.
    ''' </summary>
    Function UsrMgmtupdateUser(ByVal UserID As Integer, ByVal UserName As String, ByVal Password As String, ByVal FirstName As String, ByVal LastName As String, ByVal Email As String, ByVal MobileNr As String, ByVal UserRole As Integer, ByVal ChangePassword As Boolean) As Boolean

    Function UsrMgmtDeleteUser(ByVal UserID As Integer) As Boolean

    Function UsrMgmtcheckUserIDExist(ByVal UserID As Integer) As Boolean

    Function UsrMgmt_checkUsernameExist(ByVal Username As String) As Boolean

    Function UsrMgmt_getUserRoles() As DataSetData

#End Region

#Region "Password"
    ''' <summary>
    ''' UserId is an Integer, and neither parameter has a ByVal keyword, which still means
    ''' ByVal.
    ''' </summary>
    Function UsrMgmt_changePassword(UserId As Integer, Password As String) As Boolean

#End Region

#Region " Collect ReportData from server  "

    Function getChartCacheData(ByVal ReportToken As String) As ReportData

    Function setChartCacheListdataOnServer(ByVal data As ChartCacheListData) As Boolean

    Function getchartCacheListDataFromServer(ByVal charttoken As String) As ChartCacheListData

    ''' <summary>
    ''' Returns an untyped ArrayList, so callers cast each element.
    ''' </summary>
    Function getChartCacheListFromServer() As ArrayList

    Function getChartCacheConfListFromServer() As ChartCacheConfCollection

    ''' <summary>
    ''' Returns a String rather than a Boolean.
    ''' </summary>
    Function AddDashboardObjectToCacheList(ByVal DashboardObject As ChartCacheConf) As String

    Function getChartCacheConfFromServer(ByVal DashboardCacheID As String) As ChartCacheConf

    Function RemoveDashboardObjectFromCacheList(ByVal DashboardID As String) As Boolean

    ''' <summary>
    ''' Returns a Long. Its unit is not named in the signature.
    ''' </summary>
    Function getChartQyeryTime(ByVal Reporttoken As String) As Long

    Function UpdateChartCacheConfOnServer(ByVal DashboardConf As ChartCacheConf) As Boolean

    ''' <summary>
    ''' Function to save reportcollection on server
    ''' </summary>
    ''' <param name="data"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SaveReportDataCollection(ByVal data As ReportDataCollection) As Boolean

    ''' <summary>
    ''' Function to open reportcollection from server
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function OpenReportDataCollection() As ReportDataCollection

    ''' <summary>
    ''' Function to open reportcollection
    ''' </summary>
    ''' <param name="ReportCollectionName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function OpenReportDataCollection(ByVal ReportCollectionName As String) As ReportDataCollection

    ''' <summary>
    ''' Function to open reportcollectionHeader of Server
    ''' </summary>
    ''' <param name="ReportCollectionName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function OpenReportDataCollectionHeader(ByVal ReportCollectionName As String) As ReportDataCollectionHeader

    Function SaveReportDataCollectionHeader(ByVal data As ReportDataCollectionHeader) As Boolean

    Function DeleteReportCollectionHeaderFile(ByVal reportid As String) As Boolean

#End Region

#Region " Clear all statistics "

    ''' <summary>
    ''' A Sub with no arguments, so the caller gets no result.
    ''' </summary>
    Sub ClearAllStatistics()

#End Region

#Region " Show Dataqueuebuffer "

    ''' <summary>
    ''' Returns an untyped Array.
    ''' </summary>
    Function getDBQueueBufferStatistics() As Array

    Function getDBQueueFileDataCounter() As Long

    Sub SetDBQueueFileDataCounter(ByVal CounterTicks As Long)

#End Region

#Region "Querycounter"

    ''' <summary>
    ''' Function to get the Syslogserver query counter
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getQueuecounter() As Long

    ''' <summary>
    ''' Function to set the Syslogserver query counter
    ''' </summary>
    ''' <param name="Counter"></param>
    ''' <remarks></remarks>
    Sub setQueuecounter(ByVal Counter As Long)

#End Region

#Region "Report Spaceused"

    Function getSpaceUsed() As DataSetData

#End Region

#Region " Scheduler "

    ''' <summary>
    ''' Function to Retrieve and Save from Archivereports from database 
    ''' </summary>
    ''' <param name="ReportGuid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetArchivedReportData(ByVal ReportGuid As String) As ReportData

    ''' <summary>
    ''' Function to delete Archived Report from database
    ''' </summary>
    ''' <param name="reportid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function DeleteArchivedReportData(ByVal reportid As String) As Boolean

    ''' <summary>
    ''' Function to Put a report SQL-query to Schedule Manager (SQLReportManager)
    ''' </summary>
    ''' <param name="SchSettings"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function PutReportToSchedule(ByVal SchSettings As ScheduleSettings) As Boolean

    ''' <summary>
    ''' Page and PageSize arrive as 0 when omitted, since Nothing for an Integer is 0, so an
    ''' omitted page and an explicit 0 look alike. The remaining string parameters are empty
    ''' strings when omitted.
    ''' </summary>
    Function GetDataset(ByVal sqlString As String, Optional ByVal Page As Integer = Nothing, Optional ByVal PageSize As Integer = Nothing, Optional ByVal SQLCountString As String = "", Optional ByVal DataSetTableName As String = "", Optional ByVal SQLCreateString As String = "") As DataSetData

    ''' <summary>
    ''' Function to return DatasetData with reportdata from a SQL-query on database
    ''' </summary>
    ''' <param name="sqlString"></param>
    ''' <param name="Page"></param>
    ''' <param name="PageSize"></param>
    ''' <param name="SQLCountString"></param>
    ''' <param name="DataSetTableName"></param>
    ''' <param name="SQLCreateString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetDataSetReport(ByVal sqlString As String, Optional ByVal Page As Integer = Nothing, Optional ByVal PageSize As Integer = Nothing, Optional ByVal SQLCountString As String = "", Optional ByVal DatasetTableName As String = "", Optional ByVal SQLCreateString As String = "", Optional ByVal recentreportdata As ReportData = Nothing) As DataSetData


    ''' <summary>
    ''' Function to Retrieve Reportdata as dataset by reportdata containing SQL query.
    ''' </summary>
    ''' <param name="recentreportdata"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetDataSetReport(ByVal recentreportdata As ReportData) As DataSetData

    ''' <summary>
    ''' Takes a header and returns one. Callers read the outcome from the return value.
    ''' </summary>
    Function GetDataSetReports(ByVal recentReportDataCollection As ReportDataCollectionHeader) As ReportDataCollectionHeader

    ''' <summary>
    ''' Returns an Integer type code with no enum in the signature.
    ''' </summary>
    Function GetArchivedReportDataType(ByVal ReportGuid As String) As Integer

    Function GetArchivedReportDataCollectionHeader(ByVal ReportGuid As String) As ReportDataCollectionHeader

    Function getRemoteReportCollectionDirFiles() As List(Of ReportDataCollectionHeaderFile)

#End Region

#Region " Calls from LSS"

    ''' <summary>
    ''' Function to get File logProperties 
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getLogFileProperties(ByVal Device As String) As FileLogProperties
#End Region

#Region " Syslogqueue "

    Function getInputSyslogQueueCount() As Integer

    Function getInputInnerSyslogQueueCount() As Integer

#End Region

#Region " Put LogFile to archivedir and update Log-status to archived "

    Function PutLogFileToArchive(ByVal Device As String, ByVal Filename As String) As RemoteFileReturnEvent

    ''' <summary>
    ''' device is a Long here, while PutLogFileToArchive and getLogFileProperties take a String
    ''' Device.
    ''' </summary>
    Function getAllLogfilesByDevice(ByVal device As Long) As DataSetData
    ''' <summary>
    ''' Function to retrieve a list of logfiles by given device
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getAllLogfilesByDeviceByList(ByVal Device As Long) As List(Of LogfileArchiveStatus)

#End Region


#Region " Traceroute "
    ''' <summary>
    ''' Function to trace a route
    ''' </summary>
    ''' <param name="Host"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Traceroute(ByVal Host As String, ByVal Timeout As Integer, ByVal Ttl As Integer) As String

    ''' <summary>
    ''' Returns a String, like Traceroute. Timeout and Ttl are required Integers.
    ''' </summary>
    Function Ping(ByVal Host As String, ByVal Timeout As Integer, ByVal Ttl As Integer) As String

    ''' <summary>
    ''' Function to ping device by DeviceID   
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <param name="Timeout"></param>
    ''' <param name="Ttl"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function PingByDeviceID(ByVal DeviceID As String, ByVal Timeout As Integer, ByVal Ttl As Integer) As String

#End Region

#Region "Scheduler"

    ''' <summary>
    ''' A Sub, so it returns nothing to the caller. getschedules is the member that returns a
    ''' ScheduleSettingsCollection.
    ''' </summary>
    Sub getScheduleList()

    ''' <summary>
    ''' ScheduleID comes after Settings here, while the other schedule members take ScheduleID
    ''' alone.
    ''' </summary>
    Function UpdateScheduleSettings(ByVal Settings As ScheduleSettings, ByVal ScheduleID As String) As Boolean

    ''' <summary>
    ''' Function to retrieve Scheduledsettings
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getschedules() As ScheduleSettingsCollection

    Function StartSchedule(ByVal ScheduleID As String) As Boolean

    Function StopSchedule(ByVal ScheduleID As String) As Boolean

    Function DeleteSchedule(ByVal ScheduleID As String) As Boolean

    Function RunnowSchedule(ByVal ScheduleID As String) As Boolean

    Function getScheduleSettings(ByVal ScheduleID As String) As ScheduleSettings

    ''' <summary>
    ''' Returns ScheduleActionResult, while PutReportToSchedule with the same ScheduleSettings
    ''' type returns a Boolean.
    ''' </summary>
    Function AddSchedule(ByVal SchSettings As ScheduleSettings) As ScheduleActionResult

#End Region

#Region "Remoteevent from validator"

    ''' <summary>
    ''' A Sub. Parameter order is Device, inEvent, UtcTime, Indate, unlike AgentSendEvent, which
    ''' puts utctime and indate before inEvent.
    ''' </summary>
    Sub remotePutEvent(ByVal Device As String, ByVal inEvent As String, ByVal UtcTime As Long, ByVal Indate As DateTime)

#End Region

#Region "Device exist"

    Function deviceExist(ByVal Device As String) As Boolean

    ''' <summary>
    ''' Keyed by DeviceID, while deviceExist takes Device. Both are strings.
    ''' </summary>
    Function deviceIDExist(ByVal DeviceID As String) As Boolean

#End Region

#Region "Enter/Exit Maintenance mode functions"
    ''' <summary>
    ''' Scheduled is required. ScheduledDateTime arrives as DateTime.MinValue when omitted, and
    ''' Description and Username as empty strings.
    ''' </summary>
    Function Maint_DeviceEnterMaintenanceMode(ByVal Device As String, ByVal Scheduled As Boolean, Optional ByVal ScheduledDateTime As DateTime = Nothing, Optional ByVal Description As String = "", Optional ByVal Username As String = "") As Boolean

    ''' <summary>
    ''' Username is an empty string when omitted.
    ''' </summary>
    Function Maint_DeviceExitMaintenanceMode(ByVal Device As String, Optional ByVal Username As String = "") As Boolean

    Function Maint_DeviceMaintenanceScheduled(ByVal Device As String) As Boolean

    ''' <summary>
    ''' Returns a plain DateTime, so the state of no schedule has to be expressed as some
    ''' DateTime value.
    ''' </summary>
    Function Maint_DeviceMaintenanceScheduledDateTime(ByVal Device As String) As DateTime

    ''' <summary>
    ''' Function to Enter Maintenancemode
    ''' </summary>
    ''' <param name="DeviceGroups"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Maint_EnterMaintenanceModeByDeviceGroups(ByVal DeviceGroups As List(Of Integer), ByVal Scheduled As Boolean, Optional ByVal ScheduledDateTime As DateTime = Nothing, Optional ByVal Description As String = "", Optional ByVal Username As String = "") As Boolean

    ''' <summary>
    ''' Function to Exit Maintenancemode
    ''' </summary>
    ''' <param name="DeviceGroups"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Maint_ExitMaintenanceModeByDeviceGroups(ByVal DeviceGroups As List(Of Integer), Optional ByVal Username As String = "") As Boolean


    ''' <summary>
    ''' Function to Enter Maintenance mode by a given Device IP Affress
    ''' </summary>
    ''' <param name="DeviceIP"></param>
    ''' <param name="Description"></param>
    ''' <param name="Scheduled"></param>
    ''' <param name="Username"></param>
    ''' <param name="ScheduledDateTime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Maint_DeviceEnterMaintenanceModeByDeviceIP(ByVal DeviceIP As String, Optional ByVal Username As String = "", Optional ByVal Description As String = "", Optional ByVal Scheduled As Boolean = Nothing, Optional ByVal ScheduledDateTime As DateTime = Nothing) As ActionResult
    ''' <summary>
    ''' Function to Enter Maintenance mode by a given DeviceID
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <param name="Description"></param>
    ''' <param name="Scheduled"></param>
    ''' <param name="Username"></param>
    ''' <param name="ScheduledDateTime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Maint_DeviceEnterMaintenanceModeByDeviceID(ByVal DeviceID As String, Optional ByVal Username As String = "", Optional ByVal Description As String = "", Optional ByVal Scheduled As Boolean = Nothing, Optional ByVal ScheduledDateTime As DateTime = Nothing) As ActionResult

    ''' <summary>
    ''' Function to Enter Maintenance mode by a given Devicename
    ''' </summary>
    ''' <param name="DeviceName"></param>
    ''' <param name="Description"></param>
    ''' <param name="Scheduled"></param>
    ''' <param name="Username"></param>
    ''' <param name="ScheduledDateTime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Maint_DeviceEnterMaintenanceModeByDeviceName(ByVal DeviceName As String, Optional ByVal Username As String = "", Optional ByVal Description As String = "", Optional ByVal Scheduled As Boolean = Nothing, Optional ByVal ScheduledDateTime As DateTime = Nothing) As ActionResult


    ''' <summary>
    ''' Function to Exit Maintenance mode by a given Device IP Address
    ''' </summary>
    ''' <param name="DeviceIP"></param>
    ''' <param name="Username"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Maint_DeviceExitMaintenanceModeByDeviceIP(ByVal DeviceIP As String, Optional ByVal Username As String = "") As ActionResult

    ''' <summary>
    ''' Function to Exit Maintenance mode by a given DeviceID
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <param name="Username"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Maint_DeviceExitMaintenanceModeByDeviceID(ByVal DeviceID As String, Optional ByVal Username As String = "") As ActionResult

    ''' <summary>
    ''' Function to Exit Maintenance mode by a given Devicename
    ''' </summary>
    ''' <param name="DeviceName"></param>
    ''' <param name="Username"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Maint_DeviceExitMaintenanceModeByDeviceName(ByVal DeviceName As String, Optional ByVal Username As String = "") As ActionResult

    ''' <summary>
    ''' Function to retrieve if the device is in maintenance mode by a given IP address.
    ''' </summary>
    ''' <param name="IPAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Maint_isDeviceInMaintenanceModeByIPAddress(IPAddress As String) As ActionResult

    ''' <summary>
    ''' Function to retrieve if the device is in maintenance mode by a given DeviceID
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Maint_isDeviceInMaintenanceModeByDeviceID(DeviceID As String) As ActionResult

    ''' <summary>
    ''' Function to retrieve if the device is in maintenance mode by a given DeviceName
    ''' </summary>
    ''' <param name="DeviceName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Maint_isDeviceInMaintenanceModeByDeviceName(DeviceName As String) As ActionResult

    ''' <summary>
    ''' Function to allow Syslogserver to Manage Device
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Mgmt_EnableManagement(ByVal Device As String) As Boolean

    ''' <summary>
    ''' Function to Disable Syslogserver to Manage Device
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Mgmt_DisableManagement(ByVal Device As String) As Boolean

#End Region

#Region "Save Monitor definition to server file by deviceimportDefinition Header file"

    ''' <summary>
    ''' Function to Save Monitor Definition Collection to Server File.
    ''' </summary>
    ''' <param name="DefId"></param>
    ''' <param name="MonList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SaveMonitorDefinitionCollectionHeader(ByVal DefId As String, ByVal MonList As MonitorDefinitionCollectionHeader) As Boolean

    ''' <summary>
    ''' Function to save Monitor Definition Header Collection file on Server 
    ''' </summary>
    ''' <param name="MonList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SaveMonitorDefinitionCollectionHeader(ByVal MonList As MonitorDefinitionCollectionHeader) As RemoteFileReturnEvent

    ''' <summary>
    ''' Function to get Server files for Monitor Definition Collection
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getRemoteMonitorDefinitionDirFiles() As List(Of MonitorDefinitionCollectionHeaderFile)

    ''' <summary>
    ''' Function to open Monitor Definition Collection file from Server
    ''' </summary>
    ''' <param name="Filename"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function OpenMonitorDefinitionCollectionHeader(ByVal Filename As String) As RemoteFileReturnEvent

    ''' <summary>
    ''' Function to delete Monitor Definition Collection file from Server
    ''' </summary>
    ''' <param name="DefId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function DeleteMonitorDefinitionCollectionHeader(ByVal DefId As String) As RemoteFileReturnEvent

#End Region

#Region " Device Credentials "

    ''' <summary>
    ''' Function to create a Device Credential on Syslogserver
    ''' </summary>
    ''' <param name="Credential"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function CreateDeviceCredential(ByVal Credential As DeviceCredential) As Boolean

    ''' <summary>
    ''' Function to update Credential
    ''' </summary>
    ''' <param name="Credential"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function UpdateDeviceCredential(ByVal Credential As DeviceCredential) As Boolean

    ''' <summary>
    ''' Function to Delete Credential
    ''' </summary>
    ''' <param name="DeviceCredentialID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function DeleteDeviceCredential(ByVal DeviceCredentialID As String) As Boolean

    ''' <summary>
    ''' Function to retrieve a List of All Devicecredentials
    ''' </summary>
    ''' <returns>List of DeviceCredencial</returns>
    ''' <remarks></remarks>
    Function GetAllDeviceCredentials() As List(Of DeviceCredential)

    ''' <summary>
    ''' Keyed by a String DeviceCredentialID, the same one DeleteDeviceCredential takes.
    ''' </summary>
    Function GetDeviceCredential(ByVal DeviceCredentialID As String) As DeviceCredential

#End Region

#Region " VMware functions "

    Function VMwareGetStorageInformation(ByVal Device As String, ByVal StorageDevice As String) As StorageData

    Function VMwareTestCredentials(ByVal Device As String, ByVal Credentials As DeviceCredential) As SNMP_Data

    Function vm_ConnectVirtualInfrastructureConnectionToVirtualInfrastructure(ByVal vmInfrastructureID As String) As VMActionResult

    Function vm_AddvmInfrastructureConfiguration(ByVal vmConfiguration As vmInfrastructureConfiguration) As Boolean

    Function vm_DeletevmInfrastructureConfiguration(ByVal vmInfrastructureID As String) As Boolean

    Function vm_UpdatevmInfrastructureConfiguration(ByVal vmConfiguration As vmInfrastructureConfiguration) As Boolean

    Function vm_getAllvmInfrastructureConfigurations() As List(Of vmInfrastructureConfiguration)

    Function vm_getvmInfrastructureConfigurationInfoList() As List(Of vmInfrastructureConnectionInfo)

    Function vm_checkIfInfrastructureIDExistInConnectionsList(ByVal vmInfrastructureID As String) As Boolean

    ''' <summary>
    ''' vmState is an empty string when omitted.
    ''' </summary>
    Function vm_DiscoverVMsFromVirtualInfrastructureConnection(ByVal VirtualInfrastructureID As String, Optional ByVal vmState As String = "") As List(Of vmGuest)

    Function vm_DiscoverHostsFromVirtualInfrastructureConnection(ByVal VirtualInfrastructureID As String) As List(Of vmHost)

    Function vm_DiscoverVirtualResourcesFromVirtualInfrastructureConnection(ByVal VirtualInfrastructureID As String) As VMActionResult

    Function vm_AddInfrastructureDevice(ByVal VirtualInfrastructureDevice As vmInfrastructureDevice) As Boolean

    Function vm_DeleteInfrastructureDeviceByDeviceID(ByVal DeviceID As String) As Boolean

    Function vm_getInfrastructureDeviceByDeviceID(ByVal DeviceID As String) As vmInfrastructureDevice

    Function vm_getInfrastructureDeviceByInstanceUUID(ByVal InstanceUUID As String) As vmInfrastructureDevice

    Function vm_getInfrastructureDevicesByVirtualInfrastructureID(ByVal vmInfrastructureID As String) As List(Of vmInfrastructureDevice)

    Function vm_getInfrastructureHostsByVirtualInfrastructureID(ByVal vmInfrastructureID As String) As List(Of vmInfrastructureHost)

    ''' <summary>
    ''' Four positional strings, DeviceID, InstanceUUID, vmInfrastructureID and CredentialID, so
    ''' a misordered call compiles.
    ''' </summary>
    Function vm_UpdateInfrastructureDevice(ByVal DeviceID As String, ByVal InstanceUUID As String, ByVal vmInfrastructureID As String, ByVal CredentialID As String) As Boolean

    Function vm_UpdatevmInfrastructureDeviceByInstanceUUIDAndInfrastructureID(ByVal vDevice As vmInfrastructureDevice) As Boolean

    Function vm_UpdatevmInfrastructureHostByInstanceUUIDAndInfrastructureID(ByVal vDevice As vmInfrastructureHost) As Boolean

    Function vm_getInfrastructureHostByDeviceID(ByVal DeviceID As String) As vmInfrastructureHost

    Function vm_getInfrastructureDatastoresByVirtualInfrastructureID(ByVal vmInfrastructureID As String) As List(Of vmInfrastructureDatastore)

    Function vm_getInfrastructureDatastoreByVirtualInfrastructureIDAndMoref(ByVal vmInfrastructureID As String, ByVal DatastoreMoref As String) As vmInfrastructureDatastore

    Function vm_getInfrastructureNetworksByVirtualInfrastructureID(ByVal vmInfrastructureID As String) As List(Of vmNetwork)

    Function vm_getInfrastructureGuestSnapshotsByVirtualInfrastructureID(ByVal vmInfrastructureID As String) As List(Of vmSnapshotInfo)

    Function vm_checkIfExistInfrastructureDeviceByInstanceUUID(ByVal InstanceUUID As String) As VMActionResult

    Function vm_checkIfExistInfrastructureDeviceByDeviceID(ByVal DeviceID As String) As VMActionResult

    Function vm_checkIfExistInfrastructureHostByInstanceUUID(ByVal InstanceUUID As String) As VMActionResult

    Function vm_checkIfInfrastructureHostIsMappedByInstanceUUID(ByVal InstanceUUID As String) As Boolean

    Function vm_checkIfInfrastructureDeviceIsMappedByInstanceUUID(ByVal InstanceUUID As String) As VMActionResult

    Function vm_MapInfrastructureHostToDeviceID(ByVal vmHostDevice As vmInfrastructureHost) As Boolean

    Function vm_MapInfrastructureDeviceToDeviceID(ByVal vmDevice As vmInfrastructureDevice) As Boolean

    Function vm_RemoveMappingFromInfrastructureDevice(ByVal vmdevice As vmInfrastructureDevice) As Boolean

    Function vm_RemoveMappingFromInfrastructureHost(ByVal vmdevice As vmInfrastructureHost) As Boolean

    Function vm_checkIfExistInfrastructureHostByDeviceID(ByVal DeviceID As String) As Boolean

    Function vm_RestartvmGuestByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String) As Boolean

    Function vm_PowerOnvmGuestByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String) As Boolean

    Function vm_ShutdownvmGuestByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String) As Boolean

    Function vm_PowerOffvmGuestByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String) As Boolean

    Function vm_SuspendvmGuestByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String) As Boolean

    Function vm_getvmGuestInfoStateByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String) As vmGuestInfoState

    Function vm_getvmGuestFamilyByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String) As VMActionResult

    Function vm_getvmGuestByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String) As vmGuest

    Function vm_getvmHostByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String) As vmHost

    Function vm_getvmHostByMoRef(ByVal vmInfrastructureID As String, ByVal moRef As String) As vmHost

    Function vm_AddInfrastructureHost(ByVal VirtualInfrastructureHost As vmInfrastructureHost) As Boolean

    Function vm_DeleteInfrastructureHostByDeviceID(ByVal DeviceID As String) As Boolean

    Function vm_getvmHostHardwareHealthSensorsByHostUUID(ByVal vmInfrastructureID As String, ByVal HostUUID As String) As List(Of vmHostHardwareHealthSensor)

    Function vm_getvmHostHardwareHealthStatusByHostUUID(ByVal vmInfrastructureID As String, ByVal HostUUID As String) As VMActionResult

    Function vm_getvmHostAvailabilityStatus(ByVal vmInfrastructureID As String, ByVal HostUUID As String) As SNMP_Data

    Function vm_RemoveMarkForDeleteByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String) As VMActionResult

    Function vm_DeleteDeviceMarkedForDeleteByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String) As VMActionResult

    ''' <summary>
    ''' The first parameter is InfrastructureID, passed first as in the vm_ members.
    ''' </summary>
    Function vmgetCurrentSnapshotInfoByInstanceUUID(ByVal InfrastructureID As String, ByVal InstanceUUID As String) As List(Of vmSnapshotInfo)

    Function vm_checkIfDirExistInvmGuestByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal Dir As String, ByVal Credential As DeviceCredential) As VMActionResult

    Function vm_createDirectoryInvmGuestByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal DirectoryPath As String, ByVal CreateParentDirectories As Boolean, ByVal Credential As DeviceCredential) As VMActionResult

    Function vm_deleteDirectoryInvmGuestByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal DirectoryPath As String, ByVal DeleteRecursive As Boolean, ByVal Credential As DeviceCredential) As VMActionResult

    Function vm_checkIfFileExistInvmGuestByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal Dir As String, ByVal Credential As DeviceCredential) As VMActionResult

    Function vm_DeleteFileInvmGuestByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal FilePath As String, ByVal Credential As DeviceCredential) As VMActionResult

    ''' <summary>
    ''' Credential comes before FilePath here, while the other guest file members take the path
    ''' before Credential.
    ''' </summary>
    Function vm_getFileListInGuestByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal Credential As DeviceCredential, ByVal FilePath As String) As List(Of String)

    ''' <summary>
    ''' Files is a List(Of String), and PathInGuest comes after it.
    ''' </summary>
    Function vm_UploadFilesToGuestByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal Files As List(Of String), ByVal PathInGuest As String, ByVal Credential As DeviceCredential) As VMActionResult

    Function vm_DownloadFilesFromGuestByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal DownloadFiles As List(Of String), ByVal DownloadPath As String, ByVal Credential As DeviceCredential) As VMActionResult

    Function vm_UploadFilesToVirtualMachineFromServerByInstanceUUID(ByVal vmInfrastructureID As String, ByVal vmInstanceUUID As String, ByVal ServerPath As String, ByVal PathInguest As String, ByVal Credential As DeviceCredential) As VMActionResult

    Function vm_StartWindowsServiceInvmGuestByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal WindowsServiceName As String, ByVal Credential As DeviceCredential) As VMActionResult

    Function vm_StopWindowsServiceInvmGuestByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal WindowsServiceName As String, ByVal Credential As DeviceCredential) As VMActionResult

    ''' <summary>
    ''' Credential comes before Path, Arguments and WorkingDirectory.
    ''' </summary>
    Function vm_RunProcessInGuestByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal Credential As DeviceCredential, ByVal Path As String, ByVal Arguments As String, ByVal WorkingDirectory As String) As VMActionResult

    ''' <summary>
    ''' Same argument order as vm_RunProcessInGuestByInstanceUUID.
    ''' </summary>
    Function vm_StopProcessInGuestByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal Credential As DeviceCredential, ByVal Path As String, ByVal Arguments As String, ByVal WorkingDirectory As String) As VMActionResult

    Function vm_getAllRunningProcessesInGuestByInstanceUUID(ByVal vmInfrastructure As String, ByVal InstanceUUID As String, ByVal Credential As DeviceCredential) As List(Of vmProcessInfo)

    Function vm_checkIfExistRunningProcessInguestByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal Credential As DeviceCredential, ByVal ProcessName As String) As VMActionResult

    ''' <summary>
    ''' ProcessID is a Long here, while WMIEndProcessTask takes a String ProcessID.
    ''' </summary>
    Function vm_checkIfExistRunningProcessIDInguestByInstanceUUID(ByVal vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal Credential As DeviceCredential, ByVal ProcessID As Long) As VMActionResult

#End Region


#Region " Windows Services functions"

    ''' <summary>
    ''' Function to retrieve Windows service dumpinfolist by device, baseline ip addresses
    ''' and services that are not installed.
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getAllWindowsServicesDumpfilesByDevice(ByVal DeviceID As String) As List(Of WindowsServicesDumpHeaderFile)

    Function getLatestWindowsServicesDumpFileByDevice(ByVal DeviceID As String) As WindowsServicesDumpHeaderFile

    ''' <summary>
    ''' Function to create and upload a dump of all installed and stopped 
    ''' </summary>
    ''' <param name="IPAddresse"></param>
    ''' <param name="DeviceID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function CreateWindowsServicesDumpByDevice(ByVal IPAddresse As String, ByVal DeviceID As String) As WindowsServicesDumpHeaderFile

    ''' <summary>
    ''' Function to retrieve a list of BaseLine files from device
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getAllWindowsServicesBaselinesByDevice(ByVal DeviceID As String) As List(Of WindowsServicesBaseline)

    ''' <summary>
    ''' Takes a whole DeviceSettings object, while the other baseline members take DeviceID.
    ''' </summary>
    Function CreateWindowsServicesBaseline(ByVal DevSettings As DeviceSettings) As WindowsServicesBaseline

    ''' <summary>
    ''' LatestFile and CurrentFile are both strings, so swapping them compiles.
    ''' </summary>
    Function getWindowsServicesDiff(ByVal DeviceID As String, ByVal LatestFile As String, ByVal CurrentFile As String) As List(Of WindowsServiceInstallInfo)

    ''' <summary>
    ''' Same four strings in the same order as UnApproveWindowsServicesBaselineByDevice.
    ''' </summary>
    Function ApproveWindowsServicesBaselineByDevice(ByVal DeviceID As String, ByVal BaselineID As String, ByVal Username As String, ByVal Description As String) As Boolean

    Function UnApproveWindowsServicesBaselineByDevice(ByVal DeviceID As String, ByVal BaselineID As String, ByVal Username As String, ByVal Description As String) As Boolean

    Function EnableWindowsServicesBaselineByDeviceAndBaselineID(ByVal DeviceID As String, ByVal BaseslineID As String) As Boolean

    ''' <summary>
    ''' Function to retrieve a devices windows systemconfiguration dumps by DeviceID
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getLatestWindowsServicesBaselineFileByDevice(ByVal DeviceID As String) As WindowsServicesBaseline

#End Region

#Region " Asset Managment "

#Region " Asset_Hardware_Computersystem "

    ''' <summary>
    ''' Asynchronous request from Server to Agents to Collect All Windows Asset Data
    ''' </summary>
    ''' <remarks></remarks>
    Sub get_Windows_Assets()

    ''' <summary>
    ''' Function to get Computersystem information
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function get_Asset_HW_Computersystem(ByVal DeviceID As String) As Asset_HW_ComputerSystem

#End Region

#Region " Asset_Hardware_Logicaldisk "
    ''' <summary>
    ''' Function to retrieve a List of Computersystem Logicaldisks
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function get_Asset_HW_LogicalDisk(ByVal DeviceID As String) As List(Of Asset_HW_LogicalDisk)

#End Region
#Region " Asset_Hardware_Processor "
    ''' <summary>
    ''' Function to retrieve List of Computersystem Processors
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function get_Asset_HW_ProcessorsAsList(ByVal DeviceID As String) As List(Of Asset_HW_Processor)

#End Region
#Region " Asset_Hardware_physicaldisk "
    Function get_Asset_HW_PhysicalDiskAsList(ByVal DeviceID As String) As List(Of Asset_HW_PhysicalDisk)
#End Region

#Region " Asset_Software_FeatureRole"
    ''' <summary>
    ''' Function to Retrieve a List of Feature Roles
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function get_Asset_SW_FeatureRolesAsList(ByVal DeviceID As String) As List(Of Asset_SW_FeatureRole)

#End Region
#Region " Asset_Hardware_VirtualInfrastructure_NIC "
    ''' <summary>
    ''' Keyed by infrastructure ID and instance UUID rather than DeviceID.
    ''' </summary>
    Function get_Asset_HW_VirtualDeviceNicsAsList(ByVal DvmInfrastructureID As String, ByVal vmInstanceUUID As String) As List(Of vmGuestNic)

#End Region

#Region " Asset IPv4 Route info "
    ''' <summary>
    ''' Function that retrieves an IPv4 route list of a given DeviceID
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function get_Asset_NET_IPv4RouteList(ByVal DeviceID As String) As List(Of Asset_NET_RouteIPv4)

#End Region

#Region " Asset data from Syslogserver "
    ''' <summary>
    ''' Function to request current servers Windows Assets
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Assets_Collect_Windows_Assests(DeviceID As String) As ActionResult
#End Region


#Region " Assets devices HW_EntityPhysical "

    Function Add_Asset_HW_EntityPhysical(Asset As SNMP_CiscoEntityPhysical) As ActionResult

    ''' <summary>
    ''' Index is an Integer and DeviceID a String.
    ''' </summary>
    Function CheckIfExist_Asset_HW_EntityPhysical(DeviceID As String, Index As Integer) As ActionResult

    ''' <summary>
    ''' entClass arrives as 0 when omitted, since Nothing for an Integer is 0. An explicit 0
    ''' looks the same.
    ''' </summary>
    Function get_Asset_HW_EntityPhysicalBySerialNumber(SerialNumber As String, Optional entClass As Integer = Nothing) As List(Of SNMP_CiscoEntityPhysical)

    ''' <summary>
    ''' entClass arrives as 0 when omitted, the same as an explicit 0.
    ''' </summary>
    Function get_Asset_HW_EntityPhysicalByDeviceID(DeviceID As String, Optional entClass As Integer = Nothing) As List(Of SNMP_CiscoEntityPhysical)

    Function Delete_Asset_HW_EntityPhysicalByDeviceID(DeviceID As String) As ActionResult

    Function Collect_Asset_HW_Cisco_Entity_physical(DeviceID As String) As List(Of SNMP_CiscoEntityPhysical)

#End Region

#Region " Asset service contracts "

    ''' <summary>
    ''' Function to retrieve all servicecontracts as a list
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function get_Asset_ServiceContracts() As List(Of Asset_ServiceContract)

    ''' <summary>
    ''' Function to retrieve servicecontract by ID
    ''' </summary>
    ''' <param name="serviceContractID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function get_Asset_ServiceContractByID(serviceContractID As String) As Asset_ServiceContract

    ''' <summary>
    ''' Function to add a servicecontract to Syslogserver
    ''' </summary>
    ''' <param name="Asset"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Add_Asset_ServiceContract(Asset As Asset_ServiceContract) As ActionResult

    ''' <summary>
    ''' Function to delete a Servicecontract
    ''' </summary>
    ''' <param name="ServiceContractID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Delete_Asset_ServiceContract(ServiceContractID As String) As ActionResult

    ''' <summary>
    ''' Function update servicecontract information
    ''' </summary>
    ''' <param name="ServiceContract"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Update_Asset_ServiceContract(ServiceContract As Asset_ServiceContract) As ActionResult

    ''' <summary>
    ''' Function to add a servicecontract device and attach it to servicecontract
    ''' </summary>
    ''' <param name="AssetDevice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Add_Asset_ServiceContractDevice_To_ServiceContract(AssetDevice As Asset_ServiceContract_Device) As ActionResult

    ''' <summary>
    ''' Function to delete devices from servicecontract
    ''' </summary>
    ''' <param name="ServiceContractId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Delete_Asset_ServiceContractDevice_From_ServiceContract_By_ServiceContractId(ServiceContractId As String) As ActionResult

    ''' <summary>
    ''' Function to delete devices from servicecontract by serialnumber
    ''' </summary>
    ''' <param name="SerialNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Delete_Asset_ServiceContractDevice_From_ServiceContract_By_SerialNumber(SerialNumber As String, ServiceContractId As String) As ActionResult

    ''' <summary>
    ''' Delete devices from servicecontract by DeviceID
    ''' </summary>
    ''' <param name="DeviceId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Delete_Asset_ServiceContractDevice_From_ServiceContract_By_DeviceId(DeviceId As String, ServiceContractId As String) As ActionResult

    ''' <summary>
    ''' Takes the whole Asset_ServiceContract_Device object rather than separate keys.
    ''' </summary>
    Function Update_Asset_ServiceContractDevice_From_ServiceContract_By_SerialNumber(AssetDevice As Asset_ServiceContract_Device) As ActionResult

    ''' <summary>
    ''' Function check if a device exist in Servicecontract device by DeviceID
    ''' </summary>
    ''' <param name="DeviceId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function CheckIfExist_Asset_ServiceContractDevice_ByDeviceId(DeviceId As String) As ActionResult

    ''' <summary>
    ''' ServiceContractID comes first here, while the delete-by-serial and delete-by-device
    ''' members take it second. Both are strings.
    ''' </summary>
    Function CheckIfExist_Asset_ServiceContractDevice_In_ServicecontractByID_BySerialNumber(ServiceContractID As String, SerialNumber As String) As ActionResult

    Function Get_Asset_serviceContract_Devices_By_serviceContractId(ServiceContractId As String) As List(Of Asset_ServiceContract_Device)

    Function CheckIfExist_Asset_serviceContractDevice_By_SerialNumber(SerialNumber As String) As ActionResult

#End Region

#End Region

#Region " Active Directory Connections "

    Function Add_AD_Audit_Connection(connection As AD_Audit_Connection) As ActionResult

    Function Get_AD_Audit_Connection(ID As String) As AD_Audit_Connection

    Function Get_AD_Audit_Connections() As List(Of AD_Audit_Connection)

    Function Delete_AD_Audit_Connection(ID As String) As ActionResult

    Function Update_AD_Audit_Connection(Connection As AD_Audit_Connection) As ActionResult

#End Region

#Region " Create server tags"

    ''' <summary>
    ''' Function to Add Tags to Server
    ''' </summary>
    ''' <param name="TagName"></param>
    ''' <param name="TagDescription"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Tags_Add_Tag(TagName As String, TagDescription As String) As ActionResult

    ''' <summary>
    ''' Function to check if tags exist on Server
    ''' </summary>
    ''' <param name="TagName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Tags_CheckIfExist_ByTagName(TagName As String) As ActionResult

    ''' <summary>
    ''' Function to Get ServerTag by a given TagName
    ''' </summary>
    ''' <param name="TagName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Tags_Get_Tag_ByTagName(TagName As String) As TagData

    ''' <summary>
    ''' Function to Get Servertag by a given TagID
    ''' </summary>
    ''' <param name="TagID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Tags_Get_Tag_ByTagID(TagID As String) As TagData

    ''' <summary>
    ''' Function to Get All Syslogserver Tags
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Tags_Get_All_Tags() As List(Of TagData)

    ''' <summary>
    ''' Takes the whole TagData object, while deletion takes a TagId String.
    ''' </summary>
    Function Tags_Edit_Tag(Tag As TagData) As ActionResult

    ''' <summary>
    ''' Function to check if Syslogserver tag exist
    ''' </summary>
    ''' <param name="TagID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Tags_CheckIfExist_ByTagID(TagID As String) As ActionResult

    Function Tags_Delete_ByTagId(TagId As String) As ActionResult

    ''' <summary>
    ''' Function to retrieve a list devicealert tags by a given DeviceID
    ''' </summary>
    ''' <param name="DeviceId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Tags_Get_Assigned_Tags_ByDeviceId(DeviceId As String) As List(Of TagData)

    ''' <summary>
    ''' Function to retrieve a list of syslogserver tags
    ''' </summary>
    ''' <param name="TagName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Tags_Get_Tags_ByTagNameLike(TagName As String) As List(Of TagData)

    ''' <summary>
    ''' Function to add a tag to a device
    ''' </summary>
    ''' <param name="TagId"></param>
    ''' <param name="DeviceId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Tags_Assign_Tag_ToDevice(TagId As String, DeviceId As String) As ActionResult

    ''' <summary>
    ''' Function to remove a servertag from device
    ''' </summary>
    ''' <param name="TagId"></param>
    ''' <param name="DeviceId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Tags_UnAssign_Tag_FromDevice(TagId As String, DeviceId As String) As ActionResult

    ''' <summary>
    ''' Function to retrieve the DeviceIDs assigned to a given TagID
    ''' </summary>
    ''' <param name="TagID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Tags_Get_Assigned_DeviceID_ByTagId(TagID As String) As List(Of String)

    ''' <summary>
    ''' Function to Get Devices assigned with servertags by given servertagname filter
    ''' </summary>
    ''' <param name="TagName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Tags_Get_Assigned_DeviceID_ByTagNameLike(TagName As String) As List(Of String)

    ''' <summary>
    ''' Function to Assign a Tag to a NetworkInterface
    ''' </summary>
    ''' <param name="TagID"></param>
    ''' <param name="DeviceID"></param>
    ''' <param name="NetworkInterfaceID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Tags_Assign_Tag_ToNetworkInterface(TagID As String, DeviceID As String, NetworkInterfaceID As Integer) As ActionResult

    ''' <summary>
    ''' Function to unassign a tag from a interface
    ''' </summary>
    ''' <param name="TagID"></param>
    ''' <param name="DeviceID"></param>
    ''' <param name="NetworkInterfaceID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Tags_UnAssign_Tag_FromNetworkInterface(TagID As String, DeviceID As String, NetworkInterfaceID As Integer) As ActionResult

    ''' <summary>
    ''' Function to retrieve a list of servertags by deviceid
    ''' </summary>
    ''' <param name="DeviceId"></param>
    ''' <param name="NetworkInterfaceID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Tags_Get_Assigned_Tags_ByNetworkInterface(DeviceId As String, NetworkInterfaceID As Integer) As List(Of TagData)

    ''' <summary>
    ''' Function to retrieve a List of NetworkInterfaces Assigned By TagID
    ''' </summary>
    ''' <param name="TagID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Tags_Get_NetworkInterfaces_Assigned_ByTagID(TagID As String) As List(Of SNMP_Interface_status)

    ''' <summary>
    ''' Function to Retrieve Monitorlist assigned to a servertag by TagID
    ''' </summary>
    ''' <param name="TagID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Tags_Get_Monitors_Assigned_ByTagId(TagID As String) As List(Of SNMPMonitorConfiguration)

    ''' <summary>
    ''' Function to Add Tags to SNMPmonitoring
    ''' </summary>
    ''' <param name="TagID"></param>
    ''' <param name="MonitorID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Tags_Assign_Tag_ToMonitor(TagID As String, MonitorID As Integer) As ActionResult

    ''' <summary>
    ''' Function to remove a tag from a monitor
    ''' </summary>
    ''' <param name="TagID"></param>
    ''' <param name="Monitorid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Tags_UnAssign_Tag_FromMonitor(TagID As String, Monitorid As Integer) As ActionResult

    ''' <summary>
    ''' Function to Get Tags assigned to a Monitor
    ''' </summary>
    ''' <param name="MonitorID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Tags_Get_Assigned_Tags_ByMonitor(MonitorID As Integer) As List(Of TagData)

#End Region

#Region " Networkscan collection "

    ' #############################################
    ' ### NetworkScanner
    ' #############################################


    ''' <summary>
    ''' Function to retrieve All Network Scanners as List
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetScanner_getNetworkScannerlistInfo() As List(Of ScannerDeviceCollectionInfo)

    ''' <summary>
    ''' Function to Retrieve Network Scanner Settings by Network ScanID
    ''' </summary>
    ''' <param name="NetworkScanID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Netscanner_getDiscoverySettings(NetworkScanID As String) As DiscoverySettings

    Function Netscanner_getAllDiscoverySettingsByList() As List(Of DiscoverySettings)

    ''' <summary>
    ''' Function to save Network Discovery Settings
    ''' </summary>
    ''' <param name="Settings"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Netscanner_SaveDiscoverySettings(Settings As DiscoverySettings) As ActionResult

    ''' <summary>
    ''' Function to save detected networkdevices to file
    ''' </summary>
    ''' <param name="DiscoveryList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Netscanner_SaveDeviceDiscoveryList(DiscoveryList As DiscoveredDevicesCollection) As ActionResult

    ''' <summary>
    ''' Function to Start A network scan
    ''' </summary>
    ''' <param name="NetworkScanID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Netscanner_StartNetworkScan(NetworkScanID As String) As ActionResult

    ''' <summary>
    ''' Function to check if a discovery is active by server networkscanID
    ''' </summary>
    ''' <param name="NetworkScanID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Netscanner_checkIfNetworkScanIsActive(NetworkScanID As String) As ActionResult

    ''' <summary>
    ''' Function to retrieve latest networkscan results
    ''' </summary>
    ''' <param name="NetworkScanID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Netscanner_getLatestNetworkScanResults(NetworkScanID As String) As DiscoveredDevicesCollection

    ''' <summary>
    ''' Function to Get a List of all Networkscanfiles by NetworkScanID
    ''' </summary>
    ''' <param name="NetworkscanID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetScanner_getAllNetworkScanFilesByID(NetworkscanID As String) As List(Of ScannerNetworkScanInfo)

    ''' <summary>
    ''' Function to retrieve a Networkscan by Networkfile
    ''' </summary>
    ''' <param name="NetworkScanFile"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NetScanner_getNetworkScanByFilename(NetworkScanFile As String) As DiscoveredDevicesCollection

    ''' <summary>
    ''' Function to Deletes networkscan results file by ID
    ''' </summary>
    ''' <param name="NetworkScanID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Netscanner_DeleteNetworkScan(NetworkScanID As String) As ActionResult

#End Region

#Region " Mac Address Enterprise Number Functions "

    ''' <summary>
    ''' Function to find Mac Vendor by MAC Prefix string
    ''' </summary>
    ''' <param name="MacPrefix"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function MAC_findMacVendorByMACPrefix(MacPrefix As String) As List(Of MACVendors)

#End Region

#Region " Entreprise Number Functions "

    ''' <summary>
    ''' Function to Find Enterprise by OID
    ''' </summary>
    ''' <param name="OID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function OID_FindEnterprisesByOID(OID As Long) As List(Of Enterprises)

#End Region


#Region " Redfish functions "

    ''' <summary>
    ''' Function to read Redfish Server Data from Json Redfish String on Device
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <param name="RedfishUri"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Redfish_GetRedfishJsonData(ByVal DeviceID As String, ByVal RedfishUri As String) As RedfishApiStandardClasses.RedFishData

    ''' <summary>
    ''' Function used to discover the Redfish root service on a Device
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Redfish_DiscoverRootService(ByVal DeviceID As String) As RedfishApiStandardClasses.RedfishRootserviceResult

    ''' <summary>
    ''' Requires a RootService object alongside DeviceID.
    ''' </summary>
    Function Redfish_GetChassisList(ByVal DeviceID As String,
                                    ByVal Root As RedfishApiStandardClasses.RootService) As RedfishApiStandardClasses.RedfishChassisListResult

    ''' <summary>
    ''' Takes the chassis URI as a String rather than a chassis object.
    ''' </summary>
    Function Redfish_GetChassisByChassisURI(ByVal DeviceID As String, ByVal ChassisURI As String) As RedfishApiStandardClasses.RedfishChassisResult

#End Region

End Interface
