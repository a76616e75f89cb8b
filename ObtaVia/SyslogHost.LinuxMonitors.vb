' Polls Linux device load, physical memory and swap, and records the readings in several places.
' The three monitor routines that take a configuration and StatTime choose a source the same way:
' the SNMP client when DeviceConfiguration.NetworkAgentID is Nothing, otherwise
' NetworkAgent_Linux, but only if NetworkAgentService reports that the agent exists. A reading
' then flows into a statistics row keyed by StatTime and INET_ATON(IPAddress), into keyed data
' buckets on snmpconf, into status fields, through an optional threshold check and finally into
' SNMP_UpdateMonitorStatus. When the source is missing, each routine instead writes a zero
' statistics row, sets status 0, saves it and exits.
Imports PelbeVel.datimeFunctions
Imports PelbeVel.mdSyslogFunctions

Partial Public Class SyslogHost


    ''' <summary>
    ''' Polls CPU load and memory in a single pass and records both the device's last values and the
    ''' statistics rows. Every exception is written to the error log, and no monitor status is
    ''' updated.
    ''' </summary>
    Public Overloads Sub MonitorSNMPLinux_CPU_Mem()
        Try

            ' The timestamp is built from the current local month, day, long time string and year,
            ' and DateToUtc does the conversion. Unlike the other routines, this one does not take
            ' a StatTime from its caller.
            Dim StatTime As Long = datimeFunctions.DateToUtc(DateTime.Now.Month, DateTime.Now.Day, DateTime.Now.ToLongTimeString, DateTime.Now.Year)

            'Do the SNMP monitoring here

            Dim cpuLoad1min As Long = snmpClient.getSNMPWindowsCPU1Min(Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP.CommunityRead, Me.DeviceConfiguration.CredentialSNMP.CommunityWrite, Me.DeviceConfiguration.CredentialSNMP.ProtocolVersion)
            ' Every getter in this routine receives both the read and the write community plus the
            ' protocol version. The routines below pass only the read community, or the whole
            ' credential object.
            Dim cpuMemUsed As Long = snmpClient.getSNMPWindowsMemUsed(Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP.CommunityRead, Me.DeviceConfiguration.CredentialSNMP.CommunityWrite, Me.DeviceConfiguration.CredentialSNMP.ProtocolVersion)
            ' cpuMemAvailable holds the result of the total-memory getter and is used below as the
            ' total from which used memory is subtracted.
            Dim cpuMemAvailable As Long = snmpClient.getSNMPWindowsMemTotal(Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP.CommunityRead, Me.DeviceConfiguration.CredentialSNMP.CommunityWrite, Me.DeviceConfiguration.CredentialSNMP.ProtocolVersion)

            ' When both readings are zero, the poll is treated as failed and free memory is stored
            ' as zero rather than derived.
            If cpuMemAvailable = 0 And cpuMemUsed = 0 Then
                'This in the case something wrong is the SNMP call
                Me.DeviceConfiguration.LastmemFreeVal = 0
            Else
                'This in the case something wrong is the SNMP call
                If cpuMemAvailable < cpuMemUsed Then
                    ' Free memory is clamped so it never goes negative. For example, a total of
                    ' 100 with 150 used stores 0 instead of -50.
                    Me.DeviceConfiguration.LastmemFreeVal = 0
                Else
                    ' For example, a total of 8000 with 3000 used stores 5000 as the last free
                    ' value.
                    Me.DeviceConfiguration.LastmemFreeVal = cpuMemAvailable - cpuMemUsed
                End If
            End If

            ' The last used and CPU values are stored before any database write, so they stay
            ' updated even if a write below throws.
            Me.DeviceConfiguration.LastmemUsedVal = cpuMemUsed
            Me.DeviceConfiguration.LastCPUUsedVal = cpuLoad1min

            ' The CPU row is written before the memory row. If this write throws, the memory row
            ' is skipped and only the error log records it.
            ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), cpuLoad1min)
            'Skrevet til databasse
            ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), cpuMemUsed, (cpuMemAvailable - cpuMemUsed), 0)


        Catch ex As Exception
            ' Only the message goes to the log. No monitor status is touched, so callers see no
            ' change in status when this poll fails.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPLinux_CPU_Mem ", ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' CPU monitor: reads one load value, stores it as the device's last CPU value, writes a
    ''' statistics row, updates the TOTALCPUUSAGE bucket, then sets and saves the monitor status.
    ''' StatTime comes from the caller, so rows written by the sibling monitors in the same pass can
    ''' share one timestamp.
    ''' </summary>
    Public Overloads Sub MonitorSNMPLinux_CPU(ByVal snmpconf As PelbeVel.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Try


            ' Every path either assigns cpu1min or leaves the routine early, so the value used
            ' below always comes from a source call.
            Dim cpu1min As Long

            ' A missing NetworkAgentID selects direct SNMP polling. Any value, whatever it holds,
            ' selects the agent path.
            If IsNothing(Me.DeviceConfiguration.NetworkAgentID) Then
                'This is a SNMP monitoring device
                If Not IsNothing(snmpClient) Then
                    ' The load value is taken exactly as the getter returns it and is later shown
                    ' with a percent sign.
                    cpu1min = snmpClient.getSNMPWindowsCPU1Min(Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP.CommunityRead, Me.DeviceConfiguration.CredentialSNMP.CommunityWrite, Me.DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                    Me.DeviceConfiguration.LastCPUUsedVal = cpu1min
                    ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), cpu1min)

                Else
                    ' A zero row is still written for this StatTime, so the statistics series gets
                    ' a point even when no reading was possible.
                    ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), 0)

                    ' Status 0 with a reason text is saved straight away, and Exit Sub skips the
                    ' bucket, the threshold check and the final save.
                    snmpconf.Status = 0
                    snmpconf.StatusText = "SNMP Agent Not available"
                    snmpconf.LastTextValue = ""
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub

                End If

            Else
                'This is a agent monitoring Networkagend device
                If NetworkAgentService.NetworkAgentExist(Me.DeviceConfiguration.NetworkAgentID) Then
                    ' The agent path passes the whole credential object instead of the separate
                    ' community and version fields.
                    cpu1min = NetworkAgent_Linux.NetworkAgent_getSNMPLinux_CPU_Table(Me.DeviceConfiguration.NetworkAgentID, Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP)
                    Me.DeviceConfiguration.LastCPUUsedVal = cpu1min
                    ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), cpu1min)

                Else
                    'Network Agent is not running. Write Zero into the counters
                    ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), 0)

                    ' This mirrors the SNMP-unavailable branch and differs only in the status
                    ' text.
                    snmpconf.Status = 0
                    snmpconf.StatusText = "NetworkAgent Not available"
                    snmpconf.LastTextValue = ""
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub

                End If
            End If

            ' The bucket update has its own empty Catch, so a failure here cannot stop the status
            ' from being set to OK and saved.
            Try
                Dim TotalCPUDataBucket As PelbeVel.DataBucket
                ' DataBucketKeyExist returns the bucket already stored under the key, or Nothing.
                ' That makes this an update-or-insert keyed on "TOTALCPUUSAGE".
                TotalCPUDataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALCPUUSAGE")
                If Not (IsNothing(TotalCPUDataBucket)) Then
                    TotalCPUDataBucket.Val = cpu1min
                    TotalCPUDataBucket.DateTimeUTC = StatTime
                Else
                    ' A new bucket is only created on the first run for this configuration. Later
                    ' runs change Val and DateTimeUTC in place, so each key appears once in the
                    ' list.
                    TotalCPUDataBucket = New PelbeVel.DataBucket
                    TotalCPUDataBucket.Key = "TOTALCPUUSAGE"
                    TotalCPUDataBucket.Description = "Total CPU Usage in %"
                    TotalCPUDataBucket.MonType = PelbeVel.MonitorType.CPUPercent
                    TotalCPUDataBucket.Val = cpu1min
                    TotalCPUDataBucket.DateTimeUTC = StatTime
                    TotalCPUDataBucket.Legend = "%"
                    snmpconf.DataBuckets.Add(TotalCPUDataBucket)

                End If

            Catch ex As Exception

            End Try

            ' Status 1 with "OK" is set only after a successful read.
            snmpconf.Status = 1
            snmpconf.StatusText = "OK"
            snmpconf.LastValue = cpu1min
            ' For example, a cpu1min of 37 gives "Used 37%".
            snmpconf.LastTextValue = "Used " & cpu1min & "%"


            Dim EventLogCounter As Integer = 0

            ' Find returns an index into LogMessageEventCollection, and the check below treats any
            ' negative result as "no CPU event action configured", in which case no threshold
            ' check runs.
            EventLogCounter = LogMessageEventCollection.Find("CPUMONITOR")
            If EventLogCounter >= 0 Then
                Dim EventLogAction As New PelbeVel.mLogMessageEventAction
                EventLogAction = LogMessageEventCollection.Item(EventLogCounter)
                ' The threshold handler gets the raw CPU value and returns the configuration that
                ' is then saved. Its result replaces snmpconf before the save below.
                snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, cpu1min, Me.DeviceConfiguration, StatTime, EventLogAction)

            Else

            End If


            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)


        Catch ex As Exception
            ' On any unexpected exception the monitor is marked status 0, with the exception
            ' message as its status text, and is still saved.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPLinux_CPU ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        End Try
    End Sub

    ''' <summary>
    ''' Physical memory monitor: reads total and free, derives used and percentages, stores the last
    ''' used and free values on the device, writes a statistics row, updates five keyed buckets,
    ''' then sets status, text and threshold state and saves.
    ''' </summary>
    Public Overloads Sub MonitorSNMPLinux_Memory(ByVal snmpconf As PelbeVel.SNMPMonitorConfiguration, ByVal StatTime As Long)

        Try
            ' All counters start at zero, so the percentage guard below works even if a source
            ' returns nothing usable.
            Dim MemUsed As Long = 0
            Dim MemTotal As Long = 0
            Dim MemFree As Long = 0
            Dim MemUsedPrecent As Long = 0
            Dim MemFreePrecent As Long = 0

            If IsNothing(Me.DeviceConfiguration.NetworkAgentID) Then

                If Not IsNothing(snmpClient) Then
                    ' Only the read community and protocol version are sent for these reads.
                    MemTotal = snmpClient.getSNMPLinux_TotalMem(Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP.CommunityRead, Me.DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                    MemFree = snmpClient.getSNMPLinux_FreeMem(Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP.CommunityRead, Me.DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                    ' Used is derived, not read. For example, a total of 8,000,000 with 3,000,000
                    ' free gives 5,000,000 used.
                    MemUsed = MemTotal - MemFree
                Else
                    ' The zero row has used, free and the third value all set to 0.
                    ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), 0, 0, 0)
                    snmpconf.Status = 0
                    snmpconf.StatusText = "SNMP Agent Not available"
                    snmpconf.LastTextValue = ""
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub

                End If
            Else
                'This is a network agent Monitoring
                If NetworkAgentService.NetworkAgentExist(Me.DeviceConfiguration.NetworkAgentID) Then

                    ' The agent path reads total and free through NetworkAgent_Linux and derives
                    ' used the same way as the SNMP path.
                    MemTotal = NetworkAgent_Linux.NetworkAgent_getSNMPLinux_TotalMem(Me.DeviceConfiguration.NetworkAgentID, Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP)
                    MemFree = NetworkAgent_Linux.NetworkAgent_getSNMPLinux_FreeMem(Me.DeviceConfiguration.NetworkAgentID, Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP)
                    MemUsed = MemTotal - MemFree


                Else
                    'Network Agent is not running. Write Zero into the counters
                    ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), 0, 0, 0)
                    snmpconf.Status = 0
                    snmpconf.StatusText = "NetworkAgent Not available"
                    snmpconf.LastTextValue = ""
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub

                End If
            End If

            'Calulate Percent
            If MemUsed > 0 And MemTotal > 0 Then
                ' The Double result is converted implicitly to Long, which rounds half to even.
                ' For example, 5,000,000 of 8,000,000 gives 62.5, stored as 62.
                MemUsedPrecent = MemUsed / MemTotal * 100
                ' With the same numbers, 3,000,000 of 8,000,000 gives 37.5, stored as 38, so the
                ' two percentages still add up to 100 here.
                MemFreePrecent = MemFree / MemTotal * 100
            Else
                ' This branch avoids dividing by a zero total. It also runs when used is zero or
                ' negative, so a device with no used memory reports 0% free as well.
                MemUsedPrecent = 0
                MemFreePrecent = 0
            End If
            'End calulate percent calulate

            If MemTotal = 0 And MemUsed = 0 Then
                'This in the case something wrong is the SNMP call
                Me.DeviceConfiguration.LastmemFreeVal = 0
            Else
                'This in the case something wrong is the SNMP call
                If MemTotal < MemUsed Then
                    ' This fires when used exceeds total, which can only happen if free is
                    ' negative, so the stored free value is clamped to zero.
                    Me.DeviceConfiguration.LastmemFreeVal = 0
                Else
                    ' Here total minus used equals the MemFree reading, because used was derived
                    ' from those two values.
                    Me.DeviceConfiguration.LastmemFreeVal = MemTotal - MemUsed
                End If
            End If

            ' Only this monitor and the combined poll update the device's last memory values. The
            ' swap monitor below leaves them alone.
            Me.DeviceConfiguration.LastmemUsedVal = MemUsed
            'Skrevet til databasse
            ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), MemUsed, (MemTotal - MemUsed), 0)


            ' Each of the five buckets is updated in its own Try, so a failure on one still lets
            ' the others and the status save go ahead.
            Try
                Dim TotalMemoryDataBucket As PelbeVel.DataBucket
                TotalMemoryDataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZEMEMORY")
                If Not (IsNothing(TotalMemoryDataBucket)) Then
                    TotalMemoryDataBucket.Val = MemTotal
                    TotalMemoryDataBucket.DateTimeUTC = StatTime
                Else
                    TotalMemoryDataBucket = New PelbeVel.DataBucket
                    TotalMemoryDataBucket.Key = "TOTALSIZEMEMORY"
                    TotalMemoryDataBucket.Description = "Total Memory size in Bytes"
                    ' All five memory buckets share MonitorType.MemoryTotal. They are told apart
                    ' only by Key, Description and Legend.
                    TotalMemoryDataBucket.MonType = PelbeVel.MonitorType.MemoryTotal
                    TotalMemoryDataBucket.Val = MemTotal
                    TotalMemoryDataBucket.DateTimeUTC = StatTime
                    TotalMemoryDataBucket.Legend = "Bytes"
                    snmpconf.DataBuckets.Add(TotalMemoryDataBucket)

                End If
            Catch ex As Exception

            End Try


            Try
                Dim MemoryAvailableDataBucket As PelbeVel.DataBucket
                ' "FREEMEMORY" holds the raw free reading in bytes, not a value recomputed from
                ' used.
                MemoryAvailableDataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORY")
                If Not (IsNothing(MemoryAvailableDataBucket)) Then
                    MemoryAvailableDataBucket.Val = MemFree
                    MemoryAvailableDataBucket.DateTimeUTC = StatTime
                Else
                    MemoryAvailableDataBucket = New PelbeVel.DataBucket
                    MemoryAvailableDataBucket.Key = "FREEMEMORY"
                    MemoryAvailableDataBucket.Description = "Free Memory in Bytes"
                    MemoryAvailableDataBucket.MonType = PelbeVel.MonitorType.MemoryTotal
                    MemoryAvailableDataBucket.Val = MemFree
                    MemoryAvailableDataBucket.DateTimeUTC = StatTime
                    MemoryAvailableDataBucket.Legend = "Bytes"
                    snmpconf.DataBuckets.Add(MemoryAvailableDataBucket)
                End If

            Catch ex As Exception

            End Try

            Try
                Dim FreeMemoryPercentDataBucket As PelbeVel.DataBucket
                ' This bucket carries the rounded free percentage, which is 0 whenever the guard
                ' above chose the zero branch.
                FreeMemoryPercentDataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORYPERCENT")
                If Not (IsNothing(FreeMemoryPercentDataBucket)) Then
                    FreeMemoryPercentDataBucket.Val = MemFreePrecent
                    FreeMemoryPercentDataBucket.DateTimeUTC = StatTime
                Else
                    FreeMemoryPercentDataBucket = New PelbeVel.DataBucket
                    FreeMemoryPercentDataBucket.Key = "FREEMEMORYPERCENT"
                    FreeMemoryPercentDataBucket.Description = "Free Memory in Percent"
                    FreeMemoryPercentDataBucket.MonType = PelbeVel.MonitorType.MemoryTotal
                    FreeMemoryPercentDataBucket.Val = MemFreePrecent
                    FreeMemoryPercentDataBucket.DateTimeUTC = StatTime
                    FreeMemoryPercentDataBucket.Legend = "%"
                    snmpconf.DataBuckets.Add(FreeMemoryPercentDataBucket)
                End If

            Catch ex As Exception

            End Try

            Try
                Dim MemoryUsedDataBucket As PelbeVel.DataBucket
                ' "USEDMEMORY" holds the derived used bytes, so it can be negative if the source
                ' reported more free than total.
                MemoryUsedDataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORY")
                If Not (IsNothing(MemoryUsedDataBucket)) Then
                    MemoryUsedDataBucket.Val = MemUsed
                    MemoryUsedDataBucket.DateTimeUTC = StatTime
                Else
                    MemoryUsedDataBucket = New PelbeVel.DataBucket
                    MemoryUsedDataBucket.Key = "USEDMEMORY"
                    MemoryUsedDataBucket.Description = "Used Memory in Bytes"
                    MemoryUsedDataBucket.MonType = PelbeVel.MonitorType.MemoryTotal
                    MemoryUsedDataBucket.Val = MemUsed
                    MemoryUsedDataBucket.DateTimeUTC = StatTime
                    MemoryUsedDataBucket.Legend = "Bytes"
                    snmpconf.DataBuckets.Add(MemoryUsedDataBucket)
                End If

            Catch ex As Exception

            End Try

            Try
                Dim UsedMemoryPercentDataBucket As PelbeVel.DataBucket
                ' This bucket carries the rounded used percentage, the same number that appears in
                ' the status text.
                UsedMemoryPercentDataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORYPERCENT")
                If Not (IsNothing(UsedMemoryPercentDataBucket)) Then
                    UsedMemoryPercentDataBucket.Val = MemUsedPrecent
                    UsedMemoryPercentDataBucket.DateTimeUTC = StatTime
                Else
                    UsedMemoryPercentDataBucket = New PelbeVel.DataBucket
                    UsedMemoryPercentDataBucket.Key = "USEDMEMORYPERCENT"
                    UsedMemoryPercentDataBucket.Description = "Used Memory in Percent"
                    UsedMemoryPercentDataBucket.MonType = PelbeVel.MonitorType.MemoryTotal
                    UsedMemoryPercentDataBucket.Val = MemUsedPrecent
                    UsedMemoryPercentDataBucket.DateTimeUTC = StatTime
                    UsedMemoryPercentDataBucket.Legend = "%"
                    snmpconf.DataBuckets.Add(UsedMemoryPercentDataBucket)
                End If

            Catch ex As Exception

            End Try

            snmpconf.Status = 1
            snmpconf.StatusText = "OK"
            ' LastValue is first set to used bytes and is replaced by the used percentage inside
            ' the Try below. If formatting throws, it keeps the byte count.
            snmpconf.LastValue = MemUsed
            Try
                ' The unit is chosen from free memory, which the text shows. For example, free
                ' 2,147,483,648 bytes is 2048 MB, which is above 999, so it is shown as
                ' "2.00 GB". The "0.00" format uses the current culture's decimal separator.
                If MemFree / 1024 / 1024 > 999 Then
                    ' The free amount is divided by 1024 three times for GB, while the total is
                    ' formatted by CalcBytesShortSizeDescr.
                    snmpconf.LastTextValue = "Used " & MemUsedPrecent & "%" & " - Free " & ((MemFree / 1024 / 1024) / 1024).ToString("0.00") & " GB of " & PelbeVel.mdSyslogFunctions.CalcBytesShortSizeDescr(MemTotal)
                    snmpconf.LastValue = MemUsedPrecent
                Else
                    ' For example, 536,870,912 bytes free is 512 MB, which is not above 999, so
                    ' the text shows "512.00 MB".
                    snmpconf.LastTextValue = "Used " & MemUsedPrecent & "%" & " - Free " & ((MemFree / 1024 / 1024)).ToString("0.00") & " MB of " & PelbeVel.mdSyslogFunctions.CalcBytesShortSizeDescr(MemTotal)
                    snmpconf.LastValue = MemUsedPrecent
                End If

            Catch ex As Exception
                ' A formatting failure is logged with the device address, and the routine carries
                ' on to the threshold check and save.
                RaiseEvent WriteToErrorLog("SNMPStatistics - Memory - calculate percentused and MB/GB " & Me.IPAddress & " ", ex.Message)
            End Try


            Dim EventLogCounter As Integer = 0

            ' The memory threshold action is looked up under its own key, separate from the CPU
            ' monitor's key.
            EventLogCounter = LogMessageEventCollection.Find("MEMORYMONITOR")
            If EventLogCounter >= 0 Then
                Dim EventLogAction As New PelbeVel.mLogMessageEventAction
                EventLogAction = LogMessageEventCollection.Item(EventLogCounter)
                ' The threshold is checked against free bytes, not against the used percentage
                ' shown in LastValue.
                snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, MemFree, Me.DeviceConfiguration, StatTime, EventLogAction)

            Else

            End If


            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Catch ex As Exception
            ' This log entry uses the routine name as its first argument and includes
            ' snmpconf.Device in the message, unlike the CPU monitor's entry.
            RaiseEvent WriteToErrorLog("MonitorSNMPLinux_Memory", "Error in MonitorSNMPLinux_Memory : Device : " & snmpconf.Device & " : " & ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        End Try
    End Sub

    ''' <summary>
    ''' Swap monitor: follows the memory monitor step by step, but uses the swap getters, the
    ''' virtual-memory statistics table and "VIRTUAL" bucket keys, and leaves the device's last
    ''' memory values unchanged.
    ''' </summary>
    Public Overloads Sub MonitorSNMPLinux_Swap(ByVal snmpconf As PelbeVel.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Try

            Dim MemUsed As Long = 0
            Dim MemTotal As Long = 0
            Dim MemFree As Long = 0
            Dim MemUsedPrecent As Long = 0
            Dim MemFreePrecent As Long = 0


            If IsNothing(Me.DeviceConfiguration.NetworkAgentID) Then

                If Not IsNothing(snmpClient) Then
                    ' Swap total and free come from the Linux swap getters, and used is derived as
                    ' total minus free, just as for physical memory.
                    MemTotal = snmpClient.getSNMPLinux_TotalSwap(Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP.CommunityRead, Me.DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                    MemFree = snmpClient.getSNMPLinux_FreeSwap(Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP.CommunityRead, Me.DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                    MemUsed = MemTotal - MemFree
                Else
                    ' Missing sources write a zero row to the virtual-memory statistics rather
                    ' than the memory statistics.
                    ServerDBlog.WriteDataDeviceVirtualMemUsageStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), 0, 0, 0)
                    snmpconf.Status = 0
                    snmpconf.StatusText = "SNMP Agent Not available"
                    snmpconf.LastTextValue = ""
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub

                End If
            Else
                'This is a network agent Monitoring
                If NetworkAgentService.NetworkAgentExist(Me.DeviceConfiguration.NetworkAgentID) Then

                    ' The agent path calls the swap counterparts of the agent memory getters with
                    ' the same arguments.
                    MemTotal = NetworkAgent_Linux.NetworkAgent_getSNMPLinux_TotalSwap(Me.DeviceConfiguration.NetworkAgentID, Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP)
                    MemFree = NetworkAgent_Linux.NetworkAgent_getSNMPLinux_FreeSwap(Me.DeviceConfiguration.NetworkAgentID, Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP)
                    MemUsed = MemTotal - MemFree


                Else
                    'Network Agent is not running. Write Zero into the counters
                    ServerDBlog.WriteDataDeviceVirtualMemUsageStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), 0, 0, 0)
                    snmpconf.Status = 0
                    snmpconf.StatusText = "NetworkAgent Not available"
                    snmpconf.LastTextValue = ""
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub

                End If
            End If
            'Calulate Percent
            If MemUsed > 0 And MemTotal > 0 Then
                ' For example, 1,000,000 used of 4,000,000 total gives 25. A host with no swap has
                ' a total of 0, so both percentages fall to the zero branch.
                MemUsedPrecent = MemUsed / MemTotal * 100
                MemFreePrecent = MemFree / MemTotal * 100
            Else
                MemUsedPrecent = 0
                MemFreePrecent = 0
            End If
            'End calulate percent calulate

            ServerDBlog.WriteDataDeviceVirtualMemUsageStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), MemUsed, MemTotal - MemUsed, 0)

            ' The five swap buckets use the same update-or-insert pattern as the memory buckets,
            ' each guarded by its own Try.
            Try
                Dim TotalVirtualMemoryDataBucket As PelbeVel.DataBucket
                TotalVirtualMemoryDataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZEVIRTUALMEMORY")
                If Not (IsNothing(TotalVirtualMemoryDataBucket)) Then
                    TotalVirtualMemoryDataBucket.Val = MemTotal
                    TotalVirtualMemoryDataBucket.DateTimeUTC = StatTime
                Else
                    TotalVirtualMemoryDataBucket = New PelbeVel.DataBucket
                    TotalVirtualMemoryDataBucket.Key = "TOTALSIZEVIRTUALMEMORY"
                    TotalVirtualMemoryDataBucket.Description = "Total Swap Memory size in Bytes"
                    ' All swap buckets share MonitorType.VirtualMemoryTotal and are told apart by
                    ' Key and Legend.
                    TotalVirtualMemoryDataBucket.MonType = PelbeVel.MonitorType.VirtualMemoryTotal
                    TotalVirtualMemoryDataBucket.Val = MemTotal
                    TotalVirtualMemoryDataBucket.DateTimeUTC = StatTime
                    TotalVirtualMemoryDataBucket.Legend = "Bytes"
                    snmpconf.DataBuckets.Add(TotalVirtualMemoryDataBucket)

                End If
            Catch ex As Exception

            End Try


            Try
                Dim VirtualMemoryAvailableDataBucket As PelbeVel.DataBucket
                VirtualMemoryAvailableDataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREEVIRTUALMEMORY")
                If Not (IsNothing(VirtualMemoryAvailableDataBucket)) Then
                    VirtualMemoryAvailableDataBucket.Val = MemFree
                    VirtualMemoryAvailableDataBucket.DateTimeUTC = StatTime
                Else
                    VirtualMemoryAvailableDataBucket = New PelbeVel.DataBucket
                    VirtualMemoryAvailableDataBucket.Key = "FREEVIRTUALMEMORY"
                    VirtualMemoryAvailableDataBucket.Description = "Free Swap Memory in Bytes"
                    VirtualMemoryAvailableDataBucket.MonType = PelbeVel.MonitorType.VirtualMemoryTotal
                    VirtualMemoryAvailableDataBucket.Val = MemFree
                    VirtualMemoryAvailableDataBucket.DateTimeUTC = StatTime
                    VirtualMemoryAvailableDataBucket.Legend = "Bytes"
                    snmpconf.DataBuckets.Add(VirtualMemoryAvailableDataBucket)
                End If

            Catch ex As Exception

            End Try

            Try
                Dim FreeVirtualMemoryPercentDataBucket As PelbeVel.DataBucket
                FreeVirtualMemoryPercentDataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREEVIRTUALMEMORYPERCENT")
                If Not (IsNothing(FreeVirtualMemoryPercentDataBucket)) Then
                    FreeVirtualMemoryPercentDataBucket.Val = MemFreePrecent
                    FreeVirtualMemoryPercentDataBucket.DateTimeUTC = StatTime
                Else
                    FreeVirtualMemoryPercentDataBucket = New PelbeVel.DataBucket
                    FreeVirtualMemoryPercentDataBucket.Key = "FREEVIRTUALMEMORYPERCENT"
                    FreeVirtualMemoryPercentDataBucket.Description = "Free Swap Memory in Percent"
                    FreeVirtualMemoryPercentDataBucket.MonType = PelbeVel.MonitorType.VirtualMemoryTotal
                    FreeVirtualMemoryPercentDataBucket.Val = MemFreePrecent
                    FreeVirtualMemoryPercentDataBucket.DateTimeUTC = StatTime
                    FreeVirtualMemoryPercentDataBucket.Legend = "%"
                    snmpconf.DataBuckets.Add(FreeVirtualMemoryPercentDataBucket)
                End If

            Catch ex As Exception

            End Try

            Try
                Dim VirtualMemoryUsedDataBucket As PelbeVel.DataBucket
                VirtualMemoryUsedDataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDVIRTUALMEMORY")
                If Not (IsNothing(VirtualMemoryUsedDataBucket)) Then
                    VirtualMemoryUsedDataBucket.Val = MemUsed
                    VirtualMemoryUsedDataBucket.DateTimeUTC = StatTime
                Else
                    VirtualMemoryUsedDataBucket = New PelbeVel.DataBucket
                    VirtualMemoryUsedDataBucket.Key = "USEDVIRTUALMEMORY"
                    VirtualMemoryUsedDataBucket.Description = "Used Swap Memory in Bytes"
                    VirtualMemoryUsedDataBucket.MonType = PelbeVel.MonitorType.VirtualMemoryTotal
                    VirtualMemoryUsedDataBucket.Val = MemUsed
                    VirtualMemoryUsedDataBucket.DateTimeUTC = StatTime
                    VirtualMemoryUsedDataBucket.Legend = "Bytes"
                    snmpconf.DataBuckets.Add(VirtualMemoryUsedDataBucket)
                End If

            Catch ex As Exception

            End Try

            Try
                Dim UsedVirtualMemoryPercentDataBucket As PelbeVel.DataBucket
                UsedVirtualMemoryPercentDataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDVIRTUALMEMORYPERCENT")
                If Not (IsNothing(UsedVirtualMemoryPercentDataBucket)) Then
                    UsedVirtualMemoryPercentDataBucket.Val = MemUsedPrecent
                    UsedVirtualMemoryPercentDataBucket.DateTimeUTC = StatTime
                Else
                    UsedVirtualMemoryPercentDataBucket = New PelbeVel.DataBucket
                    UsedVirtualMemoryPercentDataBucket.Key = "USEDVIRTUALMEMORYPERCENT"
                    UsedVirtualMemoryPercentDataBucket.Description = "Used Swap Memory in Percent"
                    UsedVirtualMemoryPercentDataBucket.MonType = PelbeVel.MonitorType.VirtualMemoryTotal
                    UsedVirtualMemoryPercentDataBucket.Val = MemUsedPrecent
                    UsedVirtualMemoryPercentDataBucket.DateTimeUTC = StatTime
                    UsedVirtualMemoryPercentDataBucket.Legend = "%"

                    snmpconf.DataBuckets.Add(UsedVirtualMemoryPercentDataBucket)
                End If

            Catch ex As Exception

            End Try

            snmpconf.Status = 1
            snmpconf.StatusText = "OK"
            ' As in the memory monitor, LastValue holds used bytes only until the text is built,
            ' and then becomes the used percentage.
            snmpconf.LastValue = MemUsed

            Try
                ' Unlike the memory monitor, both free and total go through
                ' CalcBytesShortSizeDescr, so there is no MB/GB threshold here.
                snmpconf.LastTextValue = "Used " & MemUsedPrecent & "%" & " - Free " & PelbeVel.mdSyslogFunctions.CalcBytesShortSizeDescr(MemFree) & " of " & PelbeVel.mdSyslogFunctions.CalcBytesShortSizeDescr(MemTotal)
                snmpconf.LastValue = MemUsedPrecent
            Catch ex As Exception
                RaiseEvent WriteToErrorLog("SNMPStatistics - Swap Memory - calculate percentused and MB/GB " & Me.IPAddress & " ", ex.Message)
            End Try


            Dim EventLogCounter As Integer = 0
            ' The swap threshold action is looked up under its own key. When it is found, the
            ' check gets the free swap bytes.
            EventLogCounter = LogMessageEventCollection.Find("VIRTUALMEMORYMONITOR")
            If EventLogCounter >= 0 Then
                Dim EventLogAction As New PelbeVel.mLogMessageEventAction
                EventLogAction = LogMessageEventCollection.Item(EventLogCounter)
                snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, MemFree, Me.DeviceConfiguration, StatTime, EventLogAction)

            Else

            End If

            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception
            ' A failure anywhere outside the inner Try blocks is logged with the device and saved
            ' as status 0, with the exception message as its text.
            RaiseEvent WriteToErrorLog("MonitorSNMPLinux_Swap", "Error in MonitorSNMPLinux_Swap : Device : " & snmpconf.Device & " : " & ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        End Try
    End Sub

End Class
