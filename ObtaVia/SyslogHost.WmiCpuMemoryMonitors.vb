' Samples CPU load and memory use for one monitored device and can also take that device out of
' management. Readings come either from the WMI agent object held by this class or as numbers a
' caller passes in. Each monitor method derives and clamps its values, writes a statistics row
' keyed by the device address, updates named data buckets on the monitor configuration and sets
' its status and text. It then runs the threshold check if an event action is registered for the
' monitor, and persists the status through ServerDBlog. The methods share DeviceConfiguration's
' last-value fields, WMIAgent and LogMessageEventCollection, and any failure leaves the monitor at
' status 0 with the exception message as its text.
Imports PelbeVel.mdSyslogFunctions
Imports PelbeVel
Imports System.Net.Mail
Imports System.Environment
Imports System.Configuration.Install
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Net.Sockets
Imports FGLogging
Imports MySql.Data.MySqlClient
Imports System.ServiceProcess
Imports NSslackClient
Imports NSMSTeams
Imports FGAlerter.clsAlerter
Imports FGAlerter
Imports System.Security.Cryptography.X509Certificates
Imports System.Net
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports NSWMI
Imports LiteDB
Imports System.Security
Imports System.Web
Imports nsvmware
Imports PelbeVel.MySharedFunctions
Imports System.ComponentModel
Imports SolarWinds.InformationService.Contract2
Imports NSvmware.clsVmware
Imports NSyslogSources
Imports NSSWRemoteFileGenerel
Imports NSSnmpInfo
Imports FGSchedule
Imports System.Net.Http.Headers
Imports System.DirectoryServices.Protocols

