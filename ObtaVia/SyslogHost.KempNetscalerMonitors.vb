' Polls CPU and memory readings over SNMP from Kemp and Netscaler devices and turns each reading
' into statistics rows, monitor data buckets and a saved monitor status. All four methods follow
' the same path: fetch through snmpClient directly or through the network agent named in
' DeviceConfiguration, cache the reading in DeviceConfiguration, write a statistics row keyed by
' INET_ATON(IPAddress), upsert the buckets, set the status, run checkSystemMonitorThreshold when a
' matching event action exists, then save with ServerDBlog.SNMP_UpdateMonitorStatus. They share
' the class state snmpClient, DeviceConfiguration, IPAddress, LogMessageEventCollection and
' ServerDBlog, and change the passed snmpconf in place.
Imports System.ServiceModel
Imports System.Threading
Imports FGServerCommGeneral
Imports FGLogging
Imports FGDBLogging
Imports SNMPStatistics.Operations
Imports Microsoft.VisualBasic.DateAndTime
Imports PelbeVel.mdSyslogFunctions
Imports PelbeVel.ServerFunctions
Imports FGServerComm.nswcf
Imports FGServerComm.FGServerComm
Imports xDelegates
Imports xDB
Imports FGReport.ReportGeneration
Imports FGSchedule.Schedule
Imports FGReport
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Mail
Imports FGAlerter.Alert
Imports NSMSTeams.TeamsClass


