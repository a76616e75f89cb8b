' Collects health readings for one monitored host and records Windows service monitor results. The
' getter functions read memory over SNMP, disk space and file presence over WMI, and datastore
' space over VMware. Each returns a filled data object, or Nothing when the agent is missing,
' disconnected or throws. The service monitors share the host's WMIAgent, ServerDBlog and
' LogMessageEventCollection: each writes a data row through SNMP_AddMonitorData, runs
' checkStringBasedMonitorThreshold when an action is registered for the monitor, and ends with
' SNMP_UpdateMonitorStatus. VMAgent is created lazily by InitVMAgent on first VMware use.
Imports System.IO
Imports System.Net
Imports System.Threading
Imports LiteDB
Imports PelbeVel
Imports mdDefaults
Imports NSSnmpInfo
Imports NSWMI
Imports nsvmware
Imports System.DirectoryServices.Protocols
Imports System.Net.Sockets
Imports FGReport
Imports System.Security.Cryptography
Imports NSLinuxInfo
Imports Renci.SshNet
Imports NSvCenter
Imports System.ComponentModel
Imports System.DirectoryServices
Imports NSOracleInfo
Imports NSDhcpClient
Imports System.Data.SqlClient
Imports edtFTPnet
Imports Newtonsoft.Json
Imports StackExchange.Redis
Imports CredentialManagement
Imports System.Data.Odbc
Imports NSnotification
Imports FGServerComm
Imports System.Management

