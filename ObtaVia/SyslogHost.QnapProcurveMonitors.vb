' Four monitors read CPU load or memory use for the device at IPAddress and record the result on
' the snmpconf monitor configuration they are given. When DeviceConfiguration.NetworkAgentID is
' empty, the reading comes straight from snmpClient; otherwise it goes through the
' NetworkAgent_QNAP or NetworkAgent_HP_Procurve helper. Both routes still require snmpClient to
' exist. A successful reading is cached on DeviceConfiguration, written as a statistics row
' through ServerDBlog and upserted into keyed data buckets. The monitor is then marked Up, passed
' to checkSystemMonitorThreshold when a CPUMONITOR or MEMORYMONITOR rule exists in
' LogMessageEventCollection, and saved with SNMP_UpdateMonitorStatus as the final step. A missing
' snmpClient or any exception marks the monitor Down and saves it.
Imports System.Math
Imports PelbeVel.mdSyslogFunctions
Imports PelbeVel.FGEnums
Imports PelbeVel.mdFunctions
Imports ObtaVia.mdDefaults

Partial Public Class SyslogHost

    ''' <summary>
    ''' Reads one CPU percentage for the device and publishes it. Every return path, including the
    ''' agent-missing and no-client branches, calls SNMP_UpdateMonitorStatus before leaving, so the
    ''' stored monitor state reflects this run.
    ''' </summary>
    Public Sub MonitorSNMPQNAP_CPU(snmpconf As PelbeVel.SNMPMonitorConfiguration, StatTime As Long)
        Dim val As Long
        Dim networkAgentID As String = ""
        Try
            ' This is read inside the Try, so a DeviceConfiguration of Nothing ends up in the
            ' catch below and the monitor is marked Down instead of the exception escaping.
            networkAgentID = DeviceConfiguration.NetworkAgentID

            ' The client check comes before the agent choice, so even the agent route needs a
            ' non-Nothing snmpClient; without it the method takes the Down branch at the end.
            If Not IsNothing(snmpClient) Then
                If String.IsNullOrEmpty(networkAgentID) Then
                    ' The direct query receives both the read and the write community strings plus
                    ' the protocol version from the device's SNMP credential.
                    val = snmpClient.getSNMPQNAPCPUUsage(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                Else
                    ' If the configured agent is not registered, a zero reading is written as on
                    ' the path without an SNMP helper, and the monitor is marked Down.
                    If NetworkAgentService.NetworkAgentExist(networkAgentID) Then
                        val = NetworkAgent_QNAP.NetworkAgent_getSNMPQnapCPU(networkAgentID, IPAddress, DeviceConfiguration.CredentialSNMP)
                    Else
                        ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(IPAddress), 0)
                        snmpconf.Status = PelbeVel.MonitorStatus.Down
                        snmpconf.StatusText = "Network Agent Not available"
                        snmpconf.LastTextValue = ""
                        ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                        Return
                    End If
                End If

                ' The last reading is cached on the device configuration before the statistics row
                ' is written, so it is kept even if the database write throws.
                DeviceConfiguration.LastCPUUsedVal = val
                ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(IPAddress), val)

                Try
                    ' Upserts the single bucket keyed TOTALCPUUSAGE: an existing bucket gets the
                    ' new value and time, otherwise one is created. Repeated runs therefore never
                    ' add duplicates. Errors here are swallowed so bucket trouble cannot stop the
                    ' status update.
                    Dim foundCPUDataBucket As PelbeVel.DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "TOTALCPUUSAGE")
                    If Not IsNothing(foundCPUDataBucket) Then
                        foundCPUDataBucket.Val = val
                        foundCPUDataBucket.DateTimeUTC = StatTime
                    Else
                        Dim NewDataBucket As New PelbeVel.DataBucket
                        NewDataBucket.Key = "TOTALCPUUSAGE"
                        NewDataBucket.Description = "Total CPU Usage in %"
                        NewDataBucket.MonType = PelbeVel.MonitorType.Percent
                        NewDataBucket.Val = val
                        NewDataBucket.DateTimeUTC = StatTime
                        NewDataBucket.Legend = "%"
                        snmpconf.DataBuckets.Add(NewDataBucket)
                    End If
                Catch ex As Exception

                End Try
                ' These values are set before the threshold check. checkSystemMonitorThreshold
                ' receives snmpconf and its return value replaces it, so anything it changes wins
                ' over these before the save.
                snmpconf.Status = PelbeVel.MonitorStatus.Up
                snmpconf.StatusText = "OK"
                snmpconf.LastValue = val
                ' Example: a reading of 37 gives LastValue 37 and the text "Used 37%".
                snmpconf.LastTextValue = "Used " & val & "%"
            Else
                ' Without an SNMP helper, a 0 reading is still stored at StatTime, so the
                ' statistics series has a point for this sample.
                ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(IPAddress), 0)
                snmpconf.Status = PelbeVel.MonitorStatus.Down
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Return
            End If

            'Check Threshold
            Dim foundThresholdFndx As Integer = 0
            ' Find returns an index into the collection; the code treats any negative result as
            ' "no CPU rule configured".
            foundThresholdFndx = LogMessageEventCollection.Find("CPUMONITOR")
            If foundThresholdFndx >= 0 Then
                Dim LogMessageEventActioninstance As New PelbeVel.mLogMessageEventAction
                ' The newly constructed instance is discarded; the variable now refers to the rule
                ' held in the collection.
                LogMessageEventActioninstance = LogMessageEventCollection(foundThresholdFndx)
                snmpconf = checkSystemMonitorThreshold(snmpconf, val, DeviceConfiguration, StatTime, LogMessageEventActioninstance)
            Else
                '   No Threshold set for CPU 
            End If

            ' This is the single save on the normal path; it runs whether or not a threshold rule
            ' was found.
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Catch ex As Exception
            ' The catch logs the message and then saves the monitor as Down, with the exception
            ' text as its status.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPQNAP_CPU ", ex.Message)

            snmpconf.Status = PelbeVel.MonitorStatus.Down
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub

    ''' <summary>
    ''' Reads free and total memory for the device and derives the used figure and both percentages
    ''' from them. It caches the result, stores a statistics row, upserts five buckets (total, free,
    ''' free %, used, used %) and sets the monitor text before the threshold check and save.
    ''' </summary>
    Public Sub MonitorSNMPQNAP_Memory(snmpconf As PelbeVel.SNMPMonitorConfiguration, StatTime As Long)
        Dim memUsed As Long = 0
        Dim memTotal As Long = 0
        Dim memFree As Long = 0
        Dim usedMemPercent As Long = 0
        Dim freeMemPercent As Long = 0

        Dim networkAgentID As String = ""
        Try
            networkAgentID = DeviceConfiguration.NetworkAgentID

            ' As in the CPU monitor, the agent route is inside this check and so also needs
            ' snmpClient.
            If Not IsNothing(snmpClient) Then

                'qnap mem calc
                'only total and free from Qnap agent, used and percent calculated
                If String.IsNullOrEmpty(networkAgentID) Then
                    ' Only free and total are queried; used memory is computed below as their
                    ' difference.
                    memFree = snmpClient.getSNMPQNAPMemFree(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                    memTotal = snmpClient.getSNMPQNAPMemTotal(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                Else
                    ' If the configured agent is not registered, nothing is read here and memFree
                    ' and memTotal keep their initial value of 0.
                    If NetworkAgentService.NetworkAgentExist(networkAgentID) Then
                        memFree = NetworkAgent_QNAP.NetworkAgent_getSNMPQnapMemFree(networkAgentID, IPAddress, DeviceConfiguration.CredentialSNMP)
                        memTotal = NetworkAgent_QNAP.NetworkAgent_getSNMPQnapMemTotal(networkAgentID, IPAddress, DeviceConfiguration.CredentialSNMP)
                    End If
                End If

                ' Example: total 1000 and free 250 give used 750, used percent 75 and free percent
                ' 25.
                memUsed = memTotal - memFree
                ' The operands are Long, but VB's / operator divides in Double, and Math.Round
                ' then rounds half to even. For example, 62.5 becomes 62, not 63.
                usedMemPercent = Round((memUsed / memTotal) * 100)
                freeMemPercent = Round((memFree / memTotal) * 100)

                ' LastmemFreeVal is total minus used, clamped to 0 when used exceeds total. Here
                ' used is total minus free, so it normally equals memFree.
                If memTotal = 0 And memUsed = 0 Then
                    DeviceConfiguration.LastmemFreeVal = 0
                ElseIf memTotal < memUsed Then
                    DeviceConfiguration.LastmemFreeVal = 0
                Else
                    DeviceConfiguration.LastmemFreeVal = memTotal - memUsed
                End If
                DeviceConfiguration.LastmemUsedVal = memUsed

                ' The statistics row takes used bytes, total minus used, and a fixed 0 as its
                ' third value.
                ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(IPAddress), memUsed, memTotal - memUsed, 0)


                Try
                    ' Each of the five buckets below follows the same find-or-create pattern by
                    ' key, and each has its own swallowed Try, so one failing bucket does not skip
                    ' the rest.
                    Dim foundDBucket As PelbeVel.DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZEMEMORY")
                    If Not IsNothing(foundDBucket) Then
                        foundDBucket.Val = memTotal
                        foundDBucket.DateTimeUTC = StatTime
                    Else
                        Dim NewDataBucket As New PelbeVel.DataBucket
                        NewDataBucket.Key = "TOTALSIZEMEMORY"
                        NewDataBucket.Description = "Total Memory size in Bytes"
                        NewDataBucket.MonType = PelbeVel.MonitorType.Storage
                        NewDataBucket.Val = memTotal
                        NewDataBucket.DateTimeUTC = StatTime
                        NewDataBucket.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(NewDataBucket)
                    End If
                Catch ex As Exception

                End Try
                Try
                    Dim foundDBucket As PelbeVel.DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORY")
                    If Not IsNothing(foundDBucket) Then
                        foundDBucket.Val = memFree
                        foundDBucket.DateTimeUTC = StatTime
                    Else
                        Dim NewDataBucket As New PelbeVel.DataBucket
                        NewDataBucket.Key = "FREEMEMORY"
                        NewDataBucket.Description = "Free Memory in Bytes"
                        NewDataBucket.MonType = PelbeVel.MonitorType.Storage
                        NewDataBucket.Val = memFree
                        NewDataBucket.DateTimeUTC = StatTime
                        NewDataBucket.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(NewDataBucket)
                    End If
                Catch ex As Exception

                End Try
                Try
                    Dim foundDBucket As PelbeVel.DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORYPERCENT")
                    If Not IsNothing(foundDBucket) Then
                        foundDBucket.Val = freeMemPercent
                        foundDBucket.DateTimeUTC = StatTime
                    Else
                        Dim NewDataBucket As New PelbeVel.DataBucket
                        NewDataBucket.Key = "FREEMEMORYPERCENT"
                        NewDataBucket.Description = "Free Memory in Percent"
                        NewDataBucket.MonType = PelbeVel.MonitorType.Storage
                        NewDataBucket.Val = freeMemPercent
                        NewDataBucket.DateTimeUTC = StatTime
                        NewDataBucket.Legend = "%"
                        snmpconf.DataBuckets.Add(NewDataBucket)
                    End If
                Catch ex As Exception

                End Try
                Try
                    Dim foundDBucket As PelbeVel.DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORY")
                    If Not IsNothing(foundDBucket) Then
                        foundDBucket.Val = memUsed
                        foundDBucket.DateTimeUTC = StatTime
                    Else
                        Dim NewDataBucket As New PelbeVel.DataBucket
                        NewDataBucket.Key = "USEDMEMORY"
                        NewDataBucket.Description = "Used Memory in Bytes"
                        NewDataBucket.MonType = PelbeVel.MonitorType.Storage
                        NewDataBucket.Val = memUsed
                        NewDataBucket.DateTimeUTC = StatTime
                        NewDataBucket.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(NewDataBucket)
                    End If
                Catch ex As Exception

                End Try
                Try
                    Dim foundDBucket As PelbeVel.DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORYPERCENT")
                    If Not IsNothing(foundDBucket) Then
                        foundDBucket.Val = usedMemPercent
                        foundDBucket.DateTimeUTC = StatTime
                    Else
                        Dim NewDataBucket As New PelbeVel.DataBucket
                        NewDataBucket.Key = "USEDMEMORYPERCENT"
                        NewDataBucket.Description = "Used Memory in Percent"
                        NewDataBucket.MonType = PelbeVel.MonitorType.Storage
                        NewDataBucket.Val = usedMemPercent
                        NewDataBucket.DateTimeUTC = StatTime
                        NewDataBucket.Legend = "%"
                        snmpconf.DataBuckets.Add(NewDataBucket)
                    End If
                Catch ex As Exception

                End Try
                ' LastValue holds used bytes for now; the text block below replaces it with the
                ' used percentage. It stays in bytes only if that block throws.
                snmpconf.Status = PelbeVel.MonitorStatus.Up
                snmpconf.StatusText = "OK"
                snmpconf.LastValue = memUsed
            Else
                ' Without an SNMP helper, a row of zeros is stored for this sample time and the
                ' monitor is saved as Down.
                ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(IPAddress), 0, 0, 0)

                snmpconf.Status = PelbeVel.MonitorStatus.Down
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Return
            End If

            Try
                ' The unit is chosen from free memory, the figure printed.
                ' Example: free 512 MB shows "Free 512.00 MB".
                If (memFree / 1024 / 1024) > 999 Then
                    ' Example: free of 2147483648 bytes is 2048 MB, above 999, so GBfree is 2.00
                    ' and the text reads "Used 60% - Free 2.00 GB of " followed by
                    ' CalcBytesShortSizeDescr of the total.
                    Dim GBfree As Double = memFree / 1024 / 1024 / 1024
                    snmpconf.LastTextValue = "Used " & usedMemPercent & "% - Free " & GBfree.ToString("0.00") & " GB of " & CalcBytesShortSizeDescr(memTotal)
                    ' Both branches set LastValue to the used percentage, so it is a percent
                    ' rather than bytes from here on.
                    snmpconf.LastValue = usedMemPercent
                Else
                    Dim MBfree As Double = memFree / 1024 / 1024
                    snmpconf.LastTextValue = "Used " & usedMemPercent & "% - Free " & MBfree.ToString("0.00") & " MB of " & CalcBytesShortSizeDescr(memTotal)
                    snmpconf.LastValue = usedMemPercent
                End If
            Catch ex As Exception
                ' A failure in building the text is only logged. The monitor stays Up and the
                ' threshold check and save still run.
                RaiseEvent WriteToErrorLog("SNMPStatistics - MonitorSNMPQNAP_Memory - calculate percentused and MB/GB " & IPAddress & " ", ex.Message)
            End Try

            'Check Threshold
            Dim foundThresholdFndx As Integer = 0
            foundThresholdFndx = LogMessageEventCollection.Find("MEMORYMONITOR")
            If foundThresholdFndx >= 0 Then
                Dim LogMessageEventActioninstance As New PelbeVel.mLogMessageEventAction
                LogMessageEventActioninstance = LogMessageEventCollection(foundThresholdFndx)
                ' The memory threshold is checked against free bytes, not against either
                ' percentage.
                snmpconf = checkSystemMonitorThreshold(snmpconf, memFree, DeviceConfiguration, StatTime, LogMessageEventActioninstance)
            Else
                '   No Threshold set for Memory 
            End If

            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Catch ex As Exception
            ' This error message includes the device name from snmpconf, while the CPU monitors
            ' log only the exception message.
            RaiseEvent WriteToErrorLog("MonitorSNMPQNAP_Memory", "Error in MonitorSNMPQNAP_Memory : Device : " & snmpconf.Device & " : " & ex.Message)

            snmpconf.Status = PelbeVel.MonitorStatus.Down
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the QNAP CPU monitor, but with helpers for the Procurve device. On the agent
    ''' route it calls the agent helper directly and has no branch for an unregistered agent.
    ''' </summary>
    Public Sub MonitorSNMP_HP_Procurve_CPU(snmpconf As PelbeVel.SNMPMonitorConfiguration, StatTime As Long)
        Dim cpuLoad As Long
        Dim networkAgentID As String = ""
        Try
            networkAgentID = DeviceConfiguration.NetworkAgentID

            If Not IsNothing(snmpClient) Then
                If String.IsNullOrEmpty(networkAgentID) Then
                    ' The direct query passes only the read community and protocol version; no
                    ' write community is given.
                    cpuLoad = snmpClient.getSNMPHpCPU(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                    DeviceConfiguration.LastCPUUsedVal = cpuLoad
                Else
                    ' The agent ID is passed on as is; NetworkAgentExist is not consulted on this
                    ' path.
                    cpuLoad = NetworkAgent_HP_Procurve.NetworkAgent_getHPProcurveCPU(networkAgentID, IPAddress, DeviceConfiguration.CredentialSNMP)
                    DeviceConfiguration.LastCPUUsedVal = cpuLoad
                End If
                ' The row is written with whatever cpuLoad the chosen route returned, after it has
                ' been cached.
                ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(IPAddress), cpuLoad)

                Try
                    ' Upserts the TOTALCPUUSAGE bucket, keeping one bucket per key across runs;
                    ' bucket errors are ignored.
                    Dim foundCPUDataBucket As PelbeVel.DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "TOTALCPUUSAGE")
                    If Not IsNothing(foundCPUDataBucket) Then
                        foundCPUDataBucket.Val = cpuLoad
                        foundCPUDataBucket.DateTimeUTC = StatTime
                    Else
                        Dim NewDataBucket As New PelbeVel.DataBucket
                        NewDataBucket.Key = "TOTALCPUUSAGE"
                        NewDataBucket.Description = "Total CPU Usage in %"
                        NewDataBucket.MonType = PelbeVel.MonitorType.Percent
                        NewDataBucket.Val = cpuLoad
                        NewDataBucket.DateTimeUTC = StatTime
                        NewDataBucket.Legend = "%"
                        snmpconf.DataBuckets.Add(NewDataBucket)
                    End If
                Catch ex As Exception

                End Try
                snmpconf.Status = PelbeVel.MonitorStatus.Up
                snmpconf.StatusText = "OK"
                snmpconf.LastValue = cpuLoad
                ' Example: cpuLoad 12 gives LastValue 12 and the text "Used 12%".
                snmpconf.LastTextValue = "Used " & cpuLoad & "%"
            Else
                ' Without an SNMP helper, the monitor is saved as Down together with a zero CPU
                ' row for this sample.
                ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(IPAddress), 0)

                snmpconf.Status = PelbeVel.MonitorStatus.Down
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Return
            End If

            'Check Threshold
            Dim foundThresholdFndx As Integer = 0
            ' The same CPUMONITOR rule name is used as for the QNAP CPU monitor, so one rule
            ' serves both.
            foundThresholdFndx = LogMessageEventCollection.Find("CPUMONITOR")
            If foundThresholdFndx >= 0 Then
                Dim LogMessageEventActioninstance As New PelbeVel.mLogMessageEventAction
                LogMessageEventActioninstance = LogMessageEventCollection(foundThresholdFndx)
                snmpconf = checkSystemMonitorThreshold(snmpconf, cpuLoad, DeviceConfiguration, StatTime, LogMessageEventActioninstance)
            Else
                '   No Threshold set for CPU 
            End If

            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Catch ex As Exception
            ' Any failure, including in the database writes, lands here and saves the monitor as
            ' Down with the exception text.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMP_HP_Procurve_CPU ", ex.Message)

            snmpconf.Status = PelbeVel.MonitorStatus.Down
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub

    ''' <summary>
    ''' Memory monitor that reads free, total and used memory directly from the device instead of
    ''' deriving used from total minus free. It guards the percentages against a zero total and
    ''' otherwise follows the QNAP memory flow for caching, statistics, buckets, text, threshold and
    ''' save.
    ''' </summary>
    Public Sub MonitorSNMP_HP_Procurve_Memory(snmpconf As PelbeVel.SNMPMonitorConfiguration, StatTime As Long)
        Dim memUsed As Long = 0
        Dim memTotal As Long = 0
        Dim memFree As Long = 0
        Dim usedMemPercent As Long = 0
        Dim freeMemPercent As Long = 0
        Dim networkAgentID As String = ""
        Try
            networkAgentID = DeviceConfiguration.NetworkAgentID

            If Not IsNothing(snmpClient) Then

                'in case of HP Procurve, memused is available
                'compaq device giving back false memused value
                'compaq min is 8 Mb 
                'other mem calculations used
                'csc calculations
                'so HP memused available...

                If String.IsNullOrEmpty(networkAgentID) Then
                    ' Three separate queries are made per run, each with the read community and
                    ' protocol version only.
                    memFree = snmpClient.getSNMPHpMemFree(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                    memTotal = snmpClient.getSNMPHpMemTotal(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                    memUsed = snmpClient.getSNMPHpMemUsed(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                Else
                    ' The agent route reads the same three values through the Procurve agent
                    ' helper, without first checking that the agent is registered.
                    memFree = NetworkAgent_HP_Procurve.NetworkAgent_getHPProcurveMemFree(networkAgentID, IPAddress, DeviceConfiguration.CredentialSNMP)
                    memTotal = NetworkAgent_HP_Procurve.NetworkAgent_getHPProcurveMemTotal(networkAgentID, IPAddress, DeviceConfiguration.CredentialSNMP)
                    memUsed = NetworkAgent_HP_Procurve.NetworkAgent_getHPProcurveMemUsed(networkAgentID, IPAddress, DeviceConfiguration.CredentialSNMP)
                End If

                ' The percentages are computed only when total is positive; otherwise both are 0
                ' and no division happens. Example: used 0 with total 512 MB gives 0% used.
                If memTotal > 0 Then
                    ' Used and free are independent readings, so the two percentages need not add
                    ' up to 100. Example: total 1000, used 300 and free 600 give 30 and 60.
                    usedMemPercent = Round((memUsed / memTotal) * 100)
                    freeMemPercent = Round((memFree / memTotal) * 100)
                Else
                    usedMemPercent = 0
                    freeMemPercent = 0
                End If

                ' Example: total 1000 with a reported used of 1200 falls into the second branch,
                ' so LastmemFreeVal becomes 0 instead of negative.
                If memTotal = 0 And memUsed = 0 Then
                    DeviceConfiguration.LastmemFreeVal = 0
                ElseIf memTotal < memUsed Then
                    DeviceConfiguration.LastmemFreeVal = 0
                Else
                    DeviceConfiguration.LastmemFreeVal = memTotal - memUsed
                End If
                DeviceConfiguration.LastmemUsedVal = memUsed

                ' The second value is total minus reported used, which can differ from the memFree
                ' reading stored in the FREEMEMORY bucket.
                ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(IPAddress), memUsed, memTotal - memUsed, 0)


                Try
                    ' Five find-or-create bucket updates follow, one per key, each wrapped in its
                    ' own swallowed Try.
                    Dim foundDBucket As PelbeVel.DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZEMEMORY")
                    If Not IsNothing(foundDBucket) Then
                        foundDBucket.Val = memTotal
                        foundDBucket.DateTimeUTC = StatTime
                    Else
                        Dim NewDataBucket As New PelbeVel.DataBucket
                        NewDataBucket.Key = "TOTALSIZEMEMORY"
                        NewDataBucket.Description = "Total Memory size in Bytes"
                        NewDataBucket.MonType = PelbeVel.MonitorType.Storage
                        NewDataBucket.Val = memTotal
                        NewDataBucket.DateTimeUTC = StatTime
                        NewDataBucket.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(NewDataBucket)
                    End If
                Catch ex As Exception

                End Try
                Try
                    Dim foundDBucket As PelbeVel.DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORY")
                    If Not IsNothing(foundDBucket) Then
                        foundDBucket.Val = memFree
                        foundDBucket.DateTimeUTC = StatTime
                    Else
                        Dim NewDataBucket As New PelbeVel.DataBucket
                        NewDataBucket.Key = "FREEMEMORY"
                        NewDataBucket.Description = "Free Memory in Bytes"
                        NewDataBucket.MonType = PelbeVel.MonitorType.Storage
                        NewDataBucket.Val = memFree
                        NewDataBucket.DateTimeUTC = StatTime
                        NewDataBucket.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(NewDataBucket)
                    End If
                Catch ex As Exception

                End Try
                Try
                    Dim foundDBucket As PelbeVel.DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORYPERCENT")
                    If Not IsNothing(foundDBucket) Then
                        foundDBucket.Val = freeMemPercent
                        foundDBucket.DateTimeUTC = StatTime
                    Else
                        Dim NewDataBucket As New PelbeVel.DataBucket
                        NewDataBucket.Key = "FREEMEMORYPERCENT"
                        NewDataBucket.Description = "Free Memory in Percent"
                        NewDataBucket.MonType = PelbeVel.MonitorType.Storage
                        NewDataBucket.Val = freeMemPercent
                        NewDataBucket.DateTimeUTC = StatTime
                        NewDataBucket.Legend = "%"
                        snmpconf.DataBuckets.Add(NewDataBucket)
                    End If
                Catch ex As Exception

                End Try
                Try
                    Dim foundDBucket As PelbeVel.DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORY")
                    If Not IsNothing(foundDBucket) Then
                        foundDBucket.Val = memUsed
                        foundDBucket.DateTimeUTC = StatTime
                    Else
                        Dim NewDataBucket As New PelbeVel.DataBucket
                        NewDataBucket.Key = "USEDMEMORY"
                        NewDataBucket.Description = "Used Memory in Bytes"
                        NewDataBucket.MonType = PelbeVel.MonitorType.Storage
                        NewDataBucket.Val = memUsed
                        NewDataBucket.DateTimeUTC = StatTime
                        NewDataBucket.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(NewDataBucket)
                    End If
                Catch ex As Exception

                End Try
                Try
                    Dim foundDBucket As PelbeVel.DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORYPERCENT")
                    If Not IsNothing(foundDBucket) Then
                        foundDBucket.Val = usedMemPercent
                        foundDBucket.DateTimeUTC = StatTime
                    Else
                        Dim NewDataBucket As New PelbeVel.DataBucket
                        NewDataBucket.Key = "USEDMEMORYPERCENT"
                        NewDataBucket.Description = "Used Memory in Percent"
                        NewDataBucket.MonType = PelbeVel.MonitorType.Storage
                        NewDataBucket.Val = usedMemPercent
                        NewDataBucket.DateTimeUTC = StatTime
                        NewDataBucket.Legend = "%"
                        snmpconf.DataBuckets.Add(NewDataBucket)
                    End If
                Catch ex As Exception

                End Try

                ' LastValue starts out in bytes and is replaced by the used percentage in the text
                ' block that follows.
                snmpconf.Status = PelbeVel.MonitorStatus.Up
                snmpconf.StatusText = "OK"
                snmpconf.LastValue = memUsed
            Else
                ' The no-client branch mirrors the QNAP memory monitor: a zero row, Down status, a
                ' save, and an early return.
                ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(IPAddress), 0, 0, 0)

                snmpconf.Status = PelbeVel.MonitorStatus.Down
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Return
            End If

            Try
                ' The unit is chosen from free memory exceeding 999 MB, the figure shown.
                If (memFree / 1024 / 1024) > 999 Then
                    ' Free memory is converted with 1024-based divisions, so 999 MB free stays in
                    ' the MB branch and 1000 MB free switches to GB (0.98).
                    Dim GBfree As Double = memFree / 1024 / 1024 / 1024
                    snmpconf.LastTextValue = "Used " & usedMemPercent & "% - Free " & GBfree.ToString("0.00") & " GB of " & CalcBytesShortSizeDescr(memTotal)
                    snmpconf.LastValue = usedMemPercent
                Else
                    Dim MBfree As Double = memFree / 1024 / 1024
                    snmpconf.LastTextValue = "Used " & usedMemPercent & "% - Free " & MBfree.ToString("0.00") & " MB of " & CalcBytesShortSizeDescr(memTotal)
                    snmpconf.LastValue = usedMemPercent
                End If
            Catch ex As Exception
                ' Only logged; the Up status set above is kept and processing continues to the
                ' threshold check.
                RaiseEvent WriteToErrorLog("SNMPStatistics - MonitorSNMP_HP_Procurve_Memory - calculate percentused and MB/GB " & IPAddress & " ", ex.Message)
            End Try

            'Check Threshold
            Dim foundThresholdFndx As Integer = 0
            foundThresholdFndx = LogMessageEventCollection.Find("MEMORYMONITOR")
            If foundThresholdFndx >= 0 Then
                Dim LogMessageEventActioninstance As New PelbeVel.mLogMessageEventAction
                LogMessageEventActioninstance = LogMessageEventCollection(foundThresholdFndx)
                ' As in the QNAP memory monitor, the free byte count, not a percentage, is what
                ' the MEMORYMONITOR rule is evaluated against.
                snmpconf = checkSystemMonitorThreshold(snmpconf, memFree, DeviceConfiguration, StatTime, LogMessageEventActioninstance)
            Else
                '   No Threshold set for Memory 
            End If

            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Catch ex As Exception
            ' The catch path always saves the monitor as Down, even if the failure happened after
            ' the status had been set to Up.
            RaiseEvent WriteToErrorLog("MonitorSNMP_HP_Procurve_Memory", "Error in MonitorSNMP_HP_Procurve_Memory : Device : " & snmpconf.Device & " : " & ex.Message)

            snmpconf.Status = PelbeVel.MonitorStatus.Down
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub
End Class