Partial Public Class SyslogHost


    ''' <summary>
    ''' Takes one CPU percentage reading for the Kemp device. StatTime is the timestamp written to
    ''' the statistics row and the bucket. Every path, including the error path, ends by saving
    ''' snmpconf through SNMP_UpdateMonitorStatus.
    ''' </summary>
    Public Sub MonitorSNMP_Kemp_CPU(ByVal snmpconf As PelbeVel.SNMPMonitorConfiguration, ByVal StatTime As Long)
        ' Stays 0 unless a reply with Status True arrives; CInt converts the reply value, and a
        ' value CInt cannot convert throws into the outer Catch.
        Dim TotalCPU As Long

        Dim SNMPRetrieved As PelbeVel.SNMP_Data
        Dim NetworkAgentID As String = ""

        Try
            ' A non-empty agent ID sends the query through that remote network agent instead of
            ' polling from this server, but snmpClient must still be set for either route to run.
            NetworkAgentID = DeviceConfiguration.NetworkAgentID

            ' With no client, neither route is tried; the Else branch writes a zero row, reports
            ' the agent unavailable and returns early.
            If IsNothing(snmpClient) = False Then

                If String.IsNullOrEmpty(NetworkAgentID) = True Then
                    ' Local route: this server queries the device itself with the configured SNMP
                    ' credential.
                    SNMPRetrieved = snmpClient.getSNMPKemp_CPU(IPAddress, DeviceConfiguration.CredentialSNMP)
                    If IsNothing(SNMPRetrieved) = False Then
                        If SNMPRetrieved.Status = True Then
                            TotalCPU = CInt(SNMPRetrieved.Value)
                        Else
                            TotalCPU = 0
                        End If
                    Else
                        TotalCPU = 0
                    End If
                    ' A failed or empty reply is stored as 0%, and the monitor below still reports
                    ' OK; only a missing snmpClient reports the agent as not available.
                    DeviceConfiguration.LastCPUUsedVal = TotalCPU

                Else
                    ' The agent route calls NetworkAgent_getSNMPKemp_CPU_5Min, a different method
                    ' from the local route, but its reply is handled the same way.
                    SNMPRetrieved = NetworkAgent_Kemp.NetworkAgent_getSNMPKemp_CPU_5Min(NetworkAgentID, IPAddress, DeviceConfiguration.CredentialSNMP)

                    If IsNothing(SNMPRetrieved) = False Then
                        If SNMPRetrieved.Status = True Then
                            TotalCPU = CInt(SNMPRetrieved.Value)
                        Else
                            TotalCPU = 0
                        End If
                    Else
                        TotalCPU = 0
                    End If
                    DeviceConfiguration.LastCPUUsedVal = TotalCPU

                End If

                ' Written on both routes, so a failed read still leaves a 0 row at StatTime
                ' instead of a gap in the series.
                ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(IPAddress), TotalCPU)

                'Lets add statistics to CPU - create the DB table accordingly
                Try
                    ' Each bucket update sits in its own Try with an empty Catch, so a bucket
                    ' failure cannot stop the status lines and the save that follow.
                    Dim FindDB As PelbeVel.DataBucket
                    ' Upsert by key: an existing TOTALCPUUSAGE bucket is updated in place, and a
                    ' new one is added only when the lookup finds none, which keeps one entry per
                    ' key across polls.
                    FindDB = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALCPUUSAGE")


                    If IsNothing(FindDB) = False Then
                        FindDB.Val = TotalCPU
                        FindDB.DateTimeUTC = StatTime
                    Else
                        Dim SNMPDB As New PelbeVel.DataBucket
                        SNMPDB.Key = "TOTALCPUUSAGE"
                        SNMPDB.Description = "Total CPU Usage in %"
                        SNMPDB.MonType = PelbeVel.MonitorType.PercentageTotalType
                        SNMPDB.Val = TotalCPU
                        SNMPDB.DateTimeUTC = StatTime
                        SNMPDB.Legend = "%"
                        snmpconf.DataBuckets.Add(SNMPDB)
                    End If

                Catch ex As Exception

                End Try

                ' Status is set to OK before the threshold check, which may change snmpconf again
                ' before it is saved.
                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                snmpconf.LastValue = TotalCPU
                snmpconf.LastTextValue = "Used " & TotalCPU & "%"
            Else
                ' Keeps a point in the CPU series at StatTime even though nothing was polled.
                ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(IPAddress), 0)

                snmpconf.Status = 0
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                ' Saved and returned here, so no threshold check runs when there is no client.
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Return
            End If

            Dim locLogMessageEventAction As PelbeVel.mLogMessageEventAction
            Dim foundIndexAt As Integer = 0

            'Use new thresholdhandling :

            foundIndexAt = LogMessageEventCollection.Find("CPUMONITOR")
            ' Find gives a negative index when no CPUMONITOR event action is configured; then the
            ' OK status set above is saved unchanged.
            If foundIndexAt >= 0 Then

                locLogMessageEventAction = New PelbeVel.mLogMessageEventAction
                'check status for threshold
                locLogMessageEventAction = LogMessageEventCollection(foundIndexAt)


                ' The returned configuration replaces the local snmpconf reference, so whatever
                ' the threshold check sets is what the next line saves.
                snmpconf = checkSystemMonitorThreshold(snmpconf, TotalCPU, DeviceConfiguration, StatTime, locLogMessageEventAction)
            Else

            End If


            ' The one save point on the success path; it has to stay after the threshold check or
            ' its result would not be stored.
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorSNMP_Kemp_CPU ", ex.Message)

            ' LastValue keeps whatever the previous poll left there; only Status, StatusText and
            ' LastTextValue are reset on error.
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub


    ''' <summary>
    ''' Reads total, used and free memory bytes from the Kemp device, derives two percentages,
    ''' stores five buckets and reports used percent and free size as text. Example: total
    ''' 8589934592, used 6442450944 and free 2147483648 give 75 and 25 for the two percentages and
    ''' the text "Used 75% - Free 2.00 GB of " followed by the short form of the total.
    ''' </summary>
    Public Sub MonitorSNMP_Kemp_Memory(ByVal snmpconf As PelbeVel.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Dim usedMem As Long = 0
        Dim totalMem As Long = 0
        Dim freeMem As Long = 0
        ' freeMemPercent is assigned usedMem / totalMem * 100 and usedMemPercent is assigned
        ' freeMem / totalMem * 100. The text, LastValue and the USEDMEMORYPERCENT bucket take
        ' freeMemPercent; the FREEMEMORYPERCENT bucket takes usedMemPercent.
        Dim freeMemPercent As Long = 0
        Dim usedMemPercent As Long = 0

        Dim NetworkAgentID As String = ""
        Dim SNMPRetrieved As PelbeVel.SNMP_Data

        Try
            NetworkAgentID = DeviceConfiguration.NetworkAgentID
            ' Without a client the Else branch further down writes an all-zero memory row and
            ' reports the agent unavailable.
            If IsNothing(snmpClient) = False Then


                ' An empty or missing NetworkAgentID polls from this server; any other value goes
                ' through that network agent.
                If String.IsNullOrEmpty(NetworkAgentID) = True Then
                    SNMPRetrieved = snmpClient.getSNMPKemp_Memory(IPAddress, DeviceConfiguration.CredentialSNMP)
                Else
                    SNMPRetrieved = NetworkAgent_Kemp.NetworkAgent_getSNMPKempMemory(NetworkAgentID, IPAddress, DeviceConfiguration.CredentialSNMP)
                End If
                ' If the reply is missing or Status is False, all five figures stay 0 and the
                ' method still writes a row, fills the buckets with zeros and reports OK.
                If IsNothing(SNMPRetrieved) = False Then
                    If SNMPRetrieved.Status = True Then
                        ' Values are read by position: 0 is total, 1 is used and 2 is free bytes.
                        ' A zero total turns the division into NaN or infinity, and the CLng
                        ' conversion then throws into the outer Catch.
                        totalMem = SNMPRetrieved.Value(0)
                        usedMem = SNMPRetrieved.Value(1)
                        freeMem = SNMPRetrieved.Value(2)
                        ''Lets calculate percent free and used memory :
                        freeMemPercent = CLng(usedMem / totalMem * 100)
                        ' CLng rounds to the nearest whole number, and halves go to the even one.
                        ' In the example total 8589934592 with free 2147483648 gives 25.
                        usedMemPercent = CLng(freeMem / totalMem * 100)
                    End If
                End If

                ' Three cases: both zero after a failed read gives 0; used above total, e.g. total
                ' 4000 and used 5000, gives 0 rather than a negative value; otherwise total minus
                ' used.
                If totalMem = 0 And usedMem = 0 Then
                    DeviceConfiguration.LastmemFreeVal = 0

                ElseIf (totalMem < usedMem) Then
                    DeviceConfiguration.LastmemFreeVal = 0
                Else
                    ' Derived from total minus used, not from the free figure the device reported;
                    ' total 8000 and used 6000 give 2000.
                    DeviceConfiguration.LastmemFreeVal = totalMem - usedMem

                End If
                ' Cached on DeviceConfiguration alongside LastmemFreeVal for use outside this
                ' method.
                DeviceConfiguration.LastmemUsedVal = usedMem

                ' The free column here is totalMem - usedMem without the clamp applied above, and
                ' the last argument is a literal 0.
                ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(IPAddress), usedMem, totalMem - usedMem, 0)


                Try
                    Dim FindDB As PelbeVel.DataBucket
                    ' Same upsert-by-key pattern as the CPU bucket, here for the total size in
                    ' bytes.
                    FindDB = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZEMEMORY")


                    If IsNothing(FindDB) = False Then
                        FindDB.Val = totalMem
                        FindDB.DateTimeUTC = StatTime
                    Else
                        Dim SNMPDB As New PelbeVel.DataBucket
                        SNMPDB.Key = "TOTALSIZEMEMORY"
                        SNMPDB.Description = "Total Memory size in Bytes"
                        SNMPDB.MonType = PelbeVel.MonitorType.BytesTotalType
                        SNMPDB.Val = totalMem
                        SNMPDB.DateTimeUTC = StatTime
                        SNMPDB.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(SNMPDB)
                    End If

                Catch ex As Exception

                End Try

                Try
                    Dim FindDB As PelbeVel.DataBucket
                    ' FREEMEMORY holds the free byte count exactly as the device reported it, not
                    ' the derived total minus used.
                    FindDB = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORY")


                    If IsNothing(FindDB) = False Then
                        FindDB.Val = freeMem
                        FindDB.DateTimeUTC = StatTime
                    Else
                        Dim SNMPDB As New PelbeVel.DataBucket
                        SNMPDB.Key = "FREEMEMORY"
                        SNMPDB.Description = "Free Memory in Bytes"
                        SNMPDB.MonType = PelbeVel.MonitorType.BytesTotalType
                        SNMPDB.Val = freeMem
                        SNMPDB.DateTimeUTC = StatTime
                        SNMPDB.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(SNMPDB)
                    End If

                Catch ex As Exception

                End Try
                Try
                    Dim FindDB As PelbeVel.DataBucket
                    ' This bucket takes usedMemPercent, the freeMem / totalMem share (25 in the
                    ' example); its MonType is BytesTotalType while its legend is %.
                    FindDB = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORYPERCENT")


                    If IsNothing(FindDB) = False Then
                        FindDB.Val = usedMemPercent
                        FindDB.DateTimeUTC = StatTime
                    Else
                        Dim SNMPDB As New PelbeVel.DataBucket
                        SNMPDB.Key = "FREEMEMORYPERCENT"
                        SNMPDB.Description = "Free Memory in Percent"
                        SNMPDB.MonType = PelbeVel.MonitorType.BytesTotalType
                        SNMPDB.Val = usedMemPercent
                        SNMPDB.DateTimeUTC = StatTime
                        SNMPDB.Legend = "%"
                        snmpconf.DataBuckets.Add(SNMPDB)
                    End If

                Catch ex As Exception

                End Try
                Try
                    Dim FindDB As PelbeVel.DataBucket
                    ' USEDMEMORY holds the used byte count from position 1 of the reply.
                    FindDB = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORY")


                    If IsNothing(FindDB) = False Then
                        FindDB.Val = usedMem
                        FindDB.DateTimeUTC = StatTime
                    Else
                        Dim SNMPDB As New PelbeVel.DataBucket
                        SNMPDB.Key = "USEDMEMORY"
                        SNMPDB.Description = "Used Memory in Bytes"
                        SNMPDB.MonType = PelbeVel.MonitorType.BytesTotalType
                        SNMPDB.Val = usedMem
                        SNMPDB.DateTimeUTC = StatTime
                        SNMPDB.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(SNMPDB)
                    End If

                Catch ex As Exception

                End Try
                Try
                    Dim FindDB As PelbeVel.DataBucket
                    ' This bucket takes freeMemPercent, the usedMem / totalMem share (75 in the
                    ' example).
                    FindDB = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORYPERCENT")


                    If IsNothing(FindDB) = False Then
                        FindDB.Val = freeMemPercent
                        FindDB.DateTimeUTC = StatTime
                    Else
                        Dim SNMPDB As New PelbeVel.DataBucket
                        SNMPDB.Key = "USEDMEMORYPERCENT"
                        SNMPDB.Description = "Used Memory in Percent"
                        SNMPDB.MonType = PelbeVel.MonitorType.BytesTotalType
                        SNMPDB.Val = freeMemPercent
                        SNMPDB.DateTimeUTC = StatTime
                        SNMPDB.Legend = "%"
                        snmpconf.DataBuckets.Add(SNMPDB)
                    End If

                Catch ex As Exception

                End Try


                ' LastValue gets used bytes here, but the formatting block below replaces it with
                ' the percentage unless that block throws.
                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                snmpconf.LastValue = usedMem
            Else
                ' Writes zeros for used, free and the last column so the series keeps a point at
                ' StatTime.
                ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(IPAddress), 0, 0, 0)

                snmpconf.Status = 0
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Return
            End If
            ' Formatting runs in its own Try, so a failure here only logs. LastValue then keeps
            ' used bytes, LastTextValue keeps its earlier text, and the threshold check and save
            ' still run.
            Try
                Dim freeMemMB As Double
                Dim freeGB As Double
                ' The unit is picked by free memory, the figure shown: above 999 MiB free, it is
                ' shown in GiB. Example: free 2147483648 bytes gives "Free 2.00 GB".
                If freeMem / 1024 / 1024 > 999 Then
                    freeGB = freeMem / 1024 / 1024 / 1024
                    ' Free memory is printed with two decimals, and the total comes from
                    ' CalcBytesShortSizeDescr.
                    snmpconf.LastTextValue = "Used " & freeMemPercent & "% - Free " & freeGB.ToString("0.00") & " GB of " & CalcBytesShortSizeDescr(totalMem)
                    snmpconf.LastValue = freeMemPercent
                Else
                    ' MiB branch: free 104857600 bytes gives "Free 100.00 MB".
                    freeMemMB = freeMem / 1024 / 1024
                    snmpconf.LastTextValue = "Used " & freeMemPercent & "% - Free " & freeMemMB.ToString("0.00") & " MB of " & CalcBytesShortSizeDescr(totalMem)
                    snmpconf.LastValue = freeMemPercent
                End If

            Catch ex As Exception
                RaiseEvent WriteToErrorLog("SNMPStatistics - MonitorSNMP_HP_Procurve_Memory - calculate percentused and MB/GB " & IPAddress & " ", ex.Message)
            End Try

            Dim locLogMessageEventAction As PelbeVel.mLogMessageEventAction
            Dim foundIndexAt As Integer = 0

            'Used for monitor content - etc. system load/cpu /memory etc.


            foundIndexAt = LogMessageEventCollection.Find("MEMORYMONITOR")

            ' A negative index means no MEMORYMONITOR event action exists, and the status set
            ' above is saved without a threshold check.
            If foundIndexAt >= 0 Then

                locLogMessageEventAction = New PelbeVel.mLogMessageEventAction
                'check status for threshold
                locLogMessageEventAction = LogMessageEventCollection(foundIndexAt)


                ' The value checked is free memory in bytes, while the CPU methods pass a
                ' percentage.
                snmpconf = checkSystemMonitorThreshold(snmpconf, freeMem, DeviceConfiguration, StatTime, locLogMessageEventAction)
            Else

            End If


            ' Saves after the threshold check so its changes are stored.
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception
            RaiseEvent WriteToErrorLog("MonitorSNMP_Kemp_Memory", "Error in MonitorSNMP_Kemp_Memory : Device : " & snmpconf.Device & " : " & ex.Message)
            ' As in the CPU methods, LastValue is left from before the error.
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try

    End Sub



    ''' <summary>
    ''' Same flow as the Kemp CPU poll, with Netscaler calls on both routes; a failed or empty reply
    ''' is likewise stored as 0% and still reported OK.
    ''' </summary>
    Public Sub MonitorSNMP_Netscaler_CPU(ByVal snmpconf As PelbeVel.SNMPMonitorConfiguration, ByVal StatTime As Long)
        ' Stays 0 unless a reply with Status True arrives; a value CInt cannot convert throws into
        ' the outer Catch.
        Dim TotalCPU As Long

        Dim SNMPRetrieved As PelbeVel.SNMP_Data
        Dim NetworkAgentID As String = ""

        Try
            ' A non-empty agent ID routes the query through that network agent; snmpClient must
            ' still be set for either route.
            NetworkAgentID = DeviceConfiguration.NetworkAgentID

            If IsNothing(snmpClient) = False Then

                If String.IsNullOrEmpty(NetworkAgentID) = True Then
                    ' Local route, queried from this server with the configured SNMP credential.
                    SNMPRetrieved = snmpClient.getSNMPNetscaler_CPU(IPAddress, DeviceConfiguration.CredentialSNMP)
                    If IsNothing(SNMPRetrieved) = False Then
                        If SNMPRetrieved.Status = True Then
                            TotalCPU = CInt(SNMPRetrieved.Value)
                        Else
                            TotalCPU = 0
                        End If
                    Else
                        TotalCPU = 0
                    End If
                    DeviceConfiguration.LastCPUUsedVal = TotalCPU

                Else
                    ' Agent route through the named network agent; the method name is used as it
                    ' stands.
                    SNMPRetrieved = NetworkAgent_Netscaler.NetworkAgent_getSNNPNetscaler_CPU(NetworkAgentID, IPAddress, DeviceConfiguration.CredentialSNMP)

                    If IsNothing(SNMPRetrieved) = False Then
                        If SNMPRetrieved.Status = True Then
                            TotalCPU = CInt(SNMPRetrieved.Value)
                        Else
                            TotalCPU = 0
                        End If
                    Else
                        TotalCPU = 0
                    End If
                    ' Cached on DeviceConfiguration on both routes, including the 0 from a failed
                    ' read.
                    DeviceConfiguration.LastCPUUsedVal = TotalCPU

                End If

                ' Written on both routes, so a failed read still yields a 0 row at StatTime.
                ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(IPAddress), TotalCPU)

                'Lets add statistics to CPU - create the DB table accordingly
                Try
                    ' Empty Catch keeps a bucket failure from blocking the status update and the
                    ' save below.
                    Dim FindDB As PelbeVel.DataBucket
                    ' Updates TOTALCPUUSAGE in place when it exists, otherwise adds it once.
                    FindDB = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALCPUUSAGE")


                    If IsNothing(FindDB) = False Then
                        FindDB.Val = TotalCPU
                        FindDB.DateTimeUTC = StatTime
                    Else
                        Dim SNMPDB As New PelbeVel.DataBucket
                        SNMPDB.Key = "TOTALCPUUSAGE"
                        SNMPDB.Description = "Total CPU Usage in %"
                        SNMPDB.MonType = PelbeVel.MonitorType.PercentageTotalType
                        SNMPDB.Val = TotalCPU
                        SNMPDB.DateTimeUTC = StatTime
                        SNMPDB.Legend = "%"
                        snmpconf.DataBuckets.Add(SNMPDB)
                    End If

                Catch ex As Exception

                End Try

                ' Set before the threshold check, which may still change the status.
                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                snmpconf.LastValue = TotalCPU
                snmpconf.LastTextValue = "Used " & TotalCPU & "%"
            Else
                ' A zero row keeps the CPU series continuous when there is no client.
                ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(IPAddress), 0)

                snmpconf.Status = 0
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                ' Returns after saving, so no threshold check runs without a client.
                Return
            End If

            Dim locLogMessageEventAction As PelbeVel.mLogMessageEventAction
            Dim foundIndexAt As Integer = 0

            'Use new thresholdhandling :

            foundIndexAt = LogMessageEventCollection.Find("CPUMONITOR")
            ' Without a CPUMONITOR event action the OK status above is saved as is.
            If foundIndexAt >= 0 Then

                locLogMessageEventAction = New PelbeVel.mLogMessageEventAction
                'check status for threshold
                locLogMessageEventAction = LogMessageEventCollection(foundIndexAt)


                ' The returned configuration is the one saved on the next line.
                snmpconf = checkSystemMonitorThreshold(snmpconf, TotalCPU, DeviceConfiguration, StatTime, locLogMessageEventAction)
            Else

            End If


            ' Must stay after the threshold check so its result is stored.
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorSNMP_Netscaler_CPU ", ex.Message)

            ' Error path: the exception message becomes StatusText and the status is still saved.
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as the Kemp memory poll; both the local and the agent route read the three
    ''' memory figures.
    ''' </summary>
    Public Sub MonitorSNMP_Netscaler_Memory(ByVal snmpconf As PelbeVel.SNMPMonitorConfiguration, ByVal StatTime As Long)
        ' Stays 0 unless a reply with Status True arrives, like the other four figures.
        Dim usedMem As Long = 0
        Dim totalMem As Long = 0
        Dim freeMem As Long = 0
        ' Same assignments as in the Kemp method: freeMemPercent gets the used share and
        ' usedMemPercent gets the free share.
        Dim freeMemPercent As Long = 0
        Dim usedMemPercent As Long = 0

        Dim NetworkAgentID As String = ""
        Dim SNMPRetrieved As PelbeVel.SNMP_Data

        Try
            NetworkAgentID = DeviceConfiguration.NetworkAgentID
            ' Without a client the Else branch writes an all-zero row, marks the agent unavailable
            ' and returns.
            If IsNothing(snmpClient) = False Then


                If String.IsNullOrEmpty(NetworkAgentID) = True Then
                    'SNMP is Probed from local syslog event log server 

                    SNMPRetrieved = snmpClient.getSNMPNetscaler_Memory(IPAddress, DeviceConfiguration.CredentialSNMP)
                Else
                    ' Agent route for the memory reading through the configured network agent.
                    SNMPRetrieved = NetworkAgent_Netscaler.NetworkAgent_getSNMPNetscalerMemory(NetworkAgentID, IPAddress, DeviceConfiguration.CredentialSNMP)
                End If
                If IsNothing(SNMPRetrieved) = False Then
                    If SNMPRetrieved.Status = True Then
                        ' The reply, local or through the agent, is read by position: 0 total, 1
                        ' used, 2 free bytes. A zero total makes the division yield NaN or
                        ' infinity, and CLng then throws into the outer Catch.
                        totalMem = SNMPRetrieved.Value(0)
                        usedMem = SNMPRetrieved.Value(1)
                        freeMem = SNMPRetrieved.Value(2)
                        ''Lets calculate percent free and used memory :
                        freeMemPercent = CLng(usedMem / totalMem * 100)
                        usedMemPercent = CLng(freeMem / totalMem * 100)
                    End If
                End If
                ' A failed read leaves both at 0, giving 0 here; used above total also gives 0
                ' instead of a negative value.
                If totalMem = 0 And usedMem = 0 Then
                    DeviceConfiguration.LastmemFreeVal = 0

                ElseIf (totalMem < usedMem) Then
                    DeviceConfiguration.LastmemFreeVal = 0
                Else
                    ' Example: total 16000 and used 12000 give 16000 - 12000 = 4000.
                    DeviceConfiguration.LastmemFreeVal = totalMem - usedMem

                End If
                ' Cached used bytes; on a failed read this is 0.
                DeviceConfiguration.LastmemUsedVal = usedMem

                ' The free column is the raw difference total minus used, not the clamped value
                ' stored above.
                ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(IPAddress), usedMem, totalMem - usedMem, 0)

                Try
                    Dim FindDB As PelbeVel.DataBucket
                    ' Upsert of the total-size bucket; a failure is swallowed so later buckets
                    ' still run.
                    FindDB = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZEMEMORY")


                    If IsNothing(FindDB) = False Then
                        FindDB.Val = totalMem
                        FindDB.DateTimeUTC = StatTime
                    Else
                        Dim SNMPDB As New PelbeVel.DataBucket
                        SNMPDB.Key = "TOTALSIZEMEMORY"
                        SNMPDB.Description = "Total Memory size in Bytes"
                        SNMPDB.MonType = PelbeVel.MonitorType.BytesTotalType
                        SNMPDB.Val = totalMem
                        SNMPDB.DateTimeUTC = StatTime
                        SNMPDB.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(SNMPDB)
                    End If

                Catch ex As Exception

                End Try

                Try
                    Dim FindDB As PelbeVel.DataBucket
                    ' Free bytes as reported at position 2 of the reply.
                    FindDB = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORY")


                    If IsNothing(FindDB) = False Then
                        FindDB.Val = freeMem
                        FindDB.DateTimeUTC = StatTime
                    Else
                        Dim SNMPDB As New PelbeVel.DataBucket
                        SNMPDB.Key = "FREEMEMORY"
                        SNMPDB.Description = "Free Memory in Bytes"
                        SNMPDB.MonType = PelbeVel.MonitorType.BytesTotalType
                        SNMPDB.Val = freeMem
                        SNMPDB.DateTimeUTC = StatTime
                        SNMPDB.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(SNMPDB)
                    End If

                Catch ex As Exception

                End Try
                Try
                    Dim FindDB As PelbeVel.DataBucket
                    ' Receives usedMemPercent, the freeMem / totalMem share.
                    FindDB = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORYPERCENT")


                    If IsNothing(FindDB) = False Then
                        FindDB.Val = usedMemPercent
                        FindDB.DateTimeUTC = StatTime
                    Else
                        Dim SNMPDB As New PelbeVel.DataBucket
                        SNMPDB.Key = "FREEMEMORYPERCENT"
                        SNMPDB.Description = "Free Memory in Percent"
                        SNMPDB.MonType = PelbeVel.MonitorType.BytesTotalType
                        SNMPDB.Val = usedMemPercent
                        SNMPDB.DateTimeUTC = StatTime
                        SNMPDB.Legend = "%"
                        snmpconf.DataBuckets.Add(SNMPDB)
                    End If

                Catch ex As Exception

                End Try
                Try
                    Dim FindDB As PelbeVel.DataBucket
                    ' Used bytes from position 1 of the reply.
                    FindDB = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORY")


                    If IsNothing(FindDB) = False Then
                        FindDB.Val = usedMem
                        FindDB.DateTimeUTC = StatTime
                    Else
                        Dim SNMPDB As New PelbeVel.DataBucket
                        SNMPDB.Key = "USEDMEMORY"
                        SNMPDB.Description = "Used Memory in Bytes"
                        SNMPDB.MonType = PelbeVel.MonitorType.BytesTotalType
                        SNMPDB.Val = usedMem
                        SNMPDB.DateTimeUTC = StatTime
                        SNMPDB.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(SNMPDB)
                    End If

                Catch ex As Exception

                End Try
                Try
                    Dim FindDB As PelbeVel.DataBucket
                    ' Receives freeMemPercent, the usedMem / totalMem share, which is also shown
                    ' in the text.
                    FindDB = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORYPERCENT")


                    If IsNothing(FindDB) = False Then
                        FindDB.Val = freeMemPercent
                        FindDB.DateTimeUTC = StatTime
                    Else
                        Dim SNMPDB As New PelbeVel.DataBucket
                        SNMPDB.Key = "USEDMEMORYPERCENT"
                        SNMPDB.Description = "Used Memory in Percent"
                        SNMPDB.MonType = PelbeVel.MonitorType.BytesTotalType
                        SNMPDB.Val = freeMemPercent
                        SNMPDB.DateTimeUTC = StatTime
                        SNMPDB.Legend = "%"
                        snmpconf.DataBuckets.Add(SNMPDB)
                    End If

                Catch ex As Exception

                End Try

                ' LastValue holds used bytes only until the formatting block replaces it with the
                ' percentage.
                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                snmpconf.LastValue = usedMem
            Else
                ' Keeps a point in the memory series at StatTime with all figures zero.
                ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(IPAddress), 0, 0, 0)

                snmpconf.Status = 0
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Return
            End If
            ' Own Try: a formatting error is logged and the method goes on to the threshold check
            ' and save.
            Try
                Dim freeMemMB As Double
                Dim freeGB As Double
                ' The unit is picked by free memory: above 999 MiB free, it is shown in GiB,
                ' otherwise in MiB. Example: free 524288000 bytes in the MiB branch shows "Free
                ' 500.00 MB".
                If freeMem / 1024 / 1024 > 999 Then
                    ' Example: free 3221225472 bytes is 3072 MiB, above 999, so this gives "Free
                    ' 3.00 GB".
                    freeGB = freeMem / 1024 / 1024 / 1024
                    snmpconf.LastTextValue = "Used " & freeMemPercent & "% - Free " & freeGB.ToString("0.00") & " GB of " & CalcBytesShortSizeDescr(totalMem)
                    snmpconf.LastValue = freeMemPercent
                Else
                    ' Used when free memory is 999 MiB or less, shown in MiB with two decimals.
                    freeMemMB = freeMem / 1024 / 1024
                    snmpconf.LastTextValue = "Used " & freeMemPercent & "% - Free " & freeMemMB.ToString("0.00") & " MB of " & CalcBytesShortSizeDescr(totalMem)
                    snmpconf.LastValue = freeMemPercent
                End If

            Catch ex As Exception
                RaiseEvent WriteToErrorLog("SNMPStatistics - MonitorSNMP_Netscaler_Memory - calculate percentused and MB/GB " & IPAddress & " ", ex.Message)
            End Try

            Dim locLogMessageEventAction As PelbeVel.mLogMessageEventAction
            Dim foundIndexAt As Integer = 0

            'Used for monitor content - etc. system load/cpu /memory etc.


            foundIndexAt = LogMessageEventCollection.Find("MEMORYMONITOR")

            ' No MEMORYMONITOR event action means no threshold check, and the OK status is saved
            ' unchanged.
            If foundIndexAt >= 0 Then

                locLogMessageEventAction = New PelbeVel.mLogMessageEventAction
                'check status for threshold
                locLogMessageEventAction = LogMessageEventCollection(foundIndexAt)


                ' Free memory in bytes is the value handed to the threshold check.
                snmpconf = checkSystemMonitorThreshold(snmpconf, freeMem, DeviceConfiguration, StatTime, locLogMessageEventAction)
            Else

            End If


            ' Saves the configuration returned by the threshold check, or the one set above when
            ' there was no check.
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception
            RaiseEvent WriteToErrorLog("MonitorSNMP_Netscaler_Memory", "Error in MonitorSNMP_Netscaler_Memory : Device : " & snmpconf.Device & " : " & ex.Message)
            ' LastValue is left unchanged on error; Status, StatusText and LastTextValue are reset
            ' before saving.
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try

    End Sub
End Class