Partial Public Class SyslogHost

    ''' <summary>
    ''' Picks the SNMP memory queries from the vendor prefix of the device's sysObjectID, running
    ''' three separate prefix checks in turn against the same MemoryData. A matching branch fills
    ''' two values from the device and derives the third. When the ID is Nothing or matches no
    ''' branch, the MemoryData comes back with its default fields rather than Nothing.
    ''' </summary>
    Public Function SNMPgetMemoryInformation() As MemoryData
        Try
            Dim MemData As MemoryData = New MemoryData
            If Not IsNothing(DeviceConfiguration.SNMP_SysObjectID) Then
                ' Left returns the whole string when the ID is shorter than 16 characters, so a
                ' short ID fails both comparisons instead of raising.
                Dim OIDstart As String = Left(DeviceConfiguration.SNMP_SysObjectID, 16)
                If OIDstart.Equals("1.3.6.1.4.1.8072") Or OIDstart.Equals("1.3.6.1.4.1.2021") Then 'NET-SNMP
                    ' Only this branch checks snmpClient; in the Cisco and Windows branches a
                    ' Nothing snmpClient raises, the Catch logs it, and the function returns
                    ' Nothing.
                    If Not IsNothing(snmpClient) Then
                        MemData.usedmemory = snmpClient.getSNMPWindowsMemUsed(Me.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                        MemData.totalmemory = snmpClient.getSNMPWindowsMemTotal(Me.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                        ' Free memory is derived rather than queried: used 3000 and total 8000
                        ' give free 5000.
                        MemData.freememory = MemData.totalmemory - MemData.usedmemory
                    End If
                End If
            End If
            If Not IsNothing(DeviceConfiguration.SNMP_SysObjectID) Then
                ' With a dot appended, 14 characters hold enterprise 9 and its dot, so 94 or 9148
                ' does not match.
                Dim OIDstart As String = Left(DeviceConfiguration.SNMP_SysObjectID & ".", 14)
                If OIDstart.Equals("1.3.6.1.4.1.9.") Then 'cisco
                    Select Case DeviceConfiguration.SNMP_SysObjectID
                        ' These four listed IDs use the older total and free query pair and derive
                        ' used. Every other ID under this prefix goes through Case Else, which
                        ' queries used and free and derives total. The Cisco calls pass an empty
                        ' string where the other branches pass the configured protocol version.
                        Case "1.3.6.1.4.1.9.1.724", "1.3.6.1.4.1.9.1.725", "1.3.6.1.4.1.9.1.726", "1.3.6.1.4.1.9.1.727"
                            MemData.totalmemory = snmpClient.getSNMPCiscoOldMemTotal(Me.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, "")
                            MemData.freememory = snmpClient.getSNMPCiscoOldMemFree(Me.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, "")
                            ' Total 256 and free 56 give used 200.
                            MemData.usedmemory = MemData.totalmemory - MemData.freememory
                        Case Else
                            MemData.usedmemory = snmpClient.getSNMPCiscoMemUsed(Me.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, "")
                            MemData.freememory = snmpClient.getSNMPCiscoMemFree(Me.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, "")
                            ' Used 200 and free 56 give total 256, the mirror of the older pair
                            ' above.
                            MemData.totalmemory = MemData.usedmemory + MemData.freememory
                    End Select

                End If
            End If
            If Not IsNothing(DeviceConfiguration.SNMP_SysObjectID) Then
                Dim OIDstart As String = Left(DeviceConfiguration.SNMP_SysObjectID, 15)
                If OIDstart.Equals("1.3.6.1.4.1.311") Then 'MicroSoft Windows
                    ' Uses the same Windows memory queries, and the same free = total - used
                    ' derivation, as the NET-SNMP branch.
                    MemData.usedmemory = snmpClient.getSNMPWindowsMemUsed(Me.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                    MemData.totalmemory = snmpClient.getSNMPWindowsMemTotal(Me.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                    MemData.freememory = MemData.totalmemory - MemData.usedmemory
                End If
            End If
            Return MemData
        Catch ex As Exception
            ' Any exception discards the partly filled MemoryData, so callers must handle Nothing.
            RaiseEvent WriteToErrorLog("Error in SNMPgetMemoryInformation", ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads free and total space for one drive through the connected WMI agent and derives used
    ''' space. Nothing means the agent is absent or disconnected, or the call threw. A connected
    ''' agent that returns no list still yields an empty StorageData.
    ''' </summary>
    Public Function WMIgetStorageInformation(Drive As String) As StorageData
        Try
            Dim HDDData As StorageData = New StorageData()
            If Not IsNothing(WMIAgent) Then
                If WMIAgent.IsConnected Then
                    Dim StorageData As ArrayList = WMIAgent.WMIgetStorageSpace(Drive)
                    If Not IsNothing(StorageData) Then
                        ' The list is positional: index 0 is free space and index 1 is total. A
                        ' list shorter than two raises and ends in the Catch.
                        HDDData.freestorage = StorageData(0)
                        HDDData.totalstorage = StorageData(1)
                        ' The difference is rounded, so total 100 and free 40.4 give used 60, not
                        ' 59.6.
                        HDDData.usedstorage = Math.Round(HDDData.totalstorage - HDDData.freestorage)
                    End If
                    Return HDDData
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' Failures here return Nothing after raising WriteToErrorLog.
            RaiseEvent WriteToErrorLog("Error in WMIgetStorageInformation", ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks whether a path exists on the host over WMI and packs the answer into an SNMP_Data
    ''' record, with the path carried in OID.
    ''' </summary>
    Public Function WMIgetFileExistInformation(Path As String) As SNMP_Data
        Try
            Dim SNMPData As SNMP_Data = New SNMP_Data
            If Not IsNothing(WMIAgent) Then
                If WMIAgent.IsConnected Then
                    Dim FileExist As Integer = WMIAgent.WMIgetFileExist(Path)
                    ' Only a result of exactly 1 counts as present, and every other integer lands
                    ' in the Not Exist branch with DataLoss 100. MonitorStatus is True in both
                    ' branches because the check itself completed.
                    If FileExist = 1 Then
                        SNMPData.DataType = MonitorDataType.Int.ToString
                        SNMPData.DataLoss = 0
                        SNMPData.MonitorStatus = True
                        SNMPData.Status = True
                        SNMPData.StatusText = "Exist"
                        SNMPData.OID = Path
                    Else
                        SNMPData.DataType = MonitorDataType.Int.ToString
                        SNMPData.DataLoss = 100
                        SNMPData.MonitorStatus = True
                        SNMPData.Status = False
                        SNMPData.StatusText = "Not Exist"
                        SNMPData.OID = Path
                    End If

                    Return SNMPData
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' Unlike the sibling getters that log, an exception here returns Nothing without
            ' raising WriteToErrorLog.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates a SOAP-session VMware agent and logs it in against the device address, but only when
    ''' a VMware credential ID is set and no agent exists yet. An existing agent is kept whatever
    ''' its connection state, so a dropped session is not renewed here.
    ''' </summary>
    Sub InitVMAgent()
        Try
            If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialVMware_ID) Then
                If Not IsNothing(DeviceConfiguration.CredentialVMware_ID) Then
                    If IsNothing(VMAgent) Then
                        VMAgent = New VMwareAgent(VMwareAgent.VMwareSessionType.SOAP)
                        ' If Login throws, VMAgent has already been assigned, so later calls see a
                        ' non-Nothing agent and skip creation. They then rely on isConnected to
                        ' reject it.
                        VMAgent.Login(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialVMware)
                    Else
                        If VMAgent.isConnected Then
                            'already connnected
                        Else
                            'need reconnect
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in InitVMAgent", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Returns datastore figures for the named store from the VMware agent, creating the agent on
    ''' first use. Nothing comes back when no VMware credential ID is set, when the agent is not
    ''' connected, or when any step throws. Errors are not logged here.
    ''' </summary>
    Public Function VMwaregetStorageInformation(Drive As String) As StorageData
        Try
            If IsNothing(VMAgent) Then
                InitVMAgent()
            End If
            If Not IsNothing(VMAgent) Then
                If VMAgent.isConnected Then
                    Return VMAgent.getDatastoreData(Drive)
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Tracks installs and removals of Windows services by comparing the current WMI service list
    ''' with the list saved in snmpConf.ServicesMonitorData by the previous run. A run with no saved
    ''' list only stores a baseline. Later runs record each change, or a "No Services Changed" row,
    ''' and then replace the baseline with the current list, so the next run compares against this
    ''' one.
    ''' </summary>
    Public Sub MonitorWMI_WindowsServices(snmpConf As PelbeVel.SNMPMonitorConfiguration, StatTime As Long)
        Dim LogMessageEventAction As New mLogMessageEventAction
        Dim InstallServices As List(Of PelbeVel.WindowsServiceInfo) = Nothing
        Try
            If Not IsNothing(snmpConf.ServicesMonitorData) Then
                InstallServices = snmpConf.ServicesMonitorData
                If Not String.IsNullOrEmpty(snmpConf.WQL) Then 'excludes
                    ' Here WQL holds a comma-separated list of service names to exclude. Entries
                    ' are not trimmed, so a space after a comma becomes part of the name and will
                    ' not match ServiceName.
                    Dim TempExcludeServicesArr() As String = Split(snmpConf.WQL, ",")
                    If Not IsNothing(TempExcludeServicesArr) Then
                        For Each TempExcludeServices As String In TempExcludeServicesArr
                            RemoveServiceFromServiceList(TempExcludeServices, InstallServices)
                        Next
                    Else

                    End If
                Else

                End If
            End If
            ' When the agent is absent or disconnected, nothing below runs except the final status
            ' update, which saves snmpConf with its status unchanged. The exclusions above have
            ' still been applied to the saved list, because InstallServices is the same List
            ' object and is edited in place.
            If Not IsNothing(WMIAgent) Then
                If WMIAgent.IsConnected Then
                    Dim WMIsServices As List(Of PelbeVel.WindowsServiceInfo) = WMIAgent.WMIgetAllServices()
                    If Not IsNothing(WMIsServices) Then
                        If Not String.IsNullOrEmpty(snmpConf.WQL) Then 'exclude
                            ' The same exclusions are applied to the fresh list, so excluded
                            ' services never appear as installed or removed in the comparison.
                            Dim TempExcludeServicesArr() As String = Split(snmpConf.WQL, ",")
                            If Not IsNothing(TempExcludeServicesArr) Then
                                For Each TempExcludeServices As String In TempExcludeServicesArr
                                    RemoveServiceFromServiceList(TempExcludeServices, WMIsServices)
                                Next
                            Else

                            End If
                        Else

                        End If

                        'first scan
                        If IsNothing(snmpConf.ServicesMonitorData) Then
                            ' A missing or empty saved list makes this a first scan: the current
                            ' list is stored as the baseline, and no data row or threshold check
                            ' happens on this run.
                            snmpConf.ServicesMonitorData = WMIsServices
                        Else
                            If snmpConf.ServicesMonitorData.Count = 0 Then
                                snmpConf.ServicesMonitorData = WMIsServices
                            Else
                                'find out changes 
                                Dim ServicesChanges As List(Of PelbeVel.WindowsServiceInstallInfo) = WMIAgent.WMIgetServicesInstallUninstall(WMIsServices, InstallServices)
                                ' Nothing from the comparison yields the Warning path below with
                                ' DataLoss 100. An empty list means nothing changed.
                                If Not IsNothing(ServicesChanges) Then
                                    If ServicesChanges.Count > 0 Then
                                        Console.WriteLine("ServiceState Changes " & ServicesChanges.Count)
                                        For Each Change As PelbeVel.WindowsServiceInstallInfo In ServicesChanges
                                            Dim RawStr As String = ""
                                            ' RawStr puts the display name in brackets, followed
                                            ' by the InstallState enum name. It becomes the text
                                            ' of the bucket, of the data row and, for now, of
                                            ' LastTextValue.
                                            RawStr = "Service [" & Change.DisplayName & "] " & Change.InstallState.ToString
                                            Try
                                                ' One SERVICESSTATE bucket per monitor; an existing
                                                ' bucket gets the new Val, TextVal and time.
                                                Dim TempDatabucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpConf.DataBuckets, "SERVICESSTATE")
                                                If Not IsNothing(TempDatabucket) Then
                                                    TempDatabucket.Val = 1
                                                    TempDatabucket.TextVal = RawStr
                                                    TempDatabucket.DateTimeUTC = StatTime
                                                Else
                                                    Dim TempDatabucketNew As New DataBucket
                                                    TempDatabucketNew.Key = "SERVICESSTATE"
                                                    TempDatabucketNew.Description = "Service Install State - " & snmpConf.OID
                                                    TempDatabucketNew.MonType = MonitorType.ServicesInstallState
                                                    TempDatabucketNew.Val = 1
                                                    TempDatabucketNew.TextVal = RawStr
                                                    TempDatabucketNew.DateTimeUTC = StatTime
                                                    TempDatabucketNew.Legend = "State"
                                                    snmpConf.DataBuckets.Add(TempDatabucketNew)
                                                End If
                                            Catch ex As Exception

                                            End Try
                                            ' Each change writes its own data row with value 1 at
                                            ' the same StatTime, so three changes in one run give
                                            ' three rows.
                                            snmpConf.LastValue = 1
                                            snmpConf.LastTextValue = RawStr
                                            ServerDBlog.SNMP_AddMonitorData(INET_ATON(IPAddress), StatTime, snmpConf.MonitorID, 1, RawStr, 0, 0)
                                            Dim MonitorID As Integer = 0
                                            ' Threshold actions are looked up under
                                            ' "SERVICESMONITOR_" plus the monitor ID. Find gives a
                                            ' negative index when none is registered, and then no
                                            ' check runs. The check receives the bare install
                                            ' state name, not RawStr.
                                            MonitorID = LogMessageEventCollection.Find("SERVICESMONITOR_" & snmpConf.MonitorID)
                                            If MonitorID >= 0 Then
                                                LogMessageEventAction = LogMessageEventCollection.Item(MonitorID)
                                                ' snmpConf is replaced by the returned
                                                ' configuration, so later assignments and the final
                                                ' status update act on that object.
                                                snmpConf = checkStringBasedMonitorThreshold(snmpConf, Change.InstallState.ToString, DeviceConfiguration, StatTime, LogMessageEventAction)
                                            End If
                                        Next
                                        ' These assignments run after every threshold check, so
                                        ' Status ends as 1 and LastTextValue as "Services
                                        ' Changed", whatever the loop set.
                                        snmpConf.Status = 1
                                        snmpConf.StatusText = "OK"
                                        snmpConf.LastValue = 1
                                        snmpConf.LastTextValue = "Services Changed"
                                    Else
                                        Try
                                            ' With no changes, the bucket is reset to value 0, so
                                            ' it no longer carries the text of an earlier change.
                                            Dim TempDatabucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpConf.DataBuckets, "SERVICESSTATE")
                                            If Not IsNothing(TempDatabucket) Then
                                                TempDatabucket.Val = 0
                                                TempDatabucket.TextVal = "No Services Changed"
                                                TempDatabucket.DateTimeUTC = StatTime
                                            Else
                                                Dim TempDatabucketNew As New DataBucket
                                                TempDatabucketNew.Key = "SERVICESSTATE"
                                                TempDatabucketNew.Description = "Service Install State - " & snmpConf.OID
                                                TempDatabucketNew.MonType = MonitorType.ServicesInstallState
                                                TempDatabucketNew.Val = 0
                                                TempDatabucketNew.TextVal = "No Services Changed"
                                                TempDatabucketNew.DateTimeUTC = StatTime
                                                TempDatabucketNew.Legend = "State"
                                                snmpConf.DataBuckets.Add(TempDatabucketNew)
                                            End If
                                        Catch ex As Exception

                                        End Try
                                        ServerDBlog.SNMP_AddMonitorData(INET_ATON(IPAddress), StatTime, snmpConf.MonitorID, 0, "No Services Changed", 0, 0)
                                        snmpConf.Status = 1
                                        snmpConf.StatusText = "OK"
                                        snmpConf.LastValue = 0
                                        snmpConf.LastTextValue = "No Services Changed"
                                    End If
                                Else
                                    ' A failed comparison writes a value 0 row with DataLoss 100
                                    ' and clears OldCounterStrValue.
                                    ServerDBlog.SNMP_AddMonitorData(INET_ATON(IPAddress), StatTime, snmpConf.MonitorID, 0, "Services Failed", 100, 0)
                                    snmpConf.Status = 0
                                    snmpConf.OldCounterStrValue = ""
                                    snmpConf.StatusText = "Warning"
                                    snmpConf.LastValue = 0
                                    snmpConf.LastTextValue = "Services Monitor Failed"
                                End If
                                ' The current list becomes the baseline in all three outcomes,
                                ' including a failed comparison.
                                snmpConf.ServicesMonitorData = WMIsServices
                            End If
                        End If
                    Else
                        ' Nothing from WMIgetAllServices leaves the previous baseline untouched
                        ' and marks the monitor failed.
                        ServerDBlog.SNMP_AddMonitorData(INET_ATON(IPAddress), StatTime, snmpConf.MonitorID, 0, "Services Monitor Failed", 100, 0)
                        snmpConf.Status = 0
                        snmpConf.OldCounterStrValue = ""
                        snmpConf.StatusText = "No Services Received From Server"
                        snmpConf.LastValue = 0
                        snmpConf.LastTextValue = "Services Monitor Failed"
                    End If


                Else

                End If

            Else

            End If


            ' Runs on every path out of the Try, including when the WMI agent is missing or
            ' disconnected.
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpConf)
        Catch ex As Exception
            ' An exception skips the final status update, so the database keeps the previous
            ' status.
            RaiseEvent WriteToErrorLog("Error in MonitorWMI_WindowsServices", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Removes every entry whose ServiceName equals the given name, editing the passed list itself.
    ''' The return value is that same list, or Nothing if RemoveAll throws. Callers rely on the
    ''' in-place edit, not on the return value.
    ''' </summary>
    Private Function RemoveServiceFromServiceList(ServiceName As String, ServiceList As List(Of PelbeVel.WindowsServiceInfo)) As List(Of PelbeVel.WindowsServiceInfo)
        Try
            If Not IsNothing(ServiceList) Then
                ServiceList.RemoveAll(Function(x) x.ServiceName = ServiceName)
            End If
            Return ServiceList
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Polls one Windows service over WMI, using the monitor's OID as the service identifier, and
    ''' maps its state to a status, a data row value and data loss. Running gives status 1, value 1
    ''' and DataLoss 0. Stopped gives status 2 and value 0. Not Installed, or no answer, gives
    ''' status 0 and value 3. Any other state gives status 2 with the state text. Every state but
    ''' Running carries DataLoss 100.
    ''' </summary>
    Public Sub MonitorWMI_WindowsService(snmpconf As PelbeVel.SNMPMonitorConfiguration, StatTime As Long)
        Dim ID As String = snmpconf.OID
        Dim LogMessageEventAction As New mLogMessageEventAction
        Try
            Dim ServiceData As PelbeVel.WindowsServiceInfo = Nothing
            If Not IsNothing(WMIAgent) Then
                If WMIAgent.IsConnected Then
                    ServiceData = WMIAgent.WMIgetWindowsServiceStatus(ID)
                    ' Status, StatusText and LastValue are preset to OK before the state is known,
                    ' and the Select below then overrides Status.
                    snmpconf.Status = 1
                    snmpconf.StatusText = "OK"
                    snmpconf.LastValue = 1
                    If Not IsNothing(ServiceData) Then snmpconf.LastTextValue = ServiceData.State
                Else
                    ' A disconnected agent writes no data row, only the status, with the agent's
                    ' LoginStatus as the text.
                    snmpconf.Status = 0
                    snmpconf.StatusText = WMIAgent.LoginStatus
                    snmpconf.LastValue = 0
                    snmpconf.LastTextValue = ""
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Return
                End If
            Else
                ' With no agent, an "Unknown" row with DataLoss 100 is written before the status
                ' update.
                ServerDBlog.SNMP_AddMonitorData(INET_ATON(IPAddress), StatTime, snmpconf.MonitorID, 0, "Unknown", 100, 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "No WMI Agent"
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            If Not IsNothing(ServiceData) Then
                Select Case ServiceData.State
                    Case "Running"
                        snmpconf.Status = 1
                        snmpconf.OldCounterStrValue = ServiceData.State
                        ServerDBlog.SNMP_AddMonitorData(INET_ATON(IPAddress), StatTime, snmpconf.MonitorID, 1, "Running", 0, ServiceData.ResponseTime)
                    Case "Stopped"
                        snmpconf.Status = 2
                        snmpconf.OldCounterStrValue = ServiceData.State
                        ServerDBlog.SNMP_AddMonitorData(INET_ATON(IPAddress), StatTime, snmpconf.MonitorID, 0, "Stopped", 100, ServiceData.ResponseTime)
                    Case "Not Installed"
                        snmpconf.Status = 0
                        snmpconf.OldCounterStrValue = ServiceData.State
                        ServerDBlog.SNMP_AddMonitorData(INET_ATON(IPAddress), StatTime, snmpconf.MonitorID, 3, "Not Installed", 100, ServiceData.ResponseTime)
                    Case Else
                        snmpconf.Status = 2
                        snmpconf.OldCounterStrValue = ServiceData.State
                        ServerDBlog.SNMP_AddMonitorData(INET_ATON(IPAddress), StatTime, snmpconf.MonitorID, 0, ServiceData.State, 100, ServiceData.ResponseTime)
                End Select

                Dim MonitorID As Integer = 0
                ' Single-service monitors use the "SERVICEMONITOR_" key, which differs from the
                ' plural "SERVICESMONITOR_" key of the install-change monitor.
                MonitorID = LogMessageEventCollection.Find("SERVICEMONITOR_" & snmpconf.MonitorID)
                If MonitorID >= 0 Then
                    LogMessageEventAction = LogMessageEventCollection.Item(MonitorID)
                    snmpconf = checkStringBasedMonitorThreshold(snmpconf, ServiceData.State, DeviceConfiguration, StatTime, LogMessageEventAction)
                End If
            Else
                ' A Nothing result from the agent is recorded as Not Installed with response time
                ' 0, and no threshold check runs.
                snmpconf.Status = 0
                snmpconf.OldCounterStrValue = "Not Installed"
                ServerDBlog.SNMP_AddMonitorData(INET_ATON(IPAddress), StatTime, snmpconf.MonitorID, 3, "Not Installed", 100, 0)
            End If
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Catch ex As Exception
            ' On an exception no data row is written: the message becomes StatusText and the
            ' status is saved.
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Finally
            LogMessageEventAction = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Records a service state pushed in by an agent rather than polled, taking ValueStr as the
    ''' state and ResponseTime as given. The state mapping, threshold lookup and status save match
    ''' MonitorWMI_WindowsService. UpdateSNMPMonitor then receives the configuration, which after a
    ''' threshold check is the object that check returned.
    ''' </summary>
    Public Sub MonitorWMI_WindowsService_Agent(snmpconf As PelbeVel.SNMPMonitorConfiguration, StatTime As Long, Value As Double, ValueStr As String, Dataloss As Integer, ResponseTime As Integer)
        Dim ID As String = snmpconf.OID
        Dim ServiceData As New PelbeVel.WindowsServiceInfo
        Dim LogMessageEventAction As New mLogMessageEventAction
        Try
            ServiceData.ResponseTime = ResponseTime
            ServiceData.State = ValueStr

            Select Case ServiceData.State
                Case "Running"
                    snmpconf.Status = 1
                    snmpconf.OldCounterStrValue = ServiceData.State
                    ServerDBlog.SNMP_AddMonitorData(INET_ATON(IPAddress), StatTime, snmpconf.MonitorID, 1, "Running", 0, ServiceData.ResponseTime)
                Case "Stopped"
                    snmpconf.Status = 2
                    snmpconf.OldCounterStrValue = ServiceData.State
                    ServerDBlog.SNMP_AddMonitorData(INET_ATON(IPAddress), StatTime, snmpconf.MonitorID, 0, "Stopped", 100, ServiceData.ResponseTime)
                Case "Not Installed"
                    snmpconf.Status = 0
                    snmpconf.OldCounterStrValue = ServiceData.State
                    ServerDBlog.SNMP_AddMonitorData(INET_ATON(IPAddress), StatTime, snmpconf.MonitorID, 3, "Not Installed", 100, ServiceData.ResponseTime)
                Case Else
                    snmpconf.Status = 2
                    snmpconf.OldCounterStrValue = ServiceData.State
                    ServerDBlog.SNMP_AddMonitorData(INET_ATON(IPAddress), StatTime, snmpconf.MonitorID, 0, ServiceData.State, 100, ServiceData.ResponseTime)
            End Select

            Dim MonitorID As Integer = 0
            MonitorID = LogMessageEventCollection.Find("SERVICEMONITOR_" & snmpconf.MonitorID)
            If MonitorID >= 0 Then
                LogMessageEventAction = LogMessageEventCollection.Item(MonitorID)
                snmpconf = checkStringBasedMonitorThreshold(snmpconf, ServiceData.State, DeviceConfiguration, StatTime, LogMessageEventAction)
            End If


            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            ' Called after the database update on both the normal path and the exception path.
            Me.UpdateSNMPMonitor(snmpconf)
        Catch ex As Exception
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            Me.UpdateSNMPMonitor(snmpconf)
        Finally
            LogMessageEventAction = Nothing
            ServiceData = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Fetches the service list that WMIQueryServices returns and hands it to AddWindowsServiceInfo
    ''' when the agent is connected. A missing agent, a missing list or any exception leaves things
    ''' unchanged, without logging.
    ''' </summary>
    Public Sub MonitorWMI_WindowsServicesNotRunning()
        Try
            If Not IsNothing(WMIAgent) Then
                If WMIAgent.IsConnected Then
                    Dim AllNoRunningSevicesInfo As List(Of PelbeVel.WindowsServiceInfo) = WMIAgent.WMIQueryServices()
                    If Not IsNothing(AllNoRunningSevicesInfo) Then
                        AddWindowsServiceInfo(AllNoRunningSevicesInfo)
                    End If
                Else

                End If
            End If
        Catch ex As Exception

        End Try
    End Sub


End Class
