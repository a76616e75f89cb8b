' Polls CPU and memory figures from Fortinet and Cisco devices over SNMP, either straight through
' snmpClient or, for Cisco, through a network agent when DeviceConfiguration.NetworkAgentID is
' set. The monitor methods that take an SNMPMonitorConfiguration follow one path: read the value,
' write a statistics row, cache it on DeviceConfiguration, refresh keyed data buckets on the
' configuration, set status fields, run the threshold check if a matching event action exists,
' then save the monitor status. When snmpClient is Nothing, they write a zero statistic, mark the
' monitor unavailable, save it and return early. Exceptions are reported through WriteToErrorLog
' and recorded as status 0 with the message as status text.
#Region "Imports"

Imports System.Net
Imports System.Net.Sockets
Imports PelbeVel
Imports fgdblogging

Imports FGReport
Imports NSSnmpInfo

#End Region

Partial Public Class SyslogHost


#Region "Variables"

#End Region

#Region "MonitorSNMP functions"


    ''' <summary>
    ''' Reads the Fortinet CPU percentage using both communities and runs it through the common
    ''' path. The snmpconf passed in is changed in place; after the threshold check the local
    ''' variable points at whatever checkSystemMonitorThreshold returns, and that object is what
    ''' gets saved.
    ''' </summary>
    Public Sub MonitorSNMPFortinet_CPU(snmpconf As SNMPMonitorConfiguration, stattime As Long)
        Try
            Dim CPUVal As Long
            Dim intPosition As Integer
            If Not IsNothing(snmpClient) Then
                CPUVal = snmpClient.getSNMPFortinetCPU(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, "")
                ' The statistics row is written before the bucket update, so a bucket failure
                ' cannot stop the row from being stored.
                ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(stattime, INET_ATON(IPAddress), CPUVal)
                DeviceConfiguration.LastCPUUsedVal = CPUVal
                Try
                    ' An existing bucket is reused rather than added again, so this code adds at
                    ' most one TOTALCPUUSAGE entry per configuration. The inner Catch is empty, so
                    ' a bucket failure is ignored and the status is still set.
                    Dim _db As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALCPUUSAGE")
                    If Not IsNothing(_db) Then
                        _db.Val = CPUVal
                        _db.DateTimeUTC = stattime
                    Else
                        Dim databucket As New DataBucket
                        databucket.Key = "TOTALCPUUSAGE"
                        databucket.Description = "Total CPU Usage in %"
                        databucket.MonType = MonitorType.GeneralCPU
                        databucket.Val = CPUVal
                        databucket.DateTimeUTC = stattime
                        databucket.Legend = "%"
                        snmpconf.DataBuckets.Add(databucket)
                    End If
                Catch ex As Exception

                End Try
                ' Status 1 with "OK" marks a successful read; for a CPU value of 37 the text
                ' becomes "Used 37%".
                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                snmpconf.LastValue = CPUVal
                snmpconf.LastTextValue = "Used " & CPUVal & "%"
            Else
                ' Without a client a zero is still recorded for this time, the status is saved at
                ' once and Exit Sub skips the threshold check and the final save.
                ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(stattime, INET_ATON(IPAddress), 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            intPosition = 0
            ' The code treats a negative position as meaning no "CPUMONITOR" action is configured;
            ' the threshold check is then skipped and only the status is saved.
            intPosition = LogMessageEventCollection.Find("CPUMONITOR")
            If intPosition >= 0 Then
                Dim ActionMessage As New mLogMessageEventAction
                ' The freshly created instance is discarded at once in favour of the collection
                ' entry.
                ActionMessage = LogMessageEventCollection(intPosition)
                ' The threshold check gets the raw CPU value and the timestamp of this reading.
                snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, CPUVal, DeviceConfiguration, stattime, ActionMessage)
            Else

            End If

            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Catch ex As Exception
            ' Any exception from the read, the database writes or the threshold check lands here;
            ' the status is still saved, but if that save throws too, the exception leaves the
            ' method.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPFortinet_CPU ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try

    End Sub

    ''' <summary>
    ''' Picks the CPU query by exact match on the device's sysObjectID: the four listed IDs use the
    ''' "Old" 5-minute query, all others the standard one. In both cases an empty NetworkAgentID
    ''' queries directly with the communities, otherwise the request goes through the named agent.
    ''' </summary>
    Public Sub MonitorSNMPCisco_CPU(snmpconf As SNMPMonitorConfiguration, stattime As Long)
        Dim CPUVal As Long
        Dim intPosition As Integer
        Dim sNAID As String = ""
        sNAID = DeviceConfiguration.NetworkAgentID
        Try
            If Not IsNothing(snmpClient) Then
                ' The comparison is an exact string match, so an ID written in any other form
                ' falls through to Case Else.
                Select Case DeviceConfiguration.SNMP_SysObjectID
                    Case "1.3.6.1.4.1.9.1.724", "1.3.6.1.4.1.9.1.725", "1.3.6.1.4.1.9.1.726", "1.3.6.1.4.1.9.1.727"
                        'Old OID 
                        If String.IsNullOrEmpty(sNAID) Then
                            CPUVal = snmpClient.getSNMPCiscoOldCPU5Min(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, "")
                        Else
                            ' snmpClient must be non-Nothing even on the agent path, because the
                            ' outer check runs first.
                            If NetworkAgentService.NetworkAgentExist(sNAID) Then
                                CPUVal = NetworkAgent_Cisco_Generel.NetworkAgent_getSNMPCiscoOldCPU5Min(sNAID, IPAddress, DeviceConfiguration.CredentialSNMP)
                            Else
                                ' When the agent is not registered, 0 is stored and reported with
                                ' status 1 and "OK" like a real reading.
                                CPUVal = 0
                            End If

                        End If

                    Case Else
                        If String.IsNullOrEmpty(sNAID) Then
                            CPUVal = snmpClient.getSNMPCiscoCPU5Min(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, "")
                        Else
                            If NetworkAgentService.NetworkAgentExist(sNAID) Then
                                CPUVal = NetworkAgent_Cisco_Generel.NetworkAgent_getSNMPCiscoCPU5Min(sNAID, IPAddress, DeviceConfiguration.CredentialSNMP)
                            Else
                                CPUVal = 0
                            End If

                        End If

                End Select
                ' The cached value is set before the database write, so if that write throws,
                ' LastCPUUsedVal is already updated while the monitor records the error.
                DeviceConfiguration.LastCPUUsedVal = CPUVal
                ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(stattime, INET_ATON(IPAddress), CPUVal)
                Try
                    Dim _db As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALCPUUSAGE")
                    If Not IsNothing(_db) Then
                        _db.Val = CPUVal
                        _db.DateTimeUTC = stattime
                    Else
                        Dim databucket As New DataBucket
                        databucket.Key = "TOTALCPUUSAGE"
                        databucket.Description = "Total CPU Usage in %"
                        databucket.MonType = MonitorType.GeneralCPU
                        databucket.Val = CPUVal
                        databucket.DateTimeUTC = stattime
                        databucket.Legend = "%"
                        snmpconf.DataBuckets.Add(databucket)
                    End If
                Catch ex As Exception

                End Try

                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                snmpconf.LastValue = CPUVal
                snmpconf.LastTextValue = "Used " & CPUVal & "%"
            Else
                ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(stattime, INET_ATON(IPAddress), 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            intPosition = 0
            ' Same lookup as in the Fortinet method: with no "CPUMONITOR" action the reading is
            ' saved without a threshold check.
            intPosition = LogMessageEventCollection.Find("CPUMONITOR")
            If intPosition >= 0 Then
                Dim ActionMessage As New mLogMessageEventAction
                ActionMessage = LogMessageEventCollection(intPosition)
                snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, CPUVal, DeviceConfiguration, stattime, ActionMessage)
            Else

            End If

            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPCisco_CPU ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub

    ''' <summary>
    ''' Collects total, free and used memory plus used and free percentages, stores five buckets and
    ''' builds a text such as "Used 60% - Free …". The threshold check at the end gets free bytes,
    ''' not a percentage.
    ''' </summary>
    Public Sub MonitorSNMPCisco_MEM(snmpconf As SNMPMonitorConfiguration, StatTime As Long)
        Try
            Dim MemUsedVal As Long = 0
            Dim MemFreeVal As Long = 0
            Dim MemTotalVal As Long = 0
            Dim percentused As Long = 0
            Dim percentfree As Long = 0
            Dim intPosition As Integer
            Dim sROValue As String = ""
            Dim sRWValue As String = ""
            Dim sNAID As String = ""
            sNAID = DeviceConfiguration.NetworkAgentID
            ' Communities are taken only when a credential ID is set and the credential object
            ' exists; otherwise the direct queries get empty strings. The agent calls get the
            ' CredentialSNMP object as it is.
            If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialSNMP_ID) Then
                If Not IsNothing(DeviceConfiguration.CredentialSNMP) Then
                    sROValue = DeviceConfiguration.CredentialSNMP.CommunityRead
                    sRWValue = DeviceConfiguration.CredentialSNMP.CommunityWrite
                End If

            End If

            If Not IsNothing(snmpClient) Then
                Select Case DeviceConfiguration.SNMP_SysObjectID
                    ' These devices report total and free, and used is derived. For example, total
                    ' 1000 and free 250 give used 750.
                    Case "1.3.6.1.4.1.9.1.724", "1.3.6.1.4.1.9.1.725", "1.3.6.1.4.1.9.1.726", "1.3.6.1.4.1.9.1.727"
                        'Old OID 
                        If String.IsNullOrEmpty(sNAID) Then
                            MemTotalVal = snmpClient.getSNMPCiscoOldMemTotal(IPAddress, sROValue, sRWValue, "")
                            MemFreeVal = snmpClient.getSNMPCiscoOldMemFree(IPAddress, sROValue, sRWValue, "")
                        Else
                            MemTotalVal = NetworkAgent_Cisco_Generel.NetworkAgent_getSNMPCiscoOldMemTotal(sNAID, IPAddress, DeviceConfiguration.CredentialSNMP)
                            MemFreeVal = NetworkAgent_Cisco_Generel.NetworkAgent_getSNMPCiscoOldMemFree(sNAID, IPAddress, DeviceConfiguration.CredentialSNMP)
                        End If
                        MemUsedVal = MemTotalVal - MemFreeVal
                        DeviceConfiguration.LastmemFreeVal = MemFreeVal
                        DeviceConfiguration.LastmemUsedVal = MemUsedVal
                        ' The guard keeps the division away from zero; a zero total would give a
                        ' non-finite Double that CLng cannot convert.
                        If MemTotalVal = 0 Then
                            percentused = 0
                            percentfree = 0
                        Else
                            ' CLng rounds each percentage on its own. With a total of 3 and used
                            ' 1, used is 33 and free is 67.
                            percentused = CLng((MemUsedVal / MemTotalVal) * 100)
                            percentfree = CLng((MemFreeVal / MemTotalVal) * 100)
                        End If

                    ' Here used and free are reported and the total is their sum. For example,
                    ' used 600 and free 400 give a total of 1000, 60% used and 40% free.
                    Case Else
                        If String.IsNullOrEmpty(sNAID) Then
                            MemUsedVal = snmpClient.getSNMPCiscoMemUsed(IPAddress, sROValue, sRWValue, "")
                            MemFreeVal = snmpClient.getSNMPCiscoMemFree(IPAddress, sROValue, sRWValue, "")
                        Else
                            MemUsedVal = NetworkAgent_Cisco_Generel.NetworkAgent_getSNMPCiscoMemUsed(sNAID, IPAddress, DeviceConfiguration.CredentialSNMP)
                            MemFreeVal = NetworkAgent_Cisco_Generel.NetworkAgent_getSNMPCiscoMemFree(sNAID, IPAddress, DeviceConfiguration.CredentialSNMP)

                        End If
                        DeviceConfiguration.LastmemFreeVal = MemFreeVal
                        DeviceConfiguration.LastmemUsedVal = MemUsedVal

                        MemTotalVal = MemFreeVal + MemUsedVal
                        ' Only when both figures are zero are the percentages left at 0.
                        If MemUsedVal = 0 And MemTotalVal = 0 Then
                            percentused = 0
                            percentfree = 0
                        Else
                            percentused = CLng((MemUsedVal / MemTotalVal) * 100)
                            percentfree = CLng((MemFreeVal / MemTotalVal) * 100)
                        End If

                End Select
                ' This overrides the LastmemFreeVal set in the branches. Used can exceed total
                ' only when the free figure read was negative, in either branch, and then the
                ' cached free value is clamped to 0. The statistics row below still receives the
                ' raw MemFreeVal.
                If MemTotalVal = 0 And MemUsedVal = 0 Then
                    DeviceConfiguration.LastmemFreeVal = 0
                ElseIf MemTotalVal < MemUsedVal Then
                    DeviceConfiguration.LastmemFreeVal = 0
                Else
                    DeviceConfiguration.LastmemFreeVal = MemFreeVal
                End If
                ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(IPAddress), MemUsedVal, MemFreeVal, 0)
                Try
                    ' Each of the five buckets (total, free, free percent, used, used percent)
                    ' sits in its own Try with an empty Catch, so a failure on one does not skip
                    ' the rest.
                    Dim _db As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZEMEMORY")
                    If Not IsNothing(_db) Then
                        _db.Val = MemTotalVal
                        _db.DateTimeUTC = StatTime
                    Else
                        Dim databucket As New DataBucket
                        databucket.Key = "TOTALSIZEMEMORY"
                        databucket.Description = "Total Memory size in Bytes"
                        databucket.MonType = MonitorType.Memory
                        databucket.Val = MemTotalVal
                        databucket.DateTimeUTC = StatTime
                        databucket.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(databucket)
                    End If
                Catch ex As Exception

                End Try

                Try
                    Dim _db As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORY")
                    If Not IsNothing(_db) Then
                        _db.Val = MemFreeVal
                        _db.DateTimeUTC = StatTime
                    Else
                        Dim databucket As New DataBucket
                        databucket.Key = "FREEMEMORY"
                        databucket.Description = "Free Memory in Bytes"
                        databucket.MonType = MonitorType.Memory
                        databucket.Val = MemFreeVal
                        databucket.DateTimeUTC = StatTime
                        databucket.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(databucket)
                    End If
                Catch ex As Exception

                End Try
                Try
                    Dim _db As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORYPERCENT")
                    If Not IsNothing(_db) Then
                        _db.Val = percentfree
                        _db.DateTimeUTC = StatTime
                    Else
                        Dim databucket As New DataBucket
                        databucket.Key = "FREEMEMORYPERCENT"
                        databucket.Description = "Free Memory in Percent"
                        databucket.MonType = MonitorType.Memory
                        databucket.Val = percentfree
                        databucket.DateTimeUTC = StatTime
                        databucket.Legend = "%"
                        snmpconf.DataBuckets.Add(databucket)
                    End If
                Catch ex As Exception

                End Try

                Try
                    Dim _db As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORY")
                    If Not IsNothing(_db) Then
                        _db.Val = MemUsedVal
                        _db.DateTimeUTC = StatTime
                    Else
                        Dim databucket As New DataBucket
                        databucket.Key = "USEDMEMORY"
                        databucket.Description = "Used Memory in Bytes"
                        databucket.MonType = MonitorType.Memory
                        databucket.Val = MemUsedVal
                        databucket.DateTimeUTC = StatTime
                        databucket.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(databucket)
                    End If
                Catch ex As Exception

                End Try
                Try
                    Dim _db As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORYPERCENT")
                    If Not IsNothing(_db) Then
                        _db.Val = percentused
                        _db.DateTimeUTC = StatTime
                    Else
                        Dim databucket As New DataBucket
                        databucket.Key = "USEDMEMORYPERCENT"
                        databucket.Description = "Used Memory in Percent"
                        databucket.MonType = MonitorType.Memory
                        databucket.Val = percentused
                        databucket.DateTimeUTC = StatTime
                        databucket.Legend = "%"
                        snmpconf.DataBuckets.Add(databucket)
                    End If
                Catch ex As Exception

                End Try

                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                ' LastValue briefly holds used bytes; the formatting block below replaces it with
                ' the used percentage unless that block throws first.
                snmpconf.LastValue = MemUsedVal
            Else
                ' The unavailable case writes zeros for both used and free, then returns before
                ' any bucket or threshold work.
                ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(IPAddress), 0, 0, 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            ' LastTextValue is not set on the success path until here. If formatting throws, the
            ' error is logged, the method goes on to the threshold check and save, and
            ' LastTextValue keeps whatever it held before this call.
            Try
                ' The MB/GB choice depends on free memory, which is the figure shown. For
                ' example, 2147483648 bytes free selects GB and prints as "2.00 GB".
                If (MemFreeVal / 1024 / 1024) > 999 Then
                    snmpconf.LastTextValue = "Used " & percentused & "%" & " - Free " & ((MemFreeVal / 1024 / 1024) / 1024).ToString("0.00") & " GB of " & mdSyslogFunctions.CalcBytesShortSizeDescr(MemTotalVal)
                    snmpconf.LastValue = percentused
                Else
                    ' At 999 MB free or less the figure is shown in MB; for example, 524288000
                    ' bytes free prints as "500.00 MB".
                    snmpconf.LastTextValue = "Used " & percentused & "%" & " - Free " & ((MemFreeVal / 1024 / 1024)).ToString("0.00") & " MB of " & mdSyslogFunctions.CalcBytesShortSizeDescr(MemTotalVal)
                    snmpconf.LastValue = percentused
                End If
            Catch ex As Exception
                RaiseEvent WriteToErrorLog("MonitorSNMPCiscoMEM - Memory - calculate percentused and MB/GB " & IPAddress & " ", ex.Message)

            End Try


            intPosition = 0
            ' The memory threshold is looked up under "MEMORYMONITOR", separate from the CPU
            ' action.
            intPosition = LogMessageEventCollection.Find("MEMORYMONITOR")
            If intPosition >= 0 Then
                Dim ActionMessage As New mLogMessageEventAction
                ActionMessage = LogMessageEventCollection(intPosition)
                ' The value checked is MemFreeVal in bytes, so any configured limit is compared
                ' against free bytes.
                snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, MemFreeVal, DeviceConfiguration, StatTime, ActionMessage)
            Else

            End If

            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Catch ex As Exception
            ' As in the CPU methods, any uncaught failure sets status 0 with the exception message
            ' and saves the status.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPCisco_MEM ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        End Try
    End Sub

    ''' <summary>
    ''' Reads WLC CPU and memory into the statistics table and DeviceConfiguration only. It
    ''' touches no monitor status, bucket or threshold, and any exception ends it after an error log
    ''' entry.
    ''' </summary>
    Public Sub MonitorSNMPCiscoWLC_CPU_MEM()
        Try
            ' The timestamp is built here from the current local date and time through DateToUtc
            ' instead of being passed in like the other monitors.
            Dim StatTime As Long = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToLongTimeString, Date.Now.Year)
            ' There is no branch for a Nothing snmpClient; a missing client ends up in the Catch.
            ' These calls pass the read community and the protocol version, not the write
            ' community.
            Dim CPUVal As Long = snmpClient.getSNMPCiscoWLC_CPU(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion)

            ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(IPAddress), CPUVal)
            DeviceConfiguration.LastCPUUsedVal = CPUVal

            Dim MemTotalVal As Long = snmpClient.getSNMPCiscoWLC_TotalMem(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
            Dim MemFreeVal As Long = snmpClient.getSNMPCiscoWLC_FreeMem(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
            DeviceConfiguration.LastmemFreeVal = MemFreeVal
            ' Used memory is derived as total minus free. For example, 2048 total and 512 free
            ' give 1536, which is also the value written to the statistics row below.
            DeviceConfiguration.LastmemUsedVal = MemTotalVal - MemFreeVal
            ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(IPAddress), (MemTotalVal - MemFreeVal), MemFreeVal, 0)
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPCiscoWLC_CPU_MEM " & IPAddress & " ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the Cisco FTD average CPU as a Double. A direct read uses the read community and
    ''' protocol version. The agent path gets an SNMP_Data result whose Status decides whether its
    ''' Value is used or 0 is taken.
    ''' </summary>
    Public Sub MonitorSNMPCiscoFTD_CPU_AVG(snmpconf As SNMPMonitorConfiguration, StatTime As Long)
        Dim CPUavgVal As Double
        Dim sNAID As String = ""
        Dim snmpD As SNMP_Data
        Try
            sNAID = DeviceConfiguration.NetworkAgentID
            Dim intPosition As Integer
            If Not IsNothing(snmpClient) Then
                If String.IsNullOrEmpty(sNAID) Then
                    CPUavgVal = snmpClient.getSNMPCiscoFTD_CPU(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                    DeviceConfiguration.LastCPUUsedVal = CPUavgVal
                Else
                    snmpD = NetworkAgent_Cisco_FTD.NetworkAgent_getSNMPCiscoFTD_CPU_AVG(sNAID, IPAddress, DeviceConfiguration.CredentialSNMP)
                    ' If the agent returns Nothing, CPUavgVal keeps its initial 0.0. It is
                    ' declared outside the Try, so it starts at zero on each call.
                    If Not IsNothing(snmpD) Then
                        If snmpD.Status Then
                            CPUavgVal = snmpD.Value
                        Else
                            CPUavgVal = 0
                        End If
                    End If
                    DeviceConfiguration.LastCPUUsedVal = CPUavgVal
                End If

                ' The Double average goes to the same CPU statistics writer and TOTALCPUUSAGE
                ' bucket that the Long readings use.
                ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(IPAddress), CPUavgVal)
                Try
                    Dim _db As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALCPUUSAGE")
                    If Not IsNothing(_db) Then
                        _db.Val = CPUavgVal
                        _db.DateTimeUTC = StatTime
                    Else
                        Dim databucket As New DataBucket
                        databucket.Key = "TOTALCPUUSAGE"
                        databucket.Description = "Total CPU Usage in %"
                        databucket.MonType = MonitorType.GeneralCPU
                        databucket.Val = CPUavgVal
                        databucket.DateTimeUTC = StatTime
                        databucket.Legend = "%"
                        snmpconf.DataBuckets.Add(databucket)
                    End If
                Catch ex As Exception

                End Try
                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                snmpconf.LastValue = CPUavgVal
                ' Because the value is a Double, the text can carry decimals; 12.5 gives "Used
                ' 12.5%".
                snmpconf.LastTextValue = "Used " & CPUavgVal & "%"
            Else
                ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(IPAddress), 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            intPosition = 0
            ' Uses the same "CPUMONITOR" action as the other CPU monitors, with the Double average
            ' as the checked value.
            intPosition = LogMessageEventCollection.Find("CPUMONITOR")
            If intPosition >= 0 Then
                Dim ActionMessage As New mLogMessageEventAction
                ActionMessage = LogMessageEventCollection(intPosition)
                snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, CPUavgVal, DeviceConfiguration, StatTime, ActionMessage)
            Else

            End If

            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPCiscoFTD_CPU_AVG ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Finally
            ' The Finally clears the agent result on every exit, including the Exit Sub in the
            ' unavailable branch and the Catch path.
            snmpD = Nothing
        End Try
    End Sub

#End Region

End Class
