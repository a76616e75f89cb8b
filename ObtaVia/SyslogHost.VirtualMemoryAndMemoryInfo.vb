' Collects physical memory, virtual memory and CPU figures for one monitored host, mainly through
' the WMI agent held in WMIAgent, with snmpClient or a network agent used on some paths. Both
' virtual-memory routines follow the same pipeline: derive used, free and percent values, write a
' statistics row, upsert five keyed data buckets on the monitor configuration, record the last
' free/used values on DeviceConfiguration, build LastTextValue, and run a threshold check whose
' action is looked up by "VIRTUALMEMORYMONITOR_" plus the monitor ID. One routine polls WMIAgent
' itself; the other takes figures the caller has already received. MonitorWMI_CPU_MEM creates and
' wires WMIAgent when it is missing. The remaining functions return MemoryData, version text or a
' process list, and each returns Nothing when an exception is caught.
Imports System.Data.SqlClient
Imports PelbeVel
Imports System.Runtime.CompilerServices
Imports REST_FG.MerakiClient
Imports Newtonsoft.Json
Imports System.Net
Imports FGTeams
Imports System.Net.Mail
Imports NSslackClient
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports FGServerCommGeneral
Imports EvteLinTransfer
Imports NSSnmpInfo

Partial Public Class SyslogHost

