' Polls CPU load and memory figures from network devices over SNMP and records them, reading
' either straight through snmpClient or, when DeviceConfiguration.NetworkAgentID is set, through
' the matching NetworkAgent helper. Each monitor method follows the same sequence. It reads the
' values, stores the latest figures on DeviceConfiguration, writes a statistics row keyed by
' INET_ATON of the device address, and creates or updates keyed DataBuckets on the passed
' SNMPMonitorConfiguration. It then marks it Up, runs the threshold check when a matching event
' action exists, and persists the status with SNMP_UpdateMonitorStatus. When snmpClient is
' Nothing, zero statistics are written, the monitor is marked Down and persisted, and the method
' returns early. An exception marks the monitor Down with the exception text and persists that
' too.
Imports PelbeVel

Partial Public Class SyslogHost

#Region "SNMP Monitor"

    ''' <summary>
    ''' Reads one CPU value addressed by the configured OID, so several monitors of this kind can
    ''' exist per device, each told apart by the last OID segment. That segment feeds both the
    ''' statistics row and the event key "CPUMONITOR_" &amp; index. For example, an OID ending in
    ''' ".7" stores index 7 and looks up "CPUMONITOR_7".
    ''' </summary>
    Public Sub MonitorSNMPCiscoFTD_CPU_RAW(ByVal snmpconf As SNMPMonitorConfiguration, ByVal StatTime As Long)
        ' Double, so a fractional reading survives into the bucket and the text value, while the
        ' statistics row and DeviceConfiguration get a rounded integer.
        Dim devCPUval As Double
        Dim NetworkAgentName As String = "" 'Device Credentials in Network Agent
        ' Per-OID instance number; it stays 0 only if the conversion below never runs.
        Dim CiscoIndex As Integer
        Dim agentsnmpdata As SNMP_Data = Nothing

        Try
            NetworkAgentName = DeviceConfiguration.NetworkAgentID


            Dim tmpArr() As String = Strings.Split(snmpconf.OID, ".")
            ' Implicit string-to-Integer conversion. An empty OID or a non-numeric last segment
            ' throws, and the outer handler then marks the monitor Down with the conversion
            ' message.
            CiscoIndex = tmpArr(tmpArr.Length - 1)

            If Not IsNothing(snmpClient) Then
                'Monitor snmp data
                If String.IsNullOrEmpty(NetworkAgentName) Then
                    ' The direct path passes only the read community and protocol version. The
                    ' agent path below passes the whole credential object plus the raw OID.
                    devCPUval = snmpClient.getSNMPCiscoFTD_CPU(Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP.CommunityRead, Me.DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                    ' CInt rounds half to even, so 42.5 is stored as 42 and 43.5 as 44.
                    DeviceConfiguration.LastCPUUsedVal = CInt(devCPUval)
                Else
                    ' The agent result is a wrapper rather than a number. Its Status flag decides
                    ' whether Value is used.
                    agentsnmpdata = NetworkAgent_Cisco_FTD.NetworkAgent_getSNMPCiscoFTD_CPU_RAW(NetworkAgentName, Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                    ' When the agent returns Nothing, devCPUval keeps its Double default of 0, so
                    ' the reading is recorded as 0%, the same as a reply with Status False.
                    If IsNothing(agentsnmpdata) = False Then
                        If agentsnmpdata.Status = True Then
                            devCPUval = agentsnmpdata.Value
                        Else
                            devCPUval = 0
                        End If
                    End If
                    DeviceConfiguration.LastCPUUsedVal = CInt(devCPUval)
                End If

                ' Written for both paths, so an empty or failed agent reply still produces a 0%
                ' row for this index at StatTime.
                ServerDBlog.WriteDataDeviceCPU_ID_PercentStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), CInt(devCPUval), CiscoIndex)


                Try

                    ' Upsert by key: DataBucketKeyExist returns the existing bucket or Nothing. On
                    ' the first poll a new bucket is appended; later polls overwrite Val and
                    ' DateTimeUTC in place, so the list never holds two "TOTALCPUUSAGE" entries
                    ' from this code.
                    Dim databucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALCPUUSAGE")
                    If Not IsNothing(databucket) Then
                        databucket.Val = devCPUval
                        databucket.DateTimeUTC = StatTime
                    Else
                        databucket = New DataBucket
                        databucket.Key = "TOTALCPUUSAGE"
                        databucket.Description = "Total CPU Usage in %"
                        databucket.MonType = MonitorType.Number
                        databucket.Val = devCPUval
                        databucket.DateTimeUTC = StatTime
                        databucket.Legend = "%"
                        snmpconf.DataBuckets.Add(databucket)
                    End If
                Catch ex As Exception

                End Try


                ' Up is set whenever snmpClient exists, including when the agent reply was Nothing
                ' or failed and the value fell back to 0.
                snmpconf.Status = SNMPMonitorConfiguration.eSNMPMonitorStatus.Up
                snmpconf.StatusText = "OK"
                ' CLng rounds half to even like CInt, while LastTextValue keeps the unrounded
                ' Double, so 42.5 shows "Used 42.5%" with LastValue 42.
                snmpconf.LastValue = CLng(devCPUval)
                snmpconf.LastTextValue = "Used " & devCPUval & "%"
            Else
                ' Without an SNMP client no reading is attempted; a zero row is still written for
                ' this index so the time series has an entry for StatTime.
                ServerDBlog.WriteDataDeviceCPU_ID_PercentStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), 0, CiscoIndex)
                snmpconf.Status = SNMPMonitorConfiguration.eSNMPMonitorStatus.Down
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                'update database with snmp configuration status
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                ' Returning here skips the threshold check, and the status has already been
                ' persisted just above.
                Return
            End If

            'Check threshold
            Dim ipos As Integer = 0

            ' Find returns the position of the event action or a negative value when none is
            ' configured for this index. Only with a match is the threshold evaluated.
            ipos = Me.LogMessageEventCollection.Find("CPUMONITOR_" & CStr(CiscoIndex))
            If ipos >= 0 Then
                ' The freshly created instance is replaced at once by the collection item, so the
                ' threshold handler receives the stored action.
                Dim item As New mLogMessageEventAction
                item = Me.LogMessageEventCollection.Item(ipos)

                ' The handler returns the configuration object and it replaces snmpconf, so the
                ' update call below persists whatever the handler set.
                snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, devCPUval, Me.DeviceConfiguration, StatTime, item)


            Else

            End If

            'update database with snmp configuration status
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Catch ex As Exception
            ' Any failure after the client check, including the OID conversion or a database
            ' write, ends here. The monitor is marked Down with the raw exception text and that
            ' state is persisted.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPCiscoFTD_CPU_RAW ", ex.Message)
            snmpconf.Status = SNMPMonitorConfiguration.eSNMPMonitorStatus.Down
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""


            'update database with snmp configuration status
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Finally
            ' Runs on every exit path, including the early Return, and drops the reference to the
            ' agent reply.
            agentsnmpdata = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Reads free and total memory for the device, derives used memory and percentages, and
    ''' evaluates the threshold against free bytes.
    ''' </summary>
    Public Sub MonitorSNMPCiscoFTD_Memory(ByVal snmpconf As SNMPMonitorConfiguration, ByVal StatTime As Long)
        Dim devUsedMemory As Long = 0L
        Dim devTotalMemory As Long = 0L
        Dim devFreeMemory As Long = 0L
        Dim PercentUsedMemory As Long = 0L
        Dim PercentFreeMemory As Long = 0L
        Dim NetworkAgentName As String = "" 'Device Credentials in Network Agent

        Try
            NetworkAgentName = DeviceConfiguration.NetworkAgentID

            'Retrieve current status from server
            If Not IsNothing(snmpClient) Then

                'Monitor snmp data
                If String.IsNullOrEmpty(NetworkAgentName) Then
                    devFreeMemory = snmpClient.getSNMPCiscoFTD_FreeMem(Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP.CommunityRead, Me.DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                    devTotalMemory = snmpClient.getSNMPCiscoFTD_TotalMem(Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP.CommunityRead, Me.DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                    ' Used is derived, not read. If free exceeds total, used goes negative and is
                    ' handled by the guards below.
                    devUsedMemory = devTotalMemory - devFreeMemory
                Else
                    devFreeMemory = NetworkAgent_Cisco_FTD.NetworkAgent_getSNMPCiscoFTD_FreeMem(NetworkAgentName, Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP)
                    devTotalMemory = NetworkAgent_Cisco_FTD.NetworkAgent_getSNMPCiscoFTD_TotalMem(NetworkAgentName, Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP)
                    devUsedMemory = devTotalMemory - devFreeMemory
                End If

                ' Percentages are computed only when used and total are both positive. For
                ' example, total 8,000,000 and free 2,000,000 give used 6,000,000, so 75% used and
                ' 25% free. Free above total, or free equal to total, yields 0% for both.
                If devUsedMemory > 0 And devTotalMemory > 0 Then
                    ' CLng on the scaled Double rounds half to even, so 12.5% becomes 12 and 13.5%
                    ' becomes 14.
                    PercentUsedMemory = CLng((CDbl(devUsedMemory) / CDbl(devTotalMemory)) * 100.0)
                    PercentFreeMemory = CLng((CDbl(devFreeMemory) / CDbl(devTotalMemory)) * 100.0)
                Else
                    PercentFreeMemory = 0
                    PercentUsedMemory = 0
                End If


                ' Both zero means neither read produced data, so free is stored as 0.
                If devTotalMemory = 0 And devUsedMemory = 0 Then
                    'Seems SNMP agent isn't running on the system
                    Me.DeviceConfiguration.LastmemFreeVal = 0
                Else
                    ' Only possible when free was negative, since used is total minus free. Free
                    ' is then clamped to 0.
                    If devTotalMemory < devUsedMemory Then
                        Me.DeviceConfiguration.LastmemFreeVal = 0
                    Else
                        ' Equal to devFreeMemory, given how used was derived.
                        Me.DeviceConfiguration.LastmemFreeVal = devTotalMemory - devUsedMemory
                    End If

                End If
                ' Stored unclamped, so a negative used value from free exceeding total is kept as
                ' is.
                Me.DeviceConfiguration.LastmemUsedVal = devUsedMemory

                ' The second figure is total minus used, i.e. free bytes. The last argument is
                ' passed as 0 in every memory method here.
                ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), devUsedMemory, devTotalMemory - devUsedMemory, 0)


                Try

                    ' Five buckets follow, each an upsert by key with its own swallowed error
                    ' handler, so one failing bucket does not block the others or the status
                    ' update.
                    Dim databucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZEMEMORY")
                    If Not IsNothing(databucket) Then
                        databucket.Val = devTotalMemory
                        databucket.DateTimeUTC = StatTime
                    Else
                        databucket = New DataBucket
                        databucket.Key = "TOTALSIZEMEMORY"
                        databucket.Description = "Total Memory size in Bytes"
                        databucket.MonType = MonitorType.Bytes
                        databucket.Val = devTotalMemory
                        databucket.DateTimeUTC = StatTime
                        databucket.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(databucket)
                    End If
                Catch ex As Exception

                End Try
                Try

                    Dim databucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORY")
                    If Not IsNothing(databucket) Then
                        databucket.Val = devFreeMemory
                        databucket.DateTimeUTC = StatTime
                    Else
                        databucket = New DataBucket
                        databucket.Key = "FREEMEMORY"
                        databucket.Description = "Free Memory in Bytes"
                        databucket.MonType = MonitorType.Bytes
                        databucket.Val = devFreeMemory
                        databucket.DateTimeUTC = StatTime
                        databucket.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(databucket)
                    End If
                Catch ex As Exception

                End Try

                Try

                    ' This bucket and "USEDMEMORYPERCENT" hold percent values with legend "%", but
                    ' carry MonitorType.Bytes as set here.
                    Dim databucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORYPERCENT")
                    If Not IsNothing(databucket) Then
                        databucket.Val = PercentFreeMemory
                        databucket.DateTimeUTC = StatTime
                    Else
                        databucket = New DataBucket
                        databucket.Key = "FREEMEMORYPERCENT"
                        databucket.Description = "Free Memory in Percent"
                        databucket.MonType = MonitorType.Bytes
                        databucket.Val = PercentFreeMemory
                        databucket.DateTimeUTC = StatTime
                        databucket.Legend = "%"
                        snmpconf.DataBuckets.Add(databucket)
                    End If
                Catch ex As Exception

                End Try
                Try

                    Dim databucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORY")
                    If Not IsNothing(databucket) Then
                        databucket.Val = devUsedMemory
                        databucket.DateTimeUTC = StatTime
                    Else
                        databucket = New DataBucket
                        databucket.Key = "USEDMEMORY"
                        databucket.Description = "Used Memory in Bytes"
                        databucket.MonType = MonitorType.Bytes
                        databucket.Val = devUsedMemory
                        databucket.DateTimeUTC = StatTime
                        databucket.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(databucket)
                    End If
                Catch ex As Exception

                End Try

                Try

                    Dim databucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORYPERCENT")
                    If Not IsNothing(databucket) Then
                        databucket.Val = PercentUsedMemory
                        databucket.DateTimeUTC = StatTime
                    Else
                        databucket = New DataBucket
                        databucket.Key = "USEDMEMORYPERCENT"
                        databucket.Description = "Used Memory in Percent"
                        databucket.MonType = MonitorType.Bytes
                        databucket.Val = PercentUsedMemory
                        databucket.DateTimeUTC = StatTime
                        databucket.Legend = "%"
                        snmpconf.DataBuckets.Add(databucket)
                    End If
                Catch ex As Exception

                End Try

                ' LastValue is first set to used bytes. The text block below overwrites it with
                ' the used percentage unless that block throws.
                snmpconf.Status = SNMPMonitorConfiguration.eSNMPMonitorStatus.Up
                snmpconf.StatusText = "OK"
                snmpconf.LastValue = devUsedMemory
            Else
                ' With no client, a zero memory row is still written for StatTime.
                ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), 0, 0, 0)
                snmpconf.Status = SNMPMonitorConfiguration.eSNMPMonitorStatus.Down
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                'update database with snmp configuration status
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                ' Skips the text formatting and threshold check; the Down status was already
                ' persisted.
                Return
            End If

            Try
                ' The unit is chosen by free memory (above 999 MiB), the figure shown. For
                ' example, 512 MiB free shows "Free 512.00 MB".
                If (devFreeMemory / 1024 / 1024) > 999 Then
                    ' Division with / yields Double. For example, 2,147,483,648 free bytes is 2048
                    ' MiB, above 999, so it shows "Free 2.00 GB". The cut is above 999 MiB, not
                    ' 1024, so 999.5 MiB free shows "0.98 GB".
                    Dim tmpvalue As Double = (devFreeMemory / 1024 / 1024 / 1024)
                    ' The total uses the shared short size helper, so its unit is chosen
                    ' independently of the free figure.
                    snmpconf.LastTextValue = "Used " & PercentUsedMemory & "% - Free " & tmpvalue.ToString("0.00") & " GB of " & mdSyslogFunctions.CalcBytesShortSizeDescr(devTotalMemory)
                    snmpconf.LastValue = PercentUsedMemory
                Else
                    Dim tmpvalue As Double = (devFreeMemory / 1024 / 1024)
                    snmpconf.LastTextValue = "Used " & PercentUsedMemory & "% - Free " & tmpvalue.ToString("0.00") & " MB of " & mdSyslogFunctions.CalcBytesShortSizeDescr(devTotalMemory)
                    snmpconf.LastValue = PercentUsedMemory
                End If
            Catch ex As Exception
                ' A formatting failure is only logged. Monitoring continues, and LastValue keeps
                ' the used bytes set earlier.
                RaiseEvent WriteToErrorLog("SNMPStatistics - MonitorSNMPCiscoFTD_Memory - calculate percentused and MB/GB " & Me.IPAddress & " ", ex.Message)
            End Try

            'check threshold
            Dim ipos As Integer = 0

            ' A single device-wide key, unlike the indexed CPU key in the OID-based CPU method.
            ipos = Me.LogMessageEventCollection.Find("MEMORYMONITOR")
            If ipos >= 0 Then
                Dim item As New mLogMessageEventAction
                item = Me.LogMessageEventCollection.Item(ipos)

                ' The threshold is checked against free bytes, while LastValue holds the used
                ' percentage. Threshold limits must therefore be set in bytes of free memory for
                ' this monitor.
                snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, devFreeMemory, Me.DeviceConfiguration, StatTime, item)
            Else

            End If

            'update database with snmp configuration status
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Catch ex As Exception
            ' The log entry includes snmpconf.Device so failures can be traced to a device.
            RaiseEvent WriteToErrorLog("MonitorSNMPCiscoFTD_Memory", "Error in MonitorSNMPCiscoWLC_Memory : Device : " & snmpconf.Device & " : " & ex.Message)
            snmpconf.Status = SNMPMonitorConfiguration.eSNMPMonitorStatus.Down
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""


            'update database with snmp configuration status
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        End Try

    End Sub


    ''' <summary>
    ''' Reads a single device-wide CPU value with no OID index and checks it against the plain
    ''' "CPUMONITOR" action.
    ''' </summary>
    Public Sub MonitorSNMPCiscoWLC_CPU(ByVal snmpconf As SNMPMonitorConfiguration, ByVal StatTime As Long)
        ' Long, so the reading is whole from the start and LastValue, text and bucket all show the
        ' same number.
        Dim devCPUval As Long
        Dim NetworkAgentName As String = "" 'Device Credentials in Network Agent

        Try
            NetworkAgentName = DeviceConfiguration.NetworkAgentID

            'Retrieve current status from server
            If Not IsNothing(snmpClient) Then
                'Monitor snmp data
                If String.IsNullOrEmpty(NetworkAgentName) Then
                    devCPUval = snmpClient.getSNMPCiscoWLC_CPU(Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP.CommunityRead, Me.DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                    DeviceConfiguration.LastCPUUsedVal = CInt(devCPUval)
                Else
                    ' The agent call returns the number directly. Unlike the OID-based CPU method,
                    ' there is no reply status to inspect here.
                    devCPUval = NetworkAgent_Cisco_WLC.NetworkAgent_getSNMPCiscoWLC_CPU(NetworkAgentName, Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP)
                    DeviceConfiguration.LastCPUUsedVal = CInt(devCPUval)
                End If

                ' The statistics call carries no instance index, since there is one CPU figure per
                ' device here.
                ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), CInt(devCPUval))


                Try

                    ' Same upsert as the other CPU method. Both use "TOTALCPUUSAGE" but within
                    ' their own configuration's bucket list.
                    Dim databucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALCPUUSAGE")
                    If Not IsNothing(databucket) Then
                        databucket.Val = devCPUval
                        databucket.DateTimeUTC = StatTime
                    Else
                        databucket = New DataBucket
                        databucket.Key = "TOTALCPUUSAGE"
                        databucket.Description = "Total CPU Usage in %"
                        databucket.MonType = MonitorType.Number
                        databucket.Val = devCPUval
                        databucket.DateTimeUTC = StatTime
                        databucket.Legend = "%"
                        snmpconf.DataBuckets.Add(databucket)
                    End If
                Catch ex As Exception

                End Try

                ' Up is set for any reading obtained without an exception, including 0.
                snmpconf.Status = SNMPMonitorConfiguration.eSNMPMonitorStatus.Up
                snmpconf.StatusText = "OK"
                snmpconf.LastValue = devCPUval
                snmpconf.LastTextValue = "Used " & devCPUval & "%"
            Else
                ' No client: a zero CPU row is written, and the monitor is marked Down and
                ' persisted before returning.
                ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), 0)
                snmpconf.Status = SNMPMonitorConfiguration.eSNMPMonitorStatus.Down
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""

                'update database with snmp configuration status
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                Return
            End If

            'Check threshold
            Dim ipos As Integer = 0

            ' Without a configured "CPUMONITOR" action, only the status is persisted below.
            ipos = Me.LogMessageEventCollection.Find("CPUMONITOR")
            If ipos >= 0 Then
                Dim item As New mLogMessageEventAction
                item = Me.LogMessageEventCollection.Item(ipos)

                ' The returned configuration replaces snmpconf before it is persisted.
                snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, devCPUval, Me.DeviceConfiguration, StatTime, item)


            Else

            End If

            'update database with snmp configuration status
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Catch ex As Exception
            ' Errors mark Down with the exception text; earlier statistics writes in the same call
            ' are not undone.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPCiscoWLC_CPU ", ex.Message)
            snmpconf.Status = SNMPMonitorConfiguration.eSNMPMonitorStatus.Down
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""

            'update database with snmp configuration status
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        End Try

    End Sub

    ''' <summary>
    ''' Same flow as the other memory method, differing in how the percentages are guarded.
    ''' </summary>
    Public Sub MonitorSNMPCiscoWLC_Memory(ByVal snmpconf As SNMPMonitorConfiguration, ByVal StatTime As Long)
        Dim devUsedMemory As Long = 0L
        Dim devTotalMemory As Long = 0L
        Dim devFreeMemory As Long = 0L
        Dim PercentUsedMemory As Long = 0L
        Dim PercentFreeMemory As Long = 0L
        Dim NetworkAgentName As String = "" 'Device Credentials in Network Agent

        Try
            NetworkAgentName = DeviceConfiguration.NetworkAgentID

            'Retrieve current status from server
            If Not IsNothing(snmpClient) Then

                'Monitor snmp data
                If String.IsNullOrEmpty(NetworkAgentName) Then
                    devFreeMemory = snmpClient.getSNMPCiscoWLC_FreeMem(Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP.CommunityRead, Me.DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                    devTotalMemory = snmpClient.getSNMPCiscoWLC_TotalMem(Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP.CommunityRead, Me.DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                    devUsedMemory = devTotalMemory - devFreeMemory
                Else
                    devFreeMemory = NetworkAgent_Cisco_WLC.NetworkAgent_getSNMPCiscoWLC_FreeMem(NetworkAgentName, Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP)
                    devTotalMemory = NetworkAgent_Cisco_WLC.NetworkAgent_getSNMPCiscoWLC_TotalMem(NetworkAgentName, Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP)
                    ' As before, used is total minus free and can be negative when free exceeds
                    ' total.
                    devUsedMemory = devTotalMemory - devFreeMemory
                End If

                'Adjust to %
                If devTotalMemory > 0 Then
                    ' Only a positive total is required here, so free above total gives
                    ' out-of-range results. For example, total 100 and free 150 give used -50,
                    ' stored as -50% used and 150% free. With total 0 both stay at their initial
                    ' 0.
                    PercentUsedMemory = CLng((CDbl(devUsedMemory) / CDbl(devTotalMemory)) * 100.0)
                    PercentFreeMemory = CLng((CDbl(devFreeMemory) / CDbl(devTotalMemory)) * 100.0)
                End If


                ' Neither read produced data, so free is stored as 0.
                If devTotalMemory = 0 And devUsedMemory = 0 Then
                    'Seems SNMP agent isn't running on the system
                    Me.DeviceConfiguration.LastmemFreeVal = 0
                Else
                    ' Reached only with negative free, so free is clamped to 0.
                    If devTotalMemory < devUsedMemory Then
                        Me.DeviceConfiguration.LastmemFreeVal = 0
                    Else
                        Me.DeviceConfiguration.LastmemFreeVal = devTotalMemory - devUsedMemory
                    End If
                End If
                ' Stored unclamped, matching the statistics row below.
                Me.DeviceConfiguration.LastmemUsedVal = devUsedMemory

                ' Writes used bytes and free bytes (total minus used) for StatTime.
                ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), devUsedMemory, devTotalMemory - devUsedMemory, 0)


                Try

                    ' Each of the five buckets below is created on first poll and updated in place
                    ' afterwards, keyed by its fixed name.
                    Dim databucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZEMEMORY")
                    If Not IsNothing(databucket) Then
                        databucket.Val = devTotalMemory
                        databucket.DateTimeUTC = StatTime
                    Else
                        databucket = New DataBucket
                        databucket.Key = "TOTALSIZEMEMORY"
                        databucket.Description = "Total Memory size in Bytes"
                        databucket.MonType = MonitorType.Bytes
                        databucket.Val = devTotalMemory
                        databucket.DateTimeUTC = StatTime
                        databucket.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(databucket)
                    End If
                Catch ex As Exception

                End Try
                Try

                    Dim databucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORY")
                    If Not IsNothing(databucket) Then
                        databucket.Val = devFreeMemory
                        databucket.DateTimeUTC = StatTime
                    Else
                        databucket = New DataBucket
                        databucket.Key = "FREEMEMORY"
                        databucket.Description = "Free Memory in Bytes"
                        databucket.MonType = MonitorType.Bytes
                        databucket.Val = devFreeMemory
                        databucket.DateTimeUTC = StatTime
                        databucket.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(databucket)
                    End If
                Catch ex As Exception

                End Try

                Try

                    ' Holds the possibly out-of-range free percentage from the division above.
                    Dim databucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORYPERCENT")
                    If Not IsNothing(databucket) Then
                        databucket.Val = PercentFreeMemory
                        databucket.DateTimeUTC = StatTime
                    Else
                        databucket = New DataBucket
                        databucket.Key = "FREEMEMORYPERCENT"
                        databucket.Description = "Free Memory in Percent"
                        databucket.MonType = MonitorType.Bytes
                        databucket.Val = PercentFreeMemory
                        databucket.DateTimeUTC = StatTime
                        databucket.Legend = "%"
                        snmpconf.DataBuckets.Add(databucket)
                    End If
                Catch ex As Exception

                End Try
                Try

                    Dim databucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORY")
                    If Not IsNothing(databucket) Then
                        databucket.Val = devUsedMemory
                        databucket.DateTimeUTC = StatTime
                    Else
                        databucket = New DataBucket
                        databucket.Key = "USEDMEMORY"
                        databucket.Description = "Used Memory in Bytes"
                        databucket.MonType = MonitorType.Bytes
                        databucket.Val = devUsedMemory
                        databucket.DateTimeUTC = StatTime
                        databucket.Legend = "Bytes"
                        snmpconf.DataBuckets.Add(databucket)
                    End If
                Catch ex As Exception

                End Try

                Try

                    ' Can hold a negative percentage when free exceeded total.
                    Dim databucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORYPERCENT")
                    If Not IsNothing(databucket) Then
                        databucket.Val = PercentUsedMemory
                        databucket.DateTimeUTC = StatTime
                    Else
                        databucket = New DataBucket
                        databucket.Key = "USEDMEMORYPERCENT"
                        databucket.Description = "Used Memory in Percent"
                        databucket.MonType = MonitorType.Bytes
                        databucket.Val = PercentUsedMemory
                        databucket.DateTimeUTC = StatTime
                        databucket.Legend = "%"
                        snmpconf.DataBuckets.Add(databucket)
                    End If
                Catch ex As Exception

                End Try

                ' LastValue is used bytes until the text block below replaces it with the used
                ' percentage.
                snmpconf.Status = SNMPMonitorConfiguration.eSNMPMonitorStatus.Up
                snmpconf.StatusText = "OK"
                snmpconf.LastValue = devUsedMemory
            Else
                ' No client: a zero memory row is written and the Down state is persisted before
                ' returning.
                ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), 0, 0, 0)
                snmpconf.Status = SNMPMonitorConfiguration.eSNMPMonitorStatus.Down
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""

                'update database with snmp configuration status
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                Return
            End If

            Try
                ' The unit is chosen by free memory (above 999 MiB), the figure shown. For
                ' example, 512 MiB free shows "Free 512.00 MB".
                If (devFreeMemory / 1024 / 1024) > 999 Then
                    ' For example, 1,073,741,824 free bytes is 1024 MiB, above 999, so it shows
                    ' "Free 1.00 GB".
                    Dim tmpvalue As Double = (devFreeMemory / 1024 / 1024 / 1024)
                    snmpconf.LastTextValue = "Used " & PercentUsedMemory & "% - Free " & tmpvalue.ToString("0.00") & " GB of " & mdSyslogFunctions.CalcBytesShortSizeDescr(devTotalMemory)
                    snmpconf.LastValue = PercentUsedMemory
                Else
                    Dim tmpvalue As Double = (devFreeMemory / 1024 / 1024)
                    snmpconf.LastTextValue = "Used " & PercentUsedMemory & "% - Free " & tmpvalue.ToString("0.00") & " MB of " & mdSyslogFunctions.CalcBytesShortSizeDescr(devTotalMemory)
                    snmpconf.LastValue = PercentUsedMemory
                End If
            Catch ex As Exception
                ' Logged only; LastValue then stays at used bytes rather than percent.
                RaiseEvent WriteToErrorLog("SNMPStatistics - MonitorSNMPCiscoWLC_Memory - calculate percentused and MB/GB " & Me.IPAddress & " ", ex.Message)
            End Try

            'check threshold
            Dim ipos As Integer = 0

            ' The same "MEMORYMONITOR" key as the other memory method, looked up in this device's
            ' own collection.
            ipos = Me.LogMessageEventCollection.Find("MEMORYMONITOR")
            If ipos >= 0 Then
                Dim item As New mLogMessageEventAction
                item = Me.LogMessageEventCollection.Item(ipos)

                ' Compared against free bytes, not the percentage shown in LastValue.
                snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, devFreeMemory, Me.DeviceConfiguration, StatTime, item)
            Else

            End If

            'update database with snmp configuration status
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Catch ex As Exception
            ' Marks Down with the exception text and the device name in the log, then persists the
            ' status.
            RaiseEvent WriteToErrorLog("MonitorSNMPCiscoWLC_Memory", "Error in MonitorSNMPCiscoWLC_Memory : Device : " & snmpconf.Device & " : " & ex.Message)
            snmpconf.Status = SNMPMonitorConfiguration.eSNMPMonitorStatus.Down
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""


            'update database with snmp configuration status
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        End Try

    End Sub


#End Region


End Class
