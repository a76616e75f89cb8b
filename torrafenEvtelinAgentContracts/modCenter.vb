Imports System.ServiceModel
Imports System.Runtime.Serialization
Imports PelbeVel

''' <summary>
''' Wire shape of one device. Only fields marked DataMember are sent, under their own names, so
''' renaming a field breaks agents built against the old name.
''' </summary>
<DataContract()> _
Public Class Device
    ''' <summary>
    ''' Members without an Order value are serialized in alphabetical order. Adding Order later, or
    ''' adding a member, can therefore shift where Name appears in the XML.
    ''' </summary>
    <DataMember()> _
     Public Name As String
    ''' <summary>
    ''' IP is a free string with no format constraint, so the receiving side sees whatever text the
    ''' agent put here, including Nothing.
    ''' </summary>
    <DataMember()> _
    Public IP As String
    ''' <summary>
    ''' Wire names are case-sensitive, so sessionID and SessionID would be different members. Keep
    ''' the lower-case first letter as it stands.
    ''' </summary>
    <DataMember()> _
    Public sessionID As String
End Class

''' <summary>
''' SessionMode.Required with a callback contract needs a duplex binding that supports sessions.
''' The server calls the agent back over the session the agent opened.
''' </summary>
<ServiceContract(SessionMode:=SessionMode.Required, CallbackContract:=GetType(ICallBackEvtelinAgent))> _
Public Interface IEvtelinAgent
    ''' <summary>
    ''' This operation and the next three all key on the same DeviceID and IPAddress pair. Each is
    ''' two-way, so a server-side exception reaches the agent as a fault it must handle.
    ''' </summary>
    <OperationContract()> _
    Function AgentImAlive(ByVal DeviceID As String, ByVal IPAddress As String) As Boolean
    ''' <summary>
    ''' It shares AgentImAlive's signature, so the two differ only by operation name on the wire.
    ''' Swapping which one the agent calls is not caught at compile time.
    ''' </summary>
    <OperationContract()> _
    Function AgentLogon(ByVal DeviceID As String, ByVal IPAddress As String) As Boolean
    ''' <summary>
    ''' Same parameter pair as AgentLogon. Renaming a parameter changes the element name in the
    ''' message body, so DeviceID and IPAddress must stay spelled as they are.
    ''' </summary>
    <OperationContract()> _
    Function AgentReconnect(ByVal DeviceID As String, ByVal IPAddress As String) As Boolean
    ''' <summary>
    ''' This is the two-way counterpart of AgentSendEventDbQueueOneWay. The Boolean reply gives the
    ''' agent an acknowledgement, at the cost of waiting for the server.
    ''' </summary>
    <OperationContract()> _
    Function AgentSendEventDbQueue(ByVal DeviceID As String, ByVal IPAddress As String, ByVal Eventdata As DbQueueData) As Boolean
    ''' <summary>
    ''' Without IsOneWay, this Sub still waits for the server's reply, so a slow handler also
    ''' holds up the agent.
    ''' </summary>
    <OperationContract()> _
    Sub AgentSendResponseTime(ByVal DeviceID As String, ByVal IPAddress As String, ByVal ResponseTime As Integer)
    ''' <summary>
    ''' SnmpMonitorList travels as the whole return value, so its size grows with the number of
    ''' monitors loaded for the device.
    ''' </summary>
    <OperationContract()> _
    Function Agent_getAllLoadedMonitors(ByVal DeviceID As String, ByVal IPAddress As String) As SnmpMonitorList
    ''' <summary>
    ''' As with AgentSendResponseTime, this Sub has no IsOneWay, so the agent blocks until the
    ''' server finishes handling the configuration.
    ''' </summary>
    <OperationContract()> _
    Sub Agent_UpdateMonitorStatus(ByVal DeviceID As String, ByVal IPAddress As String, ByVal MonitorConfiguration As SNMPMonitorConfiguration)
    ''' <summary>
    ''' The default of 0 lives only in Visual Basic callers. Service metadata carries no
    ''' default, so generated clients must pass responsetime themselves.
    ''' </summary>
    <OperationContract()> _
    Function Agent_AddMonitorData(ByVal DeviceID As String, ByVal Device As Long, ByVal Timecollected As Long, ByVal monitorid As Long, ByVal value As Double, ByVal valuestr As String, ByVal dataloss As Integer, Optional ByVal responsetime As Integer = 0) As Boolean
    ''' <summary>
    ''' It carries a full SNMPMonitorConfiguration rather than a monitor id. Any change to that
    ''' type's data members affects this operation.
    ''' </summary>
    <OperationContract()> _
    Function Agent_AddMonitorProcessData(ByVal DeviceID As String, ByVal IPAddress As String, ByVal Monitor As SNMPMonitorConfiguration) As Boolean
    ''' <summary>
    ''' Operation names must be unique in a contract; overloading any of these requires a
    ''' distinct OperationContract Name.
    ''' </summary>
    <OperationContract()> _
    Sub Agent_WriteDataDeviceStorageUsageStatisticsToDB(ByVal DateTime As Long, ByVal Device As Long, ByVal monID As Integer, ByVal Total As Long, ByVal Used As Long, ByVal Free As Long, ByVal percentfree As Long, ByVal percentused As Long, ByVal loss As Integer)
    ''' <summary>
    ''' This set of four writers identifies the device only by a Long. The ...ToDB2 variants further
    ''' down add a DeviceID string and a MonConf.
    ''' </summary>
    <OperationContract()> _
    Sub Agent_WriteDataDeviceCPUPercentStatisticsToDB(ByVal DateTime As Long, ByVal Device As Long, ByVal Data As Integer)
    ''' <summary>
    ''' Used, Free and Largest arrive as raw Longs. This contract defines no unit for them.
    ''' </summary>
    <OperationContract()> _
    Sub Agent_WriteDataDeviceMemUsageStatisticsToDB(ByVal DateTime As Long, ByVal Device As Long, ByVal Used As Long, ByVal Free As Long, ByVal Largest As Long)
    ''' <summary>
    ''' Its signature matches the physical-memory writer above, so only the operation name tells the
    ''' two apart.
    ''' </summary>
    <OperationContract()> _
    Sub Agent_WriteDataDeviceVirtualMemUsageStatisticsToDB(ByVal DateTime As Long, ByVal Device As Long, ByVal Used As Long, ByVal Free As Long, ByVal Largest As Long)
    ''' <summary>
    ''' On the wire a List(Of T) is a plain array. Non-.NET or differently configured clients may
    ''' generate an array type here.
    ''' </summary>
    <OperationContract()> _
    Function Agent_SendWindowsServiceInfo(ByVal DeviceID As String, ByVal IPAddress As String, ByVal WindowsServiceInfo As List(Of WindowsServiceInfo)) As Boolean
    ''' <summary>
    ''' With IsOneWay the method must be a Sub. The agent gets no reply and no fault, so a failure
    ''' on the server is invisible to the sender.
    ''' </summary>
    <OperationContract(IsOneWay:=True)> _
    Sub AgentSendEventDbQueueOneWay(ByVal DeviceID As String, ByVal IPAddress As String, ByVal Eventlog As DbQueueData)
    ''' <summary>
    ''' The reply is a Date. Its Kind is preserved in serialization, so local and UTC values are
    ''' distinguishable at the agent.
    ''' </summary>
    <OperationContract()> _
    Function AgentGetServerTime() As Date
    ''' <summary>
    ''' It is two-way with only DeviceID, unlike AgentConnectFirstTime below, which is one-way and
    ''' sends no DeviceID.
    ''' </summary>
    <OperationContract()> _
    Sub AgentConnect(ByVal DeviceID As String)
    ''' <summary>
    ''' It is one-way, so the agent cannot tell from this call whether the server accepted the host
    ''' name and address.
    ''' </summary>
    <OperationContract(IsOneWay:=True)> _
    Sub AgentConnectFirstTime(ByVal Hostname As String, ByVal AgentIP As String)
    <OperationContract()> _
    Function Agent_getAllLoadedInterfaces(ByVal DeviceID As String, ByVal IPAddress As String) As List(Of SNMP_InterfaceTraffic)
    ''' <summary>
    ''' Unlike Agent_AddMonitorData, this takes the time as a Long and a whole MonConf, and has no
    ''' Optional parameter. Every caller must supply ResponseTime.
    ''' </summary>
    <OperationContract()> _
    Sub Agent_AddMonitorData2(ByVal Datetime As Long, ByVal DeviceID As String, ByVal Device As Long, ByVal MonConf As SNMPMonitorConfiguration, ByVal value As Double, ByVal valuestr As String, ByVal dataloss As Integer, ByVal ResponseTime As Integer)
    ''' <summary>
    ''' The sample arrives as an SNMP_Data object rather than separate value and string parameters.
    ''' </summary>
    <OperationContract()> _
    Sub Agent_AddNetworkMonitorData(ByVal DateTime As Long, ByVal DeviceID As String, ByVal Device As Long, ByVal MonConf As SNMPMonitorConfiguration, ByVal Mondata As SNMP_Data)
    ''' <summary>
    ''' SystemUptime is a Long. This contract does not fix its unit.
    ''' </summary>
    <OperationContract()> _
    Sub Agent_SendSystemUptime(ByVal DeviceID As String, ByVal IPAddress As String, ByVal SystemUptime As Long)
    ''' <summary>
    ''' Each of these parameters becomes its own named element in the message body. ipaddress is
    ''' lower-case here, unlike IPAddress elsewhere, and renaming it changes the wire name.
    ''' </summary>
    <OperationContract()> _
    Sub Agent_SendInterfaceCounters(ByVal DeviceID As String, ByVal MonitorTime As Date, ByVal ipaddress As String, ByVal Ifinterface As Integer, ByVal Timestamp_Sys100NS As Double, ByVal Timestamp_PerfTime As Double, ByVal Frequency_PerfTime As Double, ByVal Frequency_Sys100NS As Double, ByVal IfInOctets As Double, ByVal NodeIfOutOctets As Double, ByVal NodeIfInUcastPkts As Double, ByVal NodeIfInNUcastPkts As Double, ByVal NodeIfInDiscards As Double, ByVal NodeIfInErrors As Double, ByVal NodeIfInUnknownProtos As Double, ByVal NodeIfOutUcastPkts As Double, ByVal NodeIfOutNUcastPkts As Double, ByVal NodeIfOutDiscards As Double, ByVal NodeIfOutErrors As Double, ByVal NodeIfOutQlen As Double, ByVal Failed As Boolean, ByVal NodeAdminStatus As Integer, ByVal NodeOperStatus As Integer, ByVal NodeLastChange As Integer, ByVal StatusText As String, ByVal Speed As Double, ByVal InterfaceType As Integer)
    ''' <summary>
    ''' The ...ToDB2 writers mirror the earlier four. They add DeviceID and MonConf between DateTime
    ''' and the payload values.
    ''' </summary>
    <OperationContract()> _
    Sub Agent_WriteDataDeviceStorageUsageStatisticsToDB2(ByVal DateTime As Long, ByVal DeviceID As String, ByVal Device As Long, ByVal MonConf As SNMPMonitorConfiguration, ByVal Total As Long, ByVal Used As Long, ByVal Free As Long, ByVal percentfree As Long, ByVal percentused As Long, ByVal loss As Integer)
    ''' <summary>
    ''' The CPU reading is a single Integer, as in the first version of this writer.
    ''' </summary>
    <OperationContract()> _
    Sub Agent_WriteDataDeviceCPUPercentStatisticsToDB2(ByVal DateTime As Long, ByVal DeviceID As String, ByVal Device As Long, ByVal MonConf As SNMPMonitorConfiguration, ByVal Data As Integer)
    ''' <summary>
    ''' Keep the parameter names Used, Free and Largest identical to the first version so that both
    ''' message shapes stay parallel.
    ''' </summary>
    <OperationContract()> _
    Sub Agent_WriteDataDeviceMemUsageStatisticsToDB2(ByVal DateTime As Long, ByVal DeviceID As String, ByVal Device As Long, ByVal MonConf As SNMPMonitorConfiguration, ByVal Used As Long, ByVal Free As Long, ByVal Largest As Long)
    ''' <summary>
    ''' This is the last of the ...ToDB2 set and follows the same parameter order as the
    ''' physical-memory variant above.
    ''' </summary>
    <OperationContract()> _
    Sub Agent_WriteDataDeviceVirtualMemUsageStatisticsToDB2(ByVal DateTime As Long, ByVal DeviceID As String, ByVal Device As Long, ByVal MonConf As SNMPMonitorConfiguration, ByVal Used As Long, ByVal Free As Long, ByVal Largest As Long)