#Region "New routines to read Statistics Agent based"
#Region "WMI"
    ''' <summary>
    ''' Reads virtual memory over the WMI agent, stores the row and data values, builds the status
    ''' text and runs the threshold check.
    ''' </summary>
    Public Sub MonitorWMI_VirtualMemory(ByVal snmpconf As SNMPMonitorConfiguration, ByVal StatTime As Long)
        ' Every exit path ends in ServerDBlog.SNMP_UpdateMonitorStatus, so the stored monitor
        ' status always reflects this poll, whether it succeeded, was skipped or failed.
        Try
            Dim memUsed As Long = 0
            Dim memTotal As Long = 0
            Dim memFree As Long = 0
            Dim usedPercent As Long
            Dim freePercent As Long
            ' The agent must exist and be connected before any reading. Otherwise a row of zeros
            ' is stored and the method leaves before the threshold check.
            If Not IsNothing(WMIAgent) Then
                If WMIAgent.IsConnected Then
                    memFree = WMIAgent.WMIgetFreeVirtualMemory
                    memTotal = WMIAgent.WMIgetTotalVirtualMemory
                    ' Used is derived as total minus free, because the agent reports only those
                    ' two virtual-memory figures.
                    memUsed = memTotal - memFree
                    ' "/" is floating-point division and CLng rounds half to even. Example: 3 GB
                    ' used of 8 GB gives 37.5, stored as 38, and free 62.5 becomes 62, so the two
                    ' percentages still sum to 100.
                    usedPercent = CLng(memUsed / memTotal * 100)
                    freePercent = CLng(memFree / memTotal * 100)
                    ' The row takes used bytes and memTotal - memUsed, which is memFree again. The
                    ' trailing argument is always 0 here.
                    ServerDBlog.WriteDataDeviceVirtualMemUsageStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), memUsed, memTotal - memUsed, 0)
                    Try
                        ' Each of the five buckets is an upsert by key. An existing bucket only
                        ' gets its value and timestamp refreshed, while a new one also gets its
                        ' description, type and legend before being added to snmpconf.DataBuckets.
                        Dim dbucket As DataBucket
                        ' Each bucket has its own Try with an empty Catch, so a failure on one key
                        ' does not stop the remaining buckets or the status update that follows.
                        dbucket = DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZEVIRTUALMEMORY")
                        If Not IsNothing(dbucket) Then
                            dbucket.Val = memTotal
                            dbucket.DateTimeUTC = StatTime
                        Else
                            dbucket = New DataBucket
                            dbucket.Key = "TOTALSIZEVIRTUALMEMORY"
                            dbucket.Description = "Total Virtual Memory size in Bytes"
                            dbucket.MonType = MonitorType.VirtualMemory
                            dbucket.Val = memTotal
                            dbucket.DateTimeUTC = StatTime
                            dbucket.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(dbucket)
                        End If
                    Catch ex5 As Exception

                    End Try


                    Try
                        Dim dbucket As DataBucket
                        dbucket = DataBucketKeyExist(snmpconf.DataBuckets, "FREEVIRTUALMEMORY")
                        If Not IsNothing(dbucket) Then
                            dbucket.Val = memFree
                            dbucket.DateTimeUTC = StatTime
                        Else
                            dbucket = New DataBucket
                            dbucket.Key = "FREEVIRTUALMEMORY"
                            dbucket.Description = "Free Virtual Memory in Bytes"
                            dbucket.MonType = MonitorType.VirtualMemory
                            dbucket.Val = memFree
                            dbucket.DateTimeUTC = StatTime
                            dbucket.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(dbucket)
                        End If
                    Catch ex5 As Exception

                    End Try
                    Try
                        Dim dbucket As DataBucket
                        ' Percent buckets use the rounded Long values computed above, with "%" as
                        ' the legend instead of "Bytes".
                        dbucket = DataBucketKeyExist(snmpconf.DataBuckets, "FREEVIRTUALMEMORYPERCENT")
                        If Not IsNothing(dbucket) Then
                            dbucket.Val = freePercent
                            dbucket.DateTimeUTC = StatTime
                        Else
                            dbucket = New DataBucket
                            dbucket.Key = "FREEVIRTUALMEMORYPERCENT"
                            dbucket.Description = "Free Virtual Memory in Percent"
                            dbucket.MonType = MonitorType.VirtualMemory
                            dbucket.Val = freePercent
                            dbucket.DateTimeUTC = StatTime
                            dbucket.Legend = "%"
                            snmpconf.DataBuckets.Add(dbucket)
                        End If
                    Catch ex5 As Exception

                    End Try
                    Try
                        Dim dbucket As DataBucket
                        dbucket = DataBucketKeyExist(snmpconf.DataBuckets, "USEDVIRTUALMEMORY")
                        If Not IsNothing(dbucket) Then
                            dbucket.Val = memUsed
                            dbucket.DateTimeUTC = StatTime
                        Else
                            dbucket = New DataBucket
                            dbucket.Key = "USEDVIRTUALMEMORY"
                            dbucket.Description = "Used Virtual Memory in Bytes"
                            dbucket.MonType = MonitorType.VirtualMemory
                            dbucket.Val = memUsed
                            dbucket.DateTimeUTC = StatTime
                            dbucket.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(dbucket)
                        End If
                    Catch ex5 As Exception

                    End Try
                    Try
                        Dim dbucket As DataBucket
                        dbucket = DataBucketKeyExist(snmpconf.DataBuckets, "USEDVIRTUALMEMORYPERCENT")
                        If Not IsNothing(dbucket) Then
                            dbucket.Val = usedPercent
                            dbucket.DateTimeUTC = StatTime
                        Else
                            dbucket = New DataBucket
                            dbucket.Key = "USEDVIRTUALMEMORYPERCENT"
                            dbucket.Description = "Used Virtual Memory in Percent"
                            dbucket.MonType = MonitorType.VirtualMemory
                            dbucket.Val = usedPercent
                            dbucket.DateTimeUTC = StatTime
                            dbucket.Legend = "%"
                            snmpconf.DataBuckets.Add(dbucket)
                        End If
                    Catch ex5 As Exception

                    End Try


                    ' Status 1 with "OK" marks a successful read. LastValue is the free byte
                    ' count, the same figure the threshold check compares below.
                    snmpconf.Status = 1
                    snmpconf.StatusText = "OK"
                    snmpconf.LastValue = memFree
                Else
                    ' A disconnected agent still records a zero row for this StatTime.
                    ServerDBlog.WriteDataDeviceVirtualMemUsageStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), 0, 0, 0)
                    ' RunFirstTime is set again only on this disconnected path. The status text is
                    ' the agent's own login status, so the stored reason is the agent's.
                    snmpconf.RunFirstTime = True
                    snmpconf.Status = 0
                    snmpconf.StatusText = WMIAgent.LoginStatus
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub
                End If
            Else
                ' With no agent object at all, the text is fixed and RunFirstTime is left as it
                ' was.
                ServerDBlog.WriteDataDeviceVirtualMemUsageStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), 0, 0, 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "No WMI Agent"
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            ' LastmemFreeVal is clamped to zero when both figures are zero or when used exceeds
            ' total, so it never goes negative. Example: total 8000 and used 3000 store 5000.
            If memTotal = 0 And memUsed = 0 Then
                DeviceConfiguration.LastmemFreeVal = 0
            Else
                If memTotal < memUsed Then
                    DeviceConfiguration.LastmemFreeVal = 0
                Else
                    DeviceConfiguration.LastmemFreeVal = memTotal - memUsed
                End If
            End If
            ' LastmemUsedVal is stored unclamped, as read.
            DeviceConfiguration.LastmemUsedVal = memUsed
            Try
                ' The unit is chosen by the free size, the figure printed. Example: free
                ' 2147483648 bytes is 2048 MB, which is over 999, so it is shown as "2.00 GB".
                If (memFree / 1024) / 1024 > 999 Then
                    Dim MemValueMB As Double
                    MemValueMB = (memFree / 1024) / 1024 / 1024
                    ' CalcBytesShortSizeDescr formats the total in its own units. LastValue is
                    ' assigned again in both branches, keeping it equal to memFree.
                    snmpconf.LastTextValue = "Used " & usedPercent & "% - Free " & MemValueMB.ToString("0.00") & " GB of " & mdSyslogFunctions.CalcBytesShortSizeDescr(memTotal)
                    snmpconf.LastValue = memFree
                Else
                    Dim MemValueMB As Double
                    MemValueMB = (memFree / 1024) / 1024
                    snmpconf.LastTextValue = "Used " & usedPercent & "% - Free " & MemValueMB.ToString("0.00") & " MB of " & mdSyslogFunctions.CalcBytesShortSizeDescr(memTotal)
                    snmpconf.LastValue = memFree
                End If
            Catch ex2 As Exception
                ' A formatting failure is logged but does not stop the threshold check or the
                ' status save.
                RaiseEvent WriteToErrorLog("SNMPStatistics - Virtual Memory - calculate percentused and MB/GB " & IPAddress & " ", ex2.Message)
            End Try

            Dim index As Integer = 0
            ' Find returns a negative index when no event action is registered for this monitor
            ' ID. In that case the threshold step is skipped and only the status is saved.
            index = LogMessageEventCollection.Find("VIRTUALMEMORYMONITOR_" & snmpconf.MonitorID)
            If index >= 0 Then
                ' The fresh instance is replaced at once by the collection entry on the next line.
                Dim eventAction As New PelbeVel.mLogMessageEventAction
                eventAction = LogMessageEventCollection(index)
                ' The handler returns the configuration, and that result replaces the local
                ' snmpconf, so the status saved next includes any change made by the threshold
                ' check.
                snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, memFree, DeviceConfiguration, StatTime, eventAction)
            Else
                'no threshold configured

            End If
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Catch ex As Exception
            ' Any unexpected error turns the monitor to status 0 with the exception text, clears
            ' the display text and still persists that state.
            RaiseEvent WriteToErrorLog("Error in MonitorWMI_VirtualMemory", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub

    ''' <summary>
    ''' Same pipeline as MonitorWMI_VirtualMemory, but the used and free byte counts come from the
    ''' caller rather than from WMIAgent, so there is no connection check and no zero-row path.
    ''' </summary>
    Public Sub MonitorWMI_VirtualMemory_Agent(ByVal snmpconf As SNMPMonitorConfiguration, ByVal StatTime As Long, ByVal Used As Long, ByVal Free As Long, Largest As Long)
        Dim memUsed As Long = 0
        Dim memTotal As Long = 0
        Dim memFree As Long = 0
        Dim usedPercent As Long
        Dim freePercent As Long
        Try

            ' The statistics row, buckets and OK status are written only when a configuration
            ' object is supplied.
            If Not IsNothing(snmpconf) Then
                memFree = Free
                memUsed = Used
                ' Total is rebuilt as free plus used. Example: Used 6 GB and Free 2 GB give a
                ' total of 8 GB, 75% used and 25% free.
                memTotal = memFree + memUsed
                usedPercent = CLng(memUsed / memTotal * 100)
                freePercent = CLng(memFree / memTotal * 100)
                ' The row gets used bytes and free bytes; memTotal - memUsed equals Free
                ' here.
                ServerDBlog.WriteDataDeviceVirtualMemUsageStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), memUsed, memTotal - memUsed, 0)
                ' The bucket keys, descriptions and legends match those in
                ' MonitorWMI_VirtualMemory, so both routines feed the same entries in
                ' snmpconf.DataBuckets.
                Try
                    Dim dbucket As DataBucket
                    dbucket = DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZEVIRTUALMEMORY")
                    If Not IsNothing(dbucket) Then
                        dbucket.Val = memTotal
                        dbucket.DateTimeUTC = StatTime
                    Else
                        dbucket = New DataBucket
                        dbucket.Key = "TOTALSIZEVIRTUALMEMORY"
                        dbucket.Description = "Total Virtual Memory size in Bytes"
                        dbucket.MonType = MonitorType.VirtualMemory
                        dbucket.Val = memTotal
                        dbucket.DateTimeUTC = StatTime
                        dbucket.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(dbucket)
                    End If
                Catch ex5 As Exception

                End Try


                Try
                    Dim dbucket As DataBucket
                    dbucket = DataBucketKeyExist(snmpconf.DataBuckets, "FREEVIRTUALMEMORY")
                    If Not IsNothing(dbucket) Then
                        dbucket.Val = memFree
                        dbucket.DateTimeUTC = StatTime
                    Else
                        dbucket = New DataBucket
                        dbucket.Key = "FREEVIRTUALMEMORY"
                        dbucket.Description = "Free Virtual Memory in Bytes"
                        dbucket.MonType = MonitorType.VirtualMemory
                        dbucket.Val = memFree
                        dbucket.DateTimeUTC = StatTime
                        dbucket.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(dbucket)
                    End If
                Catch ex5 As Exception

                End Try

                Try
                    Dim dbucket As DataBucket
                    dbucket = DataBucketKeyExist(snmpconf.DataBuckets, "FREEVIRTUALMEMORYPERCENT")
                    If Not IsNothing(dbucket) Then
                        dbucket.Val = freePercent
                        dbucket.DateTimeUTC = StatTime
                    Else
                        dbucket = New DataBucket
                        dbucket.Key = "FREEVIRTUALMEMORYPERCENT"
                        dbucket.Description = "Free Virtual Memory in Percent"
                        dbucket.MonType = MonitorType.VirtualMemory
                        dbucket.Val = freePercent
                        dbucket.DateTimeUTC = StatTime
                        dbucket.Legend = "%"
                        snmpconf.DataBuckets.Add(dbucket)
                    End If
                Catch ex5 As Exception

                End Try
                Try
                    Dim dbucket As DataBucket
                    dbucket = DataBucketKeyExist(snmpconf.DataBuckets, "USEDVIRTUALMEMORY")
                    If Not IsNothing(dbucket) Then
                        dbucket.Val = memUsed
                        dbucket.DateTimeUTC = StatTime
                    Else
                        dbucket = New DataBucket
                        dbucket.Key = "USEDVIRTUALMEMORY"
                        dbucket.Description = "Used Virtual Memory in Bytes"
                        dbucket.MonType = MonitorType.VirtualMemory
                        dbucket.Val = memUsed
                        dbucket.DateTimeUTC = StatTime
                        dbucket.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(dbucket)
                    End If
                Catch ex5 As Exception

                End Try
                Try
                    Dim dbucket As DataBucket
                    dbucket = DataBucketKeyExist(snmpconf.DataBuckets, "USEDVIRTUALMEMORYPERCENT")
                    If Not IsNothing(dbucket) Then
                        dbucket.Val = usedPercent
                        dbucket.DateTimeUTC = StatTime
                    Else
                        dbucket = New DataBucket
                        dbucket.Key = "USEDVIRTUALMEMORYPERCENT"
                        dbucket.Description = "Used Virtual Memory in Percent"
                        dbucket.MonType = MonitorType.VirtualMemory
                        dbucket.Val = usedPercent
                        dbucket.DateTimeUTC = StatTime
                        dbucket.Legend = "%"
                        snmpconf.DataBuckets.Add(dbucket)
                    End If
                Catch ex5 As Exception

                End Try


                ' LastValue is the free byte count, matching the value passed to the threshold
                ' check.
                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                snmpconf.LastValue = memFree
            End If

            ' Same clamp as in MonitorWMI_VirtualMemory. Because total is free plus used here, the
            ' used-greater-than-total case cannot occur with non-negative inputs.
            If memTotal = 0 And memUsed = 0 Then
                DeviceConfiguration.LastmemFreeVal = 0
            Else
                If memTotal < memUsed Then
                    DeviceConfiguration.LastmemFreeVal = 0
                Else
                    DeviceConfiguration.LastmemFreeVal = memTotal - memUsed
                End If
            End If
            DeviceConfiguration.LastmemUsedVal = memUsed
            Try
                ' The unit is chosen by the free size in MB, the printed figure.
                If (memFree / 1024) / 1024 > 999 Then
                    Dim MemValueMB As Double
                    MemValueMB = (memFree / 1024) / 1024 / 1024
                    snmpconf.LastTextValue = "Used " & usedPercent & "% - Free " & MemValueMB.ToString("0.00") & " GB of " & mdSyslogFunctions.CalcBytesShortSizeDescr(memTotal)
                    snmpconf.LastValue = memFree
                Else
                    Dim MemValueMB As Double
                    MemValueMB = (memFree / 1024) / 1024
                    snmpconf.LastTextValue = "Used " & usedPercent & "% - Free " & MemValueMB.ToString("0.00") & " MB of " & mdSyslogFunctions.CalcBytesShortSizeDescr(memTotal)
                    snmpconf.LastValue = memFree
                End If
            Catch ex2 As Exception
                RaiseEvent WriteToErrorLog("SNMPStatistics - Virtual Memory - calculate percentused and MB/GB " & IPAddress & " ", ex2.Message)
            End Try

            Dim index As Integer = 0
            ' The threshold lookup uses the same key format as MonitorWMI_VirtualMemory, so both
            ' routines share a monitor's event action.
            index = LogMessageEventCollection.Find("VIRTUALMEMORYMONITOR_" & snmpconf.MonitorID)
            If index >= 0 Then
                Dim eventAction As New PelbeVel.mLogMessageEventAction
                eventAction = LogMessageEventCollection(index)
                ' The returned configuration replaces snmpconf before the two saves below.
                snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, memFree, DeviceConfiguration, StatTime, eventAction)
            Else
                'no threshold configured

            End If
            ' Unlike the polling variant, this routine calls UpdateSNMPMonitor before persisting
            ' the status, on both the success path and the error path.
            UpdateSNMPMonitor(snmpconf)
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Catch ex As Exception
            ' On failure, status 0 and the exception text go through both update calls, just as a
            ' success would.
            RaiseEvent WriteToErrorLog("Error in MonitorWMI_VirtualMemory_Agent", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            UpdateSNMPMonitor(snmpconf)
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub
    ''' <summary>
    ''' Refreshes the host's physical memory and CPU figures on DeviceConfiguration and writes one
    ''' CPU row and one memory row. When WMI is disabled in the device configuration, SNMP is used
    ''' instead. Errors are only logged.
    ''' </summary>
    Public Sub MonitorWMI_CPU_MEM()
        Try
            ' The timestamp is built from the current local month, day, long time string and year
            ' through DateToUtc. It is computed once, so both rows get the same value.
            Dim statdate As Long = datimeFunctions.DateToUtc(System.DateTime.Now.Month, System.DateTime.Now.Day, System.DateTime.Now.ToLongTimeString, System.DateTime.Now.Year)
            Dim memoryUsedVal As Long
            Dim memoryTotalVal As Long
            Dim memoryFreeVal As Long
            Dim CPUValue As Long
            If DeviceConfiguration.WMIEnable Then
                ' When the agent exists but is not connected, all figures become zero, and those
                ' zeros are still written as statistics rows below.
                If Not IsNothing(WMIAgent) Then
                    If WMIAgent.IsConnected Then
                        memoryFreeVal = WMIAgent.WMIgetFreePhysicalMemory
                        memoryTotalVal = WMIAgent.WMIgetTotalMemory()
                        memoryUsedVal = memoryTotalVal - memoryFreeVal
                        CPUValue = WMIAgent.WMIgetCPUUsage()
                    Else
                        memoryFreeVal = 0
                        memoryTotalVal = 0
                        memoryUsedVal = 0
                        CPUValue = 0
                    End If
                Else
                    ' When no agent exists yet, it is created from the WMI credentials, the host
                    ' address and the agentless event-log flag. Its events are wired only in this
                    ' branch, so a reused agent never gets duplicate handlers.
                    WMIAgent = New NSWMI.WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)
                    ' The seven handlers route monitor updates, agent-pushed monitor data, process
                    ' data, errors, event-log entries, in/out counters and debug output back into
                    ' this class.
                    AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                    AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                    AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                    AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                    AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                    AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                    AddHandler WMIAgent.WMIDebug, AddressOf WMIDebugHandler
                    ' A newly created agent is read in the same call if it reports connected;
                    ' otherwise this poll stores zeros.
                    If WMIAgent.IsConnected Then

                        memoryFreeVal = WMIAgent.WMIgetFreePhysicalMemory
                        memoryTotalVal = WMIAgent.WMIgetTotalMemory()
                        memoryUsedVal = memoryTotalVal - memoryFreeVal
                        CPUValue = WMIAgent.WMIgetCPUUsage()
                    Else
                        memoryFreeVal = 0
                        memoryTotalVal = 0
                        memoryUsedVal = 0
                        CPUValue = 0
                    End If
                End If
            Else
                'run by SNMP instead
                CPUValue = snmpClient.getSNMPWindowsCPU1Min(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                ' The SNMP path reads used and total directly, so free is later derived as total
                ' minus used. This is the reverse of the WMI path, which reads free and derives
                ' used.
                memoryUsedVal = snmpClient.getSNMPWindowsMemUsed(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                memoryTotalVal = snmpClient.getSNMPWindowsMemTotal(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion)

            End If
            ' Same clamp as the virtual-memory routines: LastmemFreeVal is zero when both figures
            ' are zero or when used exceeds total.
            If memoryTotalVal = 0 And memoryUsedVal = 0 Then
                DeviceConfiguration.LastmemFreeVal = 0
            Else
                If memoryTotalVal < memoryUsedVal Then
                    DeviceConfiguration.LastmemFreeVal = 0
                Else
                    DeviceConfiguration.LastmemFreeVal = memoryTotalVal - memoryUsedVal
                End If
            End If
            DeviceConfiguration.LastmemUsedVal = memoryUsedVal
            ' CPU is stored as an Integer percentage; CInt throws if the value exceeds the Integer
            ' range, which ends up in the Catch and is logged there.
            DeviceConfiguration.LastCPUUsedVal = CInt(CPUValue)
            ' CInt is applied again for the CPU row. A value out of Integer range would already
            ' have thrown on the line above.
            ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(statdate, mdDefaults.INET_ATON(IPAddress), CInt(CPUValue))
            ' The memory row gets used bytes, total minus used as the free bytes, and 0 as the
            ' trailing argument.
            ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(statdate, mdDefaults.INET_ATON(IPAddress), memoryUsedVal, memoryTotalVal - memoryUsedVal, 0)
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorWMI_CPU_MEM " & IPAddress & " ", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns a physical-memory snapshot from WMIAgent without checking IsConnected.
    ''' </summary>
    Public Function WMIgetWindowsMemoryInformation() As PelbeVel.MemoryData
        Try
            Dim res As New PelbeVel.MemoryData
            ' With no agent, a default MemoryData is returned instead of Nothing. Nothing comes
            ' back only when an exception is caught.
            If Not IsNothing(WMIAgent) Then
                res.freememory = WMIAgent.WMIgetFreePhysicalMemory
                res.totalmemory = WMIAgent.WMIgetTotalMemory()
                ' Used is derived as total minus free, the same derivation MonitorWMI_CPU_MEM
                ' uses.
                res.usedmemory = res.totalmemory - res.freememory
            End If
            Return res
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in WMIgetWindowsMemoryInformation", ex.Message)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads virtual memory from WMIAgent. There is no Nothing check, so a missing agent raises an
    ''' exception that is logged here, and the function returns Nothing.
    ''' </summary>
    Public Function WMIgetWindowsVirtualMemoryInformation() As PelbeVel.MemoryData
        Try
            Dim res As New PelbeVel.MemoryData
            res.freememory = WMIAgent.WMIgetFreeVirtualMemory
            res.totalmemory = WMIAgent.WMIgetTotalVirtualMemory()
            ' Example: a total of 16 GB and 10 GB free give a usedmemory of 6 GB.
            res.usedmemory = res.totalmemory - res.freememory
            Return res
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in WMIgetWindowsVirtualMemoryInformation", ex.Message)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the operating-system version text only while the agent is connected.
    ''' </summary>
    Public Function WMIgetWindowsVersionInformation() As String
        Try
            If WMIAgent.IsConnected Then
                Return WMIAgent.WMIgetSW_OperatingSystem_Version()
            End If
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in WMIgetWindowsVersionInformation", ex.Message)
            Return Nothing
        End Try
        ' Reached when the agent is not connected, so callers get Nothing both for a disconnected
        ' agent and for an error.
        Return Nothing
    End Function
#End Region
#Region "SNMP"
    ''' <summary>
    ''' Reads used and total memory in two separate SNMP queries with the device's read/write
    ''' communities and protocol version, then derives free.
    ''' </summary>
    Public Function SNMPgetWindowsMemoryInformation() As PelbeVel.MemoryData
        Try
            Dim res As New PelbeVel.MemoryData
            res.usedmemory = snmpClient.getSNMPWindowsMemUsed(Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP.CommunityRead, Me.DeviceConfiguration.CredentialSNMP.CommunityWrite, Me.DeviceConfiguration.CredentialSNMP.ProtocolVersion)
            res.totalmemory = snmpClient.getSNMPWindowsMemTotal(Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP.CommunityRead, Me.DeviceConfiguration.CredentialSNMP.CommunityWrite, Me.DeviceConfiguration.CredentialSNMP.ProtocolVersion)
            ' Free is total minus used. Example: a total of 4096 and used 1024 give a free value
            ' of 3072.
            res.freememory = res.totalmemory - res.usedmemory
            Return res
        Catch ex As Exception
            ' Failures return Nothing without writing to the error log.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads through the same two SNMP getters as SNMPgetWindowsMemoryInformation. Unlike that
    ''' function, it guards against a missing client and logs failures.
    ''' </summary>
    Public Function SNMPgetLinuxMemoryInformation() As PelbeVel.MemoryData
        Try
            Dim res As New PelbeVel.MemoryData

            ' With no snmpClient, a default MemoryData is returned rather than Nothing.
            If Not IsNothing(snmpClient) Then
                res.usedmemory = snmpClient.getSNMPWindowsMemUsed(Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP.CommunityRead, Me.DeviceConfiguration.CredentialSNMP.CommunityWrite, Me.DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                res.totalmemory = snmpClient.getSNMPWindowsMemTotal(Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP.CommunityRead, Me.DeviceConfiguration.CredentialSNMP.CommunityWrite, Me.DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                res.freememory = res.totalmemory - res.usedmemory
            End If

            Return res
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in SNMPgetLinuxMemoryInformation", ex.Message)
            Return Nothing
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Chooses the process-list source by whether a network agent ID is configured. It returns
    ''' Nothing when no source is available or when an exception is caught, and errors here are not
    ''' logged.
    ''' </summary>
    Public Function SNMPgetUnixProcessList() As List(Of PelbeVel.ProcessInfo)
        Try

            ' An empty or missing NetworkAgentID means the list is read over SNMP.
            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                If Not IsNothing(snmpClient) Then
                    ' Only the read community and protocol version are passed for the process
                    ' query.
                    Return snmpClient.getHostRessourcesProcesses(mIPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                Else
                    Return Nothing
                End If
            Else
                ' With an agent ID set, the list comes from the Linux network agent, which
                ' receives the agent ID, host address and SNMP credential object.
                Return NetworkAgent_Linux.NetworkAgent_getProcessList(DeviceConfiguration.NetworkAgentID, mIPAddress, DeviceConfiguration.CredentialSNMP)
            End If


        Catch ex As Exception
            ' Any error yields Nothing, the same result as having no SNMP client.
            Return Nothing
        End Try
    End Function
#End Region
End Class