Partial Public Class SyslogHost

    ''' <summary>
    ''' Returns the device to the Added/NotManaged state, switches availability monitoring on and
    ''' zeroes the availability and monitor counters. The reset fields are changed in memory first,
    ''' then StopEveryThing runs, and only then is the configuration saved. If StopEveryThing or the
    ''' save throws, False is returned and the in-memory fields stay reset even though the save may
    ''' not have happened.
    ''' </summary>
    Public Function ExitManagement() As Boolean
        Try
            ' This entry is written through the error-message channel on every call, not only on
            ' failure, so a normal exit from management also shows up in that log.
            ServerDBlog.SendErrorMessage("ExitManagement", "ExitManagement Called for Device : " & DeviceConfiguration.IPAddress)
            DeviceConfiguration.State = DeviceState.Added
            DeviceConfiguration.Status = DeviceStatus.NotManaged
            DeviceConfiguration.AvailabilityMonitorEnable = True
            DeviceConfiguration.AvailabilityToday = 0
            DeviceConfiguration.AvailabilityYesterday = 0
            DeviceConfiguration.MonitorsDown = 0
            DeviceConfiguration.MonitorsExceeded = 0
            DeviceConfiguration.MonitorsOk = 0
            ' StopEveryThing runs before SaveDeviceConfiguration, so an exception here skips the
            ' save and goes straight to the catch, which logs it and returns False.
            StopEveryThing()
            SaveDeviceConfiguration(DeviceConfiguration)
            Return True
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("ExitManagement", "Error in ExitManagement : Device : " & DeviceConfiguration.IPAddress & " " & ex.Message.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Remote CPU monitor built on WMIAgent. With no agent, or an agent that is not connected, it
    ''' writes a 0% statistics row, sets status 0 and exits before the threshold check. Otherwise it
    ''' reads the load, records it and evaluates thresholds against CPULoad. StatTime is the sample
    ''' time used for the statistics row and the bucket timestamps.
    ''' </summary>
    Public Sub MonitorWMI_CPU(snmpconf As SNMPMonitorConfiguration, StatTime As Long)
        Dim CPULoad As Long
        Try
            If Not IsNothing(WMIAgent) Then
                If WMIAgent.IsConnected Then
                    ' For this exact class|property|instance path, the sample time is set and the
                    ' reading is handed to the generic class reader. The CPU statistics row, the
                    ' bucket and LastCPUUsedVal below are not updated for it; the threshold check
                    ' uses the value the reader left in LastValue.
                    If snmpconf.OID = "Win32_PerfRawData_PerfOS_Processor|PercentProcessorTime|_Total" Then
                        snmpconf.MonitorUTCTime = StatTime
                        Call WMIAgent.WMIgetDataFromClassAndInstance(snmpconf)
                        CPULoad = snmpconf.LastValue
                    Else
                        ' Generic path: a single usage figure from the agent. Unlike the special
                        ' class path above, this branch does not set snmpconf.MonitorUTCTime.
                        CPULoad = WMIAgent.WMIgetCPUUsage()
                        ' Negative readings are clamped to zero before anything is stored, so a
                        ' reading of -5 is written to the database, the bucket and the text as
                        ' "Used 0%".
                        If CPULoad < 0 Then
                            CPULoad = 0
                        End If
                        ' This keeps the device-level copy of the last CPU value in step with the
                        ' monitor's own LastValue set further down.
                        DeviceConfiguration.LastCPUUsedVal = CPULoad
                        Call ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(IPAddress), CPULoad)
                        Try
                            ' Upsert of the TOTALCPUUSAGE bucket: DataBucketKeyExist returns the
                            ' existing bucket, which is updated in place, or Nothing, in which
                            ' case a new bucket is appended. Any exception here is swallowed, so a
                            ' bucket problem never prevents the status from being set to OK.
                            Dim foundDataBucket As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "TOTALCPUUSAGE")
                            If Not IsNothing(foundDataBucket) Then
                                foundDataBucket.Val = CPULoad
                                foundDataBucket.DateTimeUTC = StatTime
                            Else
                                Dim newDataBucket As New DataBucket
                                newDataBucket.Key = "TOTALCPUUSAGE"
                                newDataBucket.Description = "Total CPU Usage in %"
                                newDataBucket.MonType = MonitorType.SNMPWindowsCPU
                                newDataBucket.Val = CPULoad
                                newDataBucket.DateTimeUTC = StatTime
                                newDataBucket.Legend = "%"
                                snmpconf.DataBuckets.Add(newDataBucket)
                            End If
                        Catch ex As Exception
                        End Try
                        ' Status 1 with "OK" means the reading was taken. Whether the value
                        ' breaches a threshold is decided afterwards by
                        ' checkSystemMonitorThreshold, which may change these fields again.
                        snmpconf.Status = 1
                        snmpconf.StatusText = "OK"
                        snmpconf.LastValue = CPULoad
                        snmpconf.LastTextValue = "Used " & CPULoad & "%"
                    End If
                Else
                    ' Agent present but not connected: a zero row is still written for this
                    ' StatTime, and the agent's LoginStatus becomes the status text. LastTextValue
                    ' keeps its previous content in this branch, unlike the no-agent branch below.
                    Call ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(IPAddress), 0)
                    snmpconf.Status = 0
                    snmpconf.StatusText = WMIAgent.LoginStatus
                    Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub
                End If
            Else
                ' No agent object at all: a zero row is written, the text value is cleared and the
                ' status is persisted before leaving, so no threshold evaluation happens for this
                ' sample.
                Call ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(IPAddress), 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "No WMI Agent"
                snmpconf.LastTextValue = ""
                Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If
            Dim foundindex As Integer = 0
            ' Event actions are looked up by a key of "CPUMONITOR_" plus the monitor ID. Find
            ' returns a negative index when there is no such action, and then the threshold step
            ' is skipped, but the status below is still persisted.
            foundindex = LogMessageEventCollection.Find("CPUMONITOR_" & snmpconf.MonitorID)
            If foundindex >= 0 Then
                Dim eventAction As New mLogMessageEventAction
                eventAction = LogMessageEventCollection(foundindex)
                ' checkSystemMonitorThreshold returns a configuration that replaces snmpconf, so
                ' the object persisted on the next line is the one the threshold check produced.
                snmpconf = checkSystemMonitorThreshold(snmpconf, CPULoad, DeviceConfiguration, StatTime, eventAction)
            Else

            End If
            Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception
            ' Any unexpected error reports the exception message as the status text with status 0
            ' and an empty text value, then still persists the status so the monitor does not keep
            ' a stale OK.
            RaiseEvent WriteToErrorLog("Error in MonitorWMI_CPU ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub
    ''' <summary>
    ''' Pushed-in variant of the CPU monitor: the caller supplies the load in Data, and no WMI
    ''' connection is checked. A Nothing snmpconf makes the call do nothing. Apart from that it
    ''' follows the generic remote path (clamp, device copy, statistics row, TOTALCPUUSAGE bucket,
    ''' OK status, threshold). It also stamps MonitorUTCTime and calls UpdateSNMPMonitor before the
    ''' status is written to the database.
    ''' </summary>
    Public Sub MonitorWMI_CPU_Agent(snmpconf As SNMPMonitorConfiguration, StatTime As Long, Data As Integer)
        Dim CPULoad As Long
        Try
            If Not IsNothing(snmpconf) Then
                snmpconf.MonitorUTCTime = StatTime
                ' The Integer argument is widened to Long, so the clamp below only ever has to
                ' handle negative inputs.
                CPULoad = Data
                If CPULoad < 0 Then
                    CPULoad = 0
                End If
                DeviceConfiguration.LastCPUUsedVal = CPULoad
                Call ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(IPAddress), CPULoad)
                Try
                    Dim foundDataBucket As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "TOTALCPUUSAGE")
                    If Not IsNothing(foundDataBucket) Then
                        foundDataBucket.Val = CPULoad
                        foundDataBucket.DateTimeUTC = StatTime
                    Else
                        Dim newDataBucket As New DataBucket
                        newDataBucket.Key = "TOTALCPUUSAGE"
                        newDataBucket.Description = "Total CPU Usage in %"
                        newDataBucket.MonType = MonitorType.SNMPWindowsCPU
                        newDataBucket.Val = CPULoad
                        newDataBucket.DateTimeUTC = StatTime
                        newDataBucket.Legend = "%"
                        snmpconf.DataBuckets.Add(newDataBucket)
                    End If
                Catch ex As Exception
                End Try
                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                snmpconf.LastValue = CPULoad
                snmpconf.LastTextValue = "Used " & CPULoad & "%"
                Dim foundindex As Integer = 0
                ' Same lookup rule as the remote path: thresholds are evaluated only when an
                ' action keyed "CPUMONITOR_" plus the monitor ID exists.
                foundindex = LogMessageEventCollection.Find("CPUMONITOR_" & snmpconf.MonitorID)
                If foundindex >= 0 Then
                    Dim eventAction As New mLogMessageEventAction
                    eventAction = LogMessageEventCollection(foundindex)
                    snmpconf = checkSystemMonitorThreshold(snmpconf, CPULoad, DeviceConfiguration, StatTime, eventAction)
                Else

                End If
                ' The in-class monitor update runs before the database status write, and both
                ' receive the configuration returned by the threshold check.
                Call UpdateSNMPMonitor(snmpconf)
                Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            Else

            End If
        Catch ex As Exception
            ' snmpconf is not Nothing here, because the outer check guards every statement that
            ' could throw before it is used. The failure state goes through the same two update
            ' calls as a success.
            RaiseEvent WriteToErrorLog("Error in MonitorWMI_CPU ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            Call UpdateSNMPMonitor(snmpconf)
            Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub
    ''' <summary>
    ''' Remote memory monitor built on WMIAgent. It reads free and total memory and derives used
    ''' memory and both percentages from them. It records a statistics row and five buckets: total,
    ''' free, free %, used and used %. The threshold check is run on free bytes, not on a
    ''' percentage, and LastValue also carries free bytes.
    ''' </summary>
    Public Sub MonitorWMI_Memory(snmpconf As SNMPMonitorConfiguration, StatTime As Long)
        Dim memoryUsed As Long = 0
        Dim memoryTotal As Long = 0
        Dim memoryFree As Long = 0
        Dim memoryUsedPercent As Long = 0
        Dim memoryFreePercent As Long = 0
        Try
            If Not IsNothing(WMIAgent) Then
                If WMIAgent.IsConnected Then
                    memoryFree = WMIAgent.WMIgetFreePhysicalMemory()
                    memoryTotal = WMIAgent.WMIgetTotalMemory()
                    ' Used memory is never read from the agent; it is always total minus free. For
                    ' example, a total of 17,179,869,184 and free of 5,368,709,120 give
                    ' 11,811,160,064 used.
                    memoryUsed = memoryTotal - memoryFree
                    ' "/" on two Long values produces a Double, and assigning it to a Long rounds
                    ' to the nearest whole number. With the numbers above, 68.75 becomes 69% used
                    ' and 31.25 becomes 31% free. The two percentages are rounded separately, so
                    ' they need not add up to exactly 100.
                    memoryUsedPercent = memoryUsed / memoryTotal * 100
                    memoryFreePercent = memoryFree / memoryTotal * 100
                    ' The fourth argument is total minus used, which equals the free value read
                    ' above. The last argument is always 0 in these methods.
                    Call ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(IPAddress), memoryUsed, memoryTotal - memoryUsed, 0)
                    Try
                        ' Each bucket block below is a separate try with the same find-or-append
                        ' pattern. A failure in one is swallowed and does not stop the later
                        ' buckets or the status update. Keys must stay unique per configuration,
                        ' because DataBucketKeyExist decides between update and append by key.
                        Dim foundDataBucketTOTALSIZEMEMORY As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZEMEMORY")
                        If Not IsNothing(foundDataBucketTOTALSIZEMEMORY) Then
                            foundDataBucketTOTALSIZEMEMORY.Val = memoryTotal
                            foundDataBucketTOTALSIZEMEMORY.DateTimeUTC = StatTime
                        Else
                            Dim newDataBucketTOTALSIZEMEMORY As New DataBucket
                            newDataBucketTOTALSIZEMEMORY.Key = "TOTALSIZEMEMORY"
                            newDataBucketTOTALSIZEMEMORY.Description = "Total Memory size in Bytes"
                            newDataBucketTOTALSIZEMEMORY.MonType = MonitorType.SNMPWindowsMemory
                            newDataBucketTOTALSIZEMEMORY.Val = memoryTotal
                            newDataBucketTOTALSIZEMEMORY.DateTimeUTC = StatTime
                            newDataBucketTOTALSIZEMEMORY.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(newDataBucketTOTALSIZEMEMORY)
                        End If
                    Catch ex As Exception
                    End Try
                    Try
                        Dim foundDataBucketFREEMEMORY As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORY")
                        If Not IsNothing(foundDataBucketFREEMEMORY) Then
                            foundDataBucketFREEMEMORY.Val = memoryFree
                            foundDataBucketFREEMEMORY.DateTimeUTC = StatTime
                        Else
                            Dim newDataBucketFREEMEMORY As New DataBucket
                            newDataBucketFREEMEMORY.Key = "FREEMEMORY"
                            newDataBucketFREEMEMORY.Description = "Free Memory in Bytes"
                            newDataBucketFREEMEMORY.MonType = MonitorType.SNMPWindowsMemory
                            newDataBucketFREEMEMORY.Val = memoryFree
                            newDataBucketFREEMEMORY.DateTimeUTC = StatTime
                            newDataBucketFREEMEMORY.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(newDataBucketFREEMEMORY)
                        End If
                    Catch ex As Exception
                    End Try
                    ' The local name is reused from the block above, but this block handles the
                    ' FREEMEMORYPERCENT bucket, which holds the rounded free percentage with "%"
                    ' as its legend.
                    Try
                        Dim foundDataBucketFREEMEMORY As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORYPERCENT")
                        If Not IsNothing(foundDataBucketFREEMEMORY) Then
                            foundDataBucketFREEMEMORY.Val = memoryFreePercent
                            foundDataBucketFREEMEMORY.DateTimeUTC = StatTime
                        Else
                            Dim newDataBucketFREEMEMORY As New DataBucket
                            newDataBucketFREEMEMORY.Key = "FREEMEMORYPERCENT"
                            newDataBucketFREEMEMORY.Description = "Free Memory in Percent"
                            newDataBucketFREEMEMORY.MonType = MonitorType.SNMPWindowsMemory
                            newDataBucketFREEMEMORY.Val = memoryFreePercent
                            newDataBucketFREEMEMORY.DateTimeUTC = StatTime
                            newDataBucketFREEMEMORY.Legend = "%"
                            snmpconf.DataBuckets.Add(newDataBucketFREEMEMORY)
                        End If
                    Catch ex As Exception
                    End Try
                    Try
                        Dim foundDataBucketUsedMemory As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORY")
                        If Not IsNothing(foundDataBucketUsedMemory) Then
                            foundDataBucketUsedMemory.Val = memoryUsed
                            foundDataBucketUsedMemory.DateTimeUTC = StatTime
                        Else
                            Dim newDataBucketUsedMemory As New DataBucket
                            newDataBucketUsedMemory.Key = "USEDMEMORY"
                            newDataBucketUsedMemory.Description = "Used Memory in Bytes"
                            newDataBucketUsedMemory.MonType = MonitorType.SNMPWindowsMemory
                            newDataBucketUsedMemory.Val = memoryUsed
                            newDataBucketUsedMemory.DateTimeUTC = StatTime
                            newDataBucketUsedMemory.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(newDataBucketUsedMemory)
                        End If
                    Catch ex As Exception
                    End Try
                    Try
                        Dim foundDataBucketUsedMemoryPercent As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORYPERCENT")
                        If Not IsNothing(foundDataBucketUsedMemoryPercent) Then
                            foundDataBucketUsedMemoryPercent.Val = memoryUsedPercent
                            foundDataBucketUsedMemoryPercent.DateTimeUTC = StatTime
                        Else
                            Dim newDataBucketUsedMemoryPercent As New DataBucket
                            newDataBucketUsedMemoryPercent.Key = "USEDMEMORYPERCENT"
                            newDataBucketUsedMemoryPercent.Description = "Used Memory in Percent"
                            newDataBucketUsedMemoryPercent.MonType = MonitorType.SNMPWindowsMemory
                            newDataBucketUsedMemoryPercent.Val = memoryUsedPercent
                            newDataBucketUsedMemoryPercent.DateTimeUTC = StatTime
                            newDataBucketUsedMemoryPercent.Legend = "%"
                            snmpconf.DataBuckets.Add(newDataBucketUsedMemoryPercent)
                        End If
                    Catch ex As Exception
                    End Try
                    ' LastValue holds free bytes, and the same figure is passed to the threshold
                    ' check, so memory thresholds for this monitor compare against free memory.
                    snmpconf.Status = 1
                    snmpconf.StatusText = "OK"
                    snmpconf.LastValue = memoryFree
                Else
                    ' Not connected: a zero row is written, and status 0 with the agent's
                    ' LoginStatus is persisted before exiting. The device-level memory fields are
                    ' left unchanged.
                    Call ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(IPAddress), 0, 0, 0)
                    snmpconf.Status = 0
                    snmpconf.StatusText = WMIAgent.LoginStatus
                    Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub
                End If
            Else
                Call ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(IPAddress), 0, 0, 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "No WMI Agent"
                Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If
            ' The device free value is derived from total and used rather than copied from
            ' memoryFree. It is 0 when both are 0, 0 when used exceeds total, and otherwise total
            ' minus used. For example, a total of 8,589,934,592 and used of 6,442,450,944 store
            ' 2,147,483,648.
            If memoryTotal = 0 And memoryUsed = 0 Then : DeviceConfiguration.LastmemFreeVal = 0 : Else
                If memoryTotal < memoryUsed Then
                    DeviceConfiguration.LastmemFreeVal = 0
                Else
                    DeviceConfiguration.LastmemFreeVal = memoryTotal - memoryUsed
                End If
            End If
            ' The device-level used value is written on every successful sample, including a used
            ' value of 0.
            DeviceConfiguration.LastmemUsedVal = memoryUsed
            Try
                ' The unit is chosen by free memory, the figure shown: above 999 MB
                ' (1,047,527,424 bytes) free memory is shown in GB.
                ' Example: used 6,442,450,944 and free 2,147,483,648 give "Used 75% - Free 2.00 GB
                ' of ...". The "0.00" format uses the current culture's decimal separator.
                If (memoryFree / 1024 / 1024) > 999 Then
                    snmpconf.LastTextValue = "Used " & memoryUsedPercent & "%" & " - Free " & (memoryFree / 1024 / 1024 / 1024).ToString("0.00") & " GB of " & CalcBytesShortSizeDescr(CDbl(memoryTotal))
                    snmpconf.LastValue = memoryFree
                Else
                    snmpconf.LastTextValue = "Used " & memoryUsedPercent & "%" & " - Free " & (memoryFree / 1024 / 1024).ToString("0.00") & " MB of " & CalcBytesShortSizeDescr(CDbl(memoryTotal))
                    snmpconf.LastValue = memoryFree
                End If
            Catch ex As Exception
                ' A formatting failure is only logged. Execution continues to the threshold check
                ' and status write, with LastTextValue keeping whatever it held before.
                RaiseEvent WriteToErrorLog("SNMPStatistics - Memory - calculate percentused and MB/GB " & IPAddress & " ", ex.Message)
            End Try
            Dim foundindex As Integer = 0
            ' Memory event actions are keyed "MEMORYMONITOR_" plus the monitor ID; without one,
            ' the sample is stored without threshold evaluation.
            foundindex = LogMessageEventCollection.Find("MEMORYMONITOR_" & snmpconf.MonitorID)
            If foundindex >= 0 Then
                Dim eventAction As New mLogMessageEventAction
                eventAction = LogMessageEventCollection(foundindex)
                snmpconf = checkSystemMonitorThreshold(snmpconf, memoryFree, DeviceConfiguration, StatTime, eventAction)
            Else
            End If
            Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception
            ' Failure state mirrors the CPU monitor: status 0, the exception message as text,
            ' cleared text value, and the status still persisted.
            RaiseEvent WriteToErrorLog("Error in MonitorWMI_Memory", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub
    ''' <summary>
    ''' Pushed-in variant of the memory monitor: the caller supplies used and free bytes, and total
    ''' is their sum. It performs the same statistics row, five buckets, device fields, text and
    ''' free-memory threshold steps as the remote path. It also calls UpdateMonitorStatus before the
    ''' database status write. A Nothing snmpconf returns immediately without writing anything.
    ''' </summary>
    Public Sub MonitorWMI_Memory_Agent(snmpconf As SNMPMonitorConfiguration, StatTime As Long, Used As Long, Free As Long, Largest As Long)
        Dim memoryUsed As Long = 0
        Dim memoryTotal As Long = 0
        Dim memoryFree As Long = 0
        Dim memoryUsedPercent As Long = 0
        Dim memoryFreePercent As Long = 0
        Try
            If Not IsNothing(snmpconf) Then

                memoryFree = Free
                memoryUsed = Used
                ' Here total is derived from the two inputs. Used 3,221,225,472 and free
                ' 1,073,741,824 give a total of 4,294,967,296, which is 75% used and 25% free.
                ' Since free is 1024 MB, which is above 999, the text reads "Free 1.00 GB".
                memoryTotal = Free + Used
                memoryUsedPercent = memoryUsed / memoryTotal * 100
                memoryFreePercent = memoryFree / memoryTotal * 100

                ' total minus used equals the Free argument, so the row gets the caller's used and
                ' free values unchanged.
                Call ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(IPAddress), memoryUsed, memoryTotal - memoryUsed, 0)
                Try
                    Dim foundDataBucketTOTALSIZEMEMORY As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZEMEMORY")
                    If Not IsNothing(foundDataBucketTOTALSIZEMEMORY) Then
                        foundDataBucketTOTALSIZEMEMORY.Val = memoryTotal
                        foundDataBucketTOTALSIZEMEMORY.DateTimeUTC = StatTime
                    Else
                        Dim newDataBucketTOTALSIZEMEMORY As New DataBucket
                        newDataBucketTOTALSIZEMEMORY.Key = "TOTALSIZEMEMORY"
                        newDataBucketTOTALSIZEMEMORY.Description = "Total Memory size in Bytes"
                        newDataBucketTOTALSIZEMEMORY.MonType = MonitorType.SNMPWindowsMemory
                        newDataBucketTOTALSIZEMEMORY.Val = memoryTotal
                        newDataBucketTOTALSIZEMEMORY.DateTimeUTC = StatTime
                        newDataBucketTOTALSIZEMEMORY.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(newDataBucketTOTALSIZEMEMORY)
                    End If
                Catch ex As Exception
                End Try
                Try
                    Dim foundDataBucketFREEMEMORY As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORY")
                    If Not IsNothing(foundDataBucketFREEMEMORY) Then
                        foundDataBucketFREEMEMORY.Val = memoryFree
                        foundDataBucketFREEMEMORY.DateTimeUTC = StatTime
                    Else
                        Dim newDataBucketFREEMEMORY As New DataBucket
                        newDataBucketFREEMEMORY.Key = "FREEMEMORY"
                        newDataBucketFREEMEMORY.Description = "Free Memory in Bytes"
                        newDataBucketFREEMEMORY.MonType = MonitorType.SNMPWindowsMemory
                        newDataBucketFREEMEMORY.Val = memoryFree
                        newDataBucketFREEMEMORY.DateTimeUTC = StatTime
                        newDataBucketFREEMEMORY.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(newDataBucketFREEMEMORY)
                    End If
                Catch ex As Exception
                End Try
                Try
                    Dim foundDataBucketFREEMEMORY As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORYPERCENT")
                    If Not IsNothing(foundDataBucketFREEMEMORY) Then
                        foundDataBucketFREEMEMORY.Val = memoryFreePercent
                        foundDataBucketFREEMEMORY.DateTimeUTC = StatTime
                    Else
                        Dim newDataBucketFREEMEMORY As New DataBucket
                        newDataBucketFREEMEMORY.Key = "FREEMEMORYPERCENT"
                        newDataBucketFREEMEMORY.Description = "Free Memory in Percent"
                        newDataBucketFREEMEMORY.MonType = MonitorType.SNMPWindowsMemory
                        newDataBucketFREEMEMORY.Val = memoryFreePercent
                        newDataBucketFREEMEMORY.DateTimeUTC = StatTime
                        newDataBucketFREEMEMORY.Legend = "%"
                        snmpconf.DataBuckets.Add(newDataBucketFREEMEMORY)
                    End If
                Catch ex As Exception
                End Try
                Try
                    Dim foundDataBucketUsedMemory As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORY")
                    If Not IsNothing(foundDataBucketUsedMemory) Then
                        foundDataBucketUsedMemory.Val = memoryUsed
                        foundDataBucketUsedMemory.DateTimeUTC = StatTime
                    Else
                        Dim newDataBucketUsedMemory As New DataBucket
                        newDataBucketUsedMemory.Key = "USEDMEMORY"
                        newDataBucketUsedMemory.Description = "Used Memory in Bytes"
                        newDataBucketUsedMemory.MonType = MonitorType.SNMPWindowsMemory
                        newDataBucketUsedMemory.Val = memoryUsed
                        newDataBucketUsedMemory.DateTimeUTC = StatTime
                        newDataBucketUsedMemory.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(newDataBucketUsedMemory)
                    End If
                Catch ex As Exception
                End Try
                Try
                    Dim foundDataBucketUsedMemoryPercent As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORYPERCENT")
                    If Not IsNothing(foundDataBucketUsedMemoryPercent) Then
                        foundDataBucketUsedMemoryPercent.Val = memoryUsedPercent
                        foundDataBucketUsedMemoryPercent.DateTimeUTC = StatTime
                    Else
                        Dim newDataBucketUsedMemoryPercent As New DataBucket
                        newDataBucketUsedMemoryPercent.Key = "USEDMEMORYPERCENT"
                        newDataBucketUsedMemoryPercent.Description = "Used Memory in Percent"
                        newDataBucketUsedMemoryPercent.MonType = MonitorType.SNMPWindowsMemory
                        newDataBucketUsedMemoryPercent.Val = memoryUsedPercent
                        newDataBucketUsedMemoryPercent.DateTimeUTC = StatTime
                        newDataBucketUsedMemoryPercent.Legend = "%"
                        snmpconf.DataBuckets.Add(newDataBucketUsedMemoryPercent)
                    End If
                Catch ex As Exception
                End Try
                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                ' As in the remote path, free bytes are both the stored LastValue and the value
                ' the threshold check compares against.
                snmpconf.LastValue = memoryFree
            Else

                Exit Sub
            End If
            ' Because total is Free plus Used here, total can only be below used when Free is
            ' negative, and in that case the device free value is stored as 0.
            If memoryTotal = 0 And memoryUsed = 0 Then : DeviceConfiguration.LastmemFreeVal = 0 : Else
                If memoryTotal < memoryUsed Then
                    DeviceConfiguration.LastmemFreeVal = 0
                Else
                    DeviceConfiguration.LastmemFreeVal = memoryTotal - memoryUsed
                End If
            End If
            DeviceConfiguration.LastmemUsedVal = memoryUsed
            Try
                ' Unit choice and formatting follow the same rule as the remote memory path: free
                ' above 999 MB is shown in GB.
                If (memoryFree / 1024 / 1024) > 999 Then
                    snmpconf.LastTextValue = "Used " & memoryUsedPercent & "%" & " - Free " & (memoryFree / 1024 / 1024 / 1024).ToString("0.00") & " GB of " & CalcBytesShortSizeDescr(CDbl(memoryTotal))
                    snmpconf.LastValue = memoryFree
                Else
                    snmpconf.LastTextValue = "Used " & memoryUsedPercent & "%" & " - Free " & (memoryFree / 1024 / 1024).ToString("0.00") & " MB of " & CalcBytesShortSizeDescr(CDbl(memoryTotal))
                    snmpconf.LastValue = memoryFree
                End If
            Catch ex As Exception
                RaiseEvent WriteToErrorLog("SNMPStatistics - Memory - calculate percentused and MB/GB " & IPAddress & " ", ex.Message)
            End Try
            Dim foundindex As Integer = 0
            foundindex = LogMessageEventCollection.Find("MEMORYMONITOR_" & snmpconf.MonitorID)
            If foundindex >= 0 Then
                Dim eventAction As New mLogMessageEventAction
                eventAction = LogMessageEventCollection(foundindex)
                snmpconf = checkSystemMonitorThreshold(snmpconf, memoryFree, DeviceConfiguration, StatTime, eventAction)
            Else
            End If
            ' Only the success path calls UpdateMonitorStatus; the failure path below calls
            ' UpdateSNMPMonitor instead, before the database status write.
            Call UpdateMonitorStatus(snmpconf)
            Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception
            ' Unlike the CPU agent method, this method logs its own name in the message. The
            ' failure state is still persisted through both update calls.
            RaiseEvent WriteToErrorLog("Error in MonitorWMI_Memory_Agent", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            Call UpdateSNMPMonitor(snmpconf)
            Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub

End Class