End Interface

''' <summary>
''' These operations run on the agent side, invoked by the server through the channel the agent
''' opened. Changing a signature needs a matching agent build.
''' </summary>
<ServiceContract()> _
Public Interface ICallBackEvtelinAgent

    ''' <summary>
    ''' Every callback in this interface is two-way. If the server calls one from inside a service
    ''' operation, its ConcurrencyMode must be Reentrant or Multiple, otherwise WCF rejects the
    ''' call.
    ''' </summary>
    <OperationContract()> _
     Function GetTime() As String
    <OperationContract()> _
    Function getAgentVersion() As String
    ''' <summary>
    ''' GetList returns the Device contract declared at the top of this file, so that class's data
    ''' members shape this reply.
    ''' </summary>
    <OperationContract()> _
   Function GetList() As Generic.List(Of Device)
    <OperationContract()> _
    Function AgentHostDiscovery() As Generic.List(Of SNMPMonitorConfiguration)
    <OperationContract()> _
    Function AgentPing() As Boolean
    <OperationContract()> _
    Function WMIgetAllWindowsServicesFromDevice() As List(Of WindowsServiceInfo)
    ''' <summary>
    ''' WMIgetWindowsServiceStatusDetailFromDevice has the same signature and return type, so only
    ''' the operation name distinguishes them.
    ''' </summary>
    <OperationContract()> _
    Function WMIgetWindowsServiceStatusFromDevice(ByVal ServiceName As String) As WindowsServiceInfo
    ''' <summary>
    ''' This and the start operation return an Integer result code, not a Boolean. The contract does
    ''' not define what the codes mean.
    ''' </summary>
    <OperationContract()> _
    Function WMIStopWindowsServiceOnDevice(ByVal ServiceName As String) As Integer
    <OperationContract()> _
    Function WMIStartWindowsServiceOnDevice(ByVal ServiceName As String) As Integer
    <OperationContract()> _
    Function WMIgetAllProcessWithExeFromDevice() As List(Of ProcessInfo)
    <OperationContract()> _
    Function WMIgetAllProcessFromDevice() As List(Of ProcessInfo)
    <OperationContract()> _
    Function WMIgetAllProcessInformationFromDevice() As List(Of ProcessInfo)
    <OperationContract()> _
    Function WMIEndProcessTaskOnDevice(ByVal ProcessID As String) As Boolean
    ''' <summary>
    ''' Like WMIEndProcessTaskOnDevice, it takes the process id as a String, not a number.
    ''' </summary>
    <OperationContract()> _
    Function WMIEndAllProcessTaskOnDevice(ByVal ProcessID As String) As Boolean
    <OperationContract()> _
    Function WMIGetStorageInformation(ByVal StorageDevice As String) As StorageData
    <OperationContract()> _
    Function WMIGetMemoryInformation() As MemoryData
    <OperationContract()> _
    Function WMIGetVirtualMemoryInformation() As MemoryData
    <OperationContract()> _
    Function WMIgetPerformanceClasses() As List(Of String)
    <OperationContract()> _
    Function WMIgetPerformanceCountersFromClass(ByVal ClassName As String) As List(Of String)
    <OperationContract()> _
    Function WMIgetAllInstancesFromClass(ByVal ClassName As String) As List(Of String)
    <OperationContract()> _
    Function WMIgetWindowsServiceStatusDetailFromDevice(ByVal ServiceName As String) As WindowsServiceInfo
    <OperationContract()> _
    Function WMIgetAllInstalledSoftware() As List(Of InstalledSoftwareInfo)
    <OperationContract()> _
    Function WMIgetAllInstalledHotFixes() As List(Of InstalledHotfixInfo)
    <OperationContract()> _
    Function WMIgetPerformanceClassesAsWMIClassInformation() As List(Of WMIClassInformation)
    <OperationContract()> _
    Function WMIgetPerformanceCountersFromClassAsWMICounterInformation(ByVal ClassName As String) As List(Of WMICounterInformation)
    <OperationContract()> _
    Function WMIGetWindowsVersionInformation() As String
    <OperationContract()> _
    Function WMIgetAllInterfaces() As List(Of SNMP_IfIndexOperationalStatus)
    <OperationContract()> _
    Function AgentHWInventory() As HWInventoryClass
    <OperationContract()> _
    Function getAgentConfiguration() As agenconfigurationClass
    <OperationContract()> _
    Function UpdateAgentConfiguration(ByVal Configuration As agenconfigurationClass) As Boolean
    ''' <summary>
    ''' It takes two Integer settings and returns a Boolean. Neither value is range-checked by the
    ''' contract.
    ''' </summary>
    <OperationContract()> _
    Function UpdateConnectionTimeout(ByVal ConnectTimeout As Integer, ByVal ReconnectTimer As Integer) As Boolean
    <OperationContract()> _
    Sub SetUpdateAgentURL(ByVal URL As String)
    ''' <summary>
    ''' UpdateAgent is a two-way Sub with no arguments. The server waits until the agent's handler
    ''' returns.
    ''' </summary>
    <OperationContract()> _
    Sub UpdateAgent()
    <OperationContract()> _
    Function getDotNetVersions() As List(Of String)
    <OperationContract()> _
    Function WMIRebootDevice(ByVal Enhanced As Boolean, ByVal Comment As String, ByVal Time As Integer) As Boolean
    <OperationContract()> _
    Function WMIShutdownDevice(ByVal Enhanced As Boolean, ByVal Comment As String, ByVal Time As Integer) As Boolean
    <OperationContract()> _
    Function WMIStartProcess(ByVal ProcessName As String, ByVal ProcessPath As String) As Boolean
    ''' <summary>
    ''' A DataSet is sent as XML together with its schema, so replies can be large compared with the
    ''' typed lists above.
    ''' </summary>
    <OperationContract()> _
    Function WMIQuery(ByVal WMIQueryString As String) As DataSet
    ''' <summary>
    ''' ArrayList is untyped, so each SnapIns element is serialized as an object. Primitive values
    ''' such as String pass; other element types must be declared as known types.
    ''' </summary>
    <OperationContract()> _
    Function PowershellQuery(ByVal Host As String, ByVal Cred As DeviceCredential, ByVal QueryString As String, ByVal SnapIns As ArrayList, ByVal AuthenticationType As String) As DataSetData
    <OperationContract()> _
    Function DiscoverHostResoucesPowerShellWindowsDHCP() As List(Of SNMPMonitorConfiguration)
    ''' <summary>
    ''' This is the one callback through which the server pushes a DeviceID string to the agent.
    ''' </summary>
    <OperationContract()> _
    Function SetDeviceID(ByVal DeviceID As String) As Boolean
    ''' <summary>
    ''' getHTTPSStatus has an identical signature. Both return SNMP_Data, so callers must choose by
    ''' operation name.
    ''' </summary>
    <OperationContract()> _
    Function getHTTPStatus(ByVal URL As String, ByVal Username As String, ByVal Password As String, ByVal Domain As String) As SNMP_Data
    <OperationContract()> _
    Function getHTTPSStatus(ByVal URL As String, ByVal Username As String, ByVal Password As String, ByVal Domain As String) As SNMP_Data
    ''' <summary>
    ''' Unlike the HTTP checks, it takes a PASV flag and a Folder instead of a URL and Domain.
    ''' </summary>
    <OperationContract()> _
    Function getFTPStatus(ByVal Server As String, ByVal Username As String, ByVal Password As String, ByVal PASV As Boolean, ByVal Folder As String) As SNMP_Data
End Interface
