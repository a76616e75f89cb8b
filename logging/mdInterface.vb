' The interface LogDB implements (its partial files say Implements mdInterface.LogDbClass),
' with the delegate of its error event. Members are those LogDB declares with Implements LogDbClass.X.
Imports System.Data.SqlClient

''' <summary>
''' Wrapping the delegate and the interface in a Module lets other code name them as
''' mdInterface.LogDBErrorEventHandler and mdInterface.LogDbClass.
''' </summary>
Public Module mdInterface

    ''' <summary>
    ''' Handlers get two strings: the name of the routine that reported the problem and its message.
    ''' The LogDBError event below is declared with this type.
    ''' </summary>
    Public Delegate Sub LogDBErrorEventHandler(ByVal SubRoutine As String, ByVal Message As String)

    ''' <summary>
    ''' The contract groups asset rows, devices and device groups, SNMP monitors and interfaces,
    ''' alerts and events, source/destination statistics with their maintenance, and the properties
    ''' and calls that run the write queue. Two result conventions are mixed: most members return
    ''' Boolean, while the service-contract writes return ActionResult.
    ''' </summary>
    Public Interface LogDbClass
        ''' <summary>
        ''' A processor row is addressed by the pair DeviceID and Name in Delete and CheckIfExist.
        ''' Add and Update take the whole Asset_HW_Processor instead.
        ''' </summary>
        Function Add_Asset_HW_Processor(Asset As Asset_HW_Processor) As Boolean
        Function Delete_Asset_HW_Processor(DeviceID As String, Name As String) As Boolean
        Function Update_Asset_HW_Processor(Asset As Asset_HW_Processor) As Boolean
        Function CheckIfExist_Asset_HW_Processor(DeviceID As String, Name As String) As Boolean
        ''' <summary>
        ''' Service contracts are keyed by a String ServiceContractID. Their writes report through
        ''' an ActionResult object rather than a Boolean.
        ''' </summary>
        Function Add_Asset_ServiceContract(ByVal Asset As Asset_ServiceContract) As ActionResult
        Function Update_Asset_ServiceContract(ByVal Asset As Asset_ServiceContract) As ActionResult
        Function Delete_Asset_ServiceContract(ByVal ServiceContractID As String) As ActionResult
        Function Get_Asset_ServiceContracts() As List(Of Asset_ServiceContract)
        Function Get_Asset_ServiceContractByID(ServiceContractID As String) As PelbeVel.Asset_ServiceContract
        ''' <summary>
        ''' Device links are stored per contract. Removing one needs both the DeviceID and the
        ''' ServiceContractId it belongs to.
        ''' </summary>
        Function Add_Asset_ServiceContract_Device_To_ServiceContract(ByVal Asset As PelbeVel.Asset_ServiceContract_Device) As ActionResult
        Function Update_Asset_ServiceContract_Device_In_ServiceContract(ByVal Asset As PelbeVel.Asset_ServiceContract_Device) As ActionResult
        Function Get_Asset_ServiceContracts_Devices_ByServiceContractID(ByVal ServiceContractID As String) As List(Of PelbeVel.Asset_ServiceContract_Device)
        Function Delete_Asset_ServiceContract_Device_ByDeviceID(ByVal DeviceID As String, ByVal ServiceContractId As String) As ActionResult
        ''' <summary>
        ''' For feature roles there is only Update and an existence check, which takes DeviceID,
        ''' RoleName and an Integer RoleID together.
        ''' </summary>
        Function Update_Asset_SW_FeatureRole(ByVal Asset As Asset_SW_FeatureRole) As Boolean
        Function CheckIfExist_Asset_SW_FeatureRole(ByVal DeviceID As String, ByVal RoleName As String, ByVal RoleID As Integer) As Boolean
        Function Get_Asset_SW_FeatureRolesAsList(ByVal DeviceID As String) As System.Collections.Generic.List(Of Asset_SW_FeatureRole)
        ''' <summary>
        ''' Windows services use the same DeviceID plus Name key as the hardware rows.
        ''' </summary>
        Function CheckIfExist_Asset_SW_WindowsService(ByVal DeviceID As String, ByVal Name As String) As Boolean
        Function Add_Asset_SW_WindowsServices(ByVal Asset As Asset_SW_WindowsServices) As Boolean
        Function Update_Asset_SW_WindowsServices(ByVal Asset As Asset_SW_WindowsServices) As Boolean
        Function Add_Asset_NET_IPv4Routes(ByVal Asset As Asset_NET_RouteIPv4) As Boolean
        ''' <summary>
        ''' UpdateDeviceSettings takes the IP address beside the settings object. UpdateDeviceStatus
        ''' takes the settings object alone.
        ''' </summary>
        Function UpdateDeviceSettings(ByVal IPAddress As String, devicesettings As DeviceSettings) As Boolean
        Function UpdateDeviceStatus(ByVal devicesettings As DeviceSettings) As Boolean
        Function DeleteDevice(ByVal DeviceID As String, ByVal IPAddress As String) As Boolean
        ''' <summary>
        ''' A group is created from a description and an Integer device type, and is afterwards
        ''' addressed by an Integer GroupID.
        ''' </summary>
        Function CreateDeviceGroup(ByVal GroupDescription As String, ByVal devicetype As Integer, ByVal BindToDeviceType As Boolean) As Boolean
        Function DeleteDeviceGroup(ByVal GroupID As Integer) As Boolean
        Function GetAllDeviceGroups() As DeviceGroupCollection
        Function GetDeviceGroup(DeviceGroupId As Integer) As PelbeVel.DeviceGroupData
        Function UpdateDeviceGroup(GroupID As Integer, GroupDescription As String) As Boolean
        ''' <summary>
        ''' The SNMP members identify a device by a Long, while the asset members use a String
        ''' DeviceID.
        ''' </summary>
        Function SNMP_AddMonitor(Device As Long, OID As String, Description As String, Interval As Long, Active As Boolean, Legend As String, Datatype As Long) As Boolean
        ''' <summary>
        ''' responsetime may be left out and then defaults to 0.
        ''' </summary>
        Function SNMP_AddMonitorData(Device As Long, Timecollected As Long, monitorid As Long, value As Double, valuestr As String, dataloss As Integer, Optional responsetime As Integer = 0) As Boolean
        Function SNMP_AddMonitorProcessData(Monitor As PelbeVel.SNMPMonitorConfiguration) As Boolean
        ''' <summary>
        ''' Interface rows are reached either by ifIndex or by ifName, always together with
        ''' InterfaceType. The alias and admin-status updates also take a NodeID.
        ''' </summary>
        Function SNMP_RemoveInterfaceByIfName(Device As Long, IfName As String, InterfaceType As Integer) As Boolean
        Function SNMP_UpdateInterfaceAlias(Device As Long, NodeID As Long, IfAlias As String, InterfaceType As Integer) As Boolean
        Function SNMP_UpdateInterfaceAdminStatus(Device As Long, NodeID As Long, IfAdminStatus As Integer, InterfaceType As Integer) As Boolean
        Function SNMP_UpdateInterface_Status(Device As Long, ifIndex As Integer, AdminStatus As Integer, OperStatus As Integer, LastChange As Long, StatusText As String, StatusSeverity As Integer, InterfaceType As Integer, InterfaceSpeed As Long) As Boolean
        Function SNMP_UpdateInterface_StatusByIfName(Device As Long, ifName As String, AdminStatus As Integer, OperStatus As Integer, LastChange As Long, StatusText As String, StatusSeverity As Integer, InterfaceType As Integer, InterfaceSpeed As Long) As Boolean
        Function SNMP_UpdateInterface_ifInbps_ifOutbps(Device As Long, ifIndex As Integer, InterfaceType As Integer, ifInbps As Long, ifOutbps As Long) As Boolean
        Function SNMPgetAllInterfacesByDevice(Device As Long) As pelbeVel.DataSetData
        Function SNMPgetAllInterfacesByDeviceWithStats(Device As Long) As pelbeVel.DataSetData
        ''' <summary>
        ''' Alerts and events are built from the same DbQueueData that PutToDBQueue accepts.
        ''' </summary>
        Function CreateUpDateAlert(inData As DbQueueData) As Boolean
        Function CreateEvent(inData As DbQueueData) As Boolean
        ''' <summary>
        ''' CreateSrcDstForensics, CreateSrcDstStatistics and DbWriteAlertWithEventLog differ from
        ''' the rest: the caller passes in the SqlConnection to use.
        ''' </summary>
        Function CreateSrcDstForensics(indata As DbQueueData, dbConnection As SqlConnection) As Boolean
        Function vmUpdatevmInfrastructureDeviceGuestInfo(DeviceID As String, GuestInfo As vmGuestInfoState) As Boolean
        Function CreateSrcDstStatistics(ByVal indata As DbQueueData, ByVal dbConnection As SqlClient.SqlConnection) As Boolean
        ''' <summary>
        ''' AlertViewDescription is optional and defaults to an empty string.
        ''' </summary>
        Sub SaveAlertview(ByVal AlertViewName As String, ByVal SQLAlertView As String, Optional ByVal AlertViewDescription As String = "")
        Function getAllAlertViews() As AlertViewCollection
        Event LogDBError As LogDBErrorEventHandler
        Property CommandTimeout As Integer
        Function vmgetInfrastructureDeviceGuestNicByvmInstanceUUID(ByVal vmInfrastructureID As String, ByVal vmInstanceUUID As String) As List(Of vmGuestNic)
        Function DbWriteAlertWithEventLog(inData As PelbeVel.DbQueueData, dbConnection As SqlConnection) As Boolean
        ''' <summary>
        ''' Takes a complete SQL statement as text.
        ''' </summary>
        Function WriteDataToDB(ByVal SqlStr As String) As Boolean
        ''' <summary>
        ''' Each Days-based check, which returns an Integer, has a matching Maint call taking the
        ''' same Days value for the same data family.
        ''' </summary>
        Function checkForDataByDaysAgoSrcDstStats(Days As Integer) As Integer
        Function checkForDataByDaysAgoSrcDstForensics(Days As Integer) As Integer
        Function SrcDstStatsMaint(Days As Integer) As Boolean
        Function SrcDstForensicsMaint(Days As Integer) As Boolean
        ''' <summary>
        ''' The queue's counters, timer interval, folder and thread state are exposed as properties;
        ''' those marked ReadOnly can only be observed. DBFileDataCounterTicks and
        ''' GlobalReturnFileCounter are Strings rather than numbers.
        ''' </summary>
        Property Queuecounter As Long
        Property QueueTimerInterval() As Integer
        ReadOnly Property DBQueueCount() As Integer
        ReadOnly Property FileQueueCount As Long
        Property DBQueueFileDataCounter() As Long
        ReadOnly Property DBLogQueueErrorConnectionAttempts() As Integer
        Property DBFileQueueFolder() As String
        ReadOnly Property DBFileDataCounterTicks As String
        ReadOnly Property FileQueueWriteDataCounter() As Integer
        ReadOnly Property GlobalReturnFileCounter() As String
        Property FileQueueWriteDataThreadState() As Boolean
        Function StartDBStatsThread() As Boolean
        Function StartDBWriteThread() As Boolean
        Property dbQueueTimerState As Boolean
        Property dbFileLogDataTimerState As Boolean
        ''' <summary>
        ''' These three members check the database connection, retry it with a Boolean result, or
        ''' set up a reconnect timer.
        ''' </summary>
        Function CheckDBConnection() As Boolean
        Function RetryDatabaseConnectWithReturn() As Boolean
        Sub InitReconnectTimer()
        ''' <summary>
        ''' PutToDBQueue returns nothing. The Remote variant reports the outcome as a Boolean.
        ''' </summary>
        Sub PutToDBQueue(ByVal DbData As PelbeVel.DbQueueData)
        Function PutToDBQueueRemote(ByVal DbData As PelbeVel.DbQueueData) As Boolean
        ''' <summary>
        ''' The computer system row, spelled Computersytem here, has only an existence check and a
        ''' getter, both keyed by DeviceID alone.
        ''' </summary>
        Function CheckIfExist_Asset_HW_Computersytem(DeviceID As String) As Boolean
        Function Get_Asset_HW_ComputerSystem(DeviceID As String) As Asset_HW_ComputerSystem
        ''' <summary>
        ''' Logical and physical disks follow the processor pattern: whole-record Add and Update,
        ''' and DeviceID plus Name for Delete and CheckIfExist.
        ''' </summary>
        Function Add_Asset_HW_LogicalDisk(Asset As Asset_HW_LogicalDisk) As Boolean
        Function Delete_Asset_HW_LogicalDisk(DeviceID As String, Name As String) As Boolean
        Function Update_Asset_HW_LogicalDisk(Asset As Asset_HW_LogicalDisk) As Boolean
        Function CheckIfExist_Asset_HW_LogicalDisk(DeviceID As String, Name As String) As Boolean
        Function Get_Asset_HW_LogicalDisksAsList(DeviceID As String) As List(Of PelbeVel.Asset_HW_LogicalDisk)
        Function Add_Asset_HW_PhysicalDisk(Asset As PelbeVel.Asset_HW_PhysicalDisk) As Boolean
        Function Delete_Asset_HW_PhysicalDisk(DeviceID As String, Name As String) As Boolean
        Function Update_Asset_HW_PhysicalDisk(Asset As PelbeVel.Asset_HW_PhysicalDisk) As Boolean
        Function CheckIfExist_Asset_HW_PhysicalDisk(DeviceID As String, Name As String) As Boolean
    End Interface

End Module
