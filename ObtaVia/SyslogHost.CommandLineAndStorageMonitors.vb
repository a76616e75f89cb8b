' Records the results of several kinds of host checks in the server database and in each monitor's
' configuration object: DHCP and DHCP-failover results supplied by an agent, command-line runs,
' WMI storage queries and VMware host CPU figures. The methods that handle a result share one
' sequence. They write a data or statistics row, then add or refresh named DataBuckets on the
' configuration. Next they look up a log-event action in LogMessageEventCollection under a type
' prefix plus MonitorID and, when one exists, replace the configuration with the one a threshold
' check returns. Last, they persist it with SNMP_UpdateMonitorStatus. Command-line checks take two
' steps: MonitorWMI_Commandline starts a process, and CommandLineMonitorOutputHandler records what
' it reports through the CommandLineOutput event. Status 1 marks a monitor up and 0 down, and each
' method's catch block logs through WriteToErrorLog and marks it down.
Partial Public Class SyslogHost

    ''' <summary>
    ''' Records a DHCP result that an agent has already placed in snmpconf; nothing is queried here.
    ''' Status 1 stores the measured LastValue, LastTextValue and ResponseTime, and Status 0 stores
    ''' a zero row. Any other Status value writes neither a data row nor a status update.
    ''' </summary>
    Public Sub MonitorPowershell_WindowsDHCP_Agent(snmpconf As PelbeVel.SNMPMonitorConfiguration)
        Try

            If IsNothing(snmpconf) = False Then

                If snmpconf.Status = 1 Then

                    ' The device is addressed by INET_ATON of the configured IP address, whereas
                    ' the command-line handlers pass snmpconf.Device directly.
                    Call mdDefaults.ServerDBlog.SNMP_AddMonitorData(mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorUTCTime, snmpconf.MonitorID, snmpconf.LastValue, snmpconf.LastTextValue, 0, snmpconf.ResponseTime)

                    'Check with LogEvent if we need to spool a Log Message

                    Dim LogEventIndex As Integer = 0
                    ' The lookup key is the prefix plus MonitorID, e.g. MonitorID 42 looks for
                    ' "DHCPMONITOR_42". A negative index means no action is configured, and the
                    ' threshold step is skipped.
                    LogEventIndex = LogMessageEventCollection.Find("DHCPMONITOR_" & snmpconf.MonitorID)
                    If LogEventIndex >= 0 Then
                        Dim LogEventAction As New PelbeVel.mLogMessageEventAction
                        LogEventAction = LogMessageEventCollection.Item(LogEventIndex)

                        ' The numeric check receives LastValue and returns the configuration that
                        ' replaces snmpconf, so whatever status or text it sets is what the next
                        ' line persists.
                        snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, snmpconf.LastValue, DeviceConfiguration, snmpconf.MonitorUTCTime, LogEventAction)

                    Else
                        'no Event defined
                    End If


                    ' Persisting comes after the threshold check so the stored status includes any
                    ' change it made; with no event defined, the agent's status is stored
                    ' unchanged.
                    Call mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                ElseIf snmpconf.Status = 0 Then

                    ' The agent's StatusText goes to the error log. The row is written with value
                    ' 0, text "0", zero response time and 100 in the argument that success rows
                    ' set to 0, and snmpconf is persisted as received.
                    RaiseEvent WriteToErrorLog("SNMPStatistics - DHCP", "Error : " & snmpconf.StatusText)
                    Call mdDefaults.ServerDBlog.SNMP_AddMonitorData(mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorUTCTime, snmpconf.MonitorID, 0, "0", 100, 0)
                    Call mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                End If

            Else
                RaiseEvent WriteToErrorLog("SNMPStatistics - DHCP ", "No data retrieved")
                snmpconf.Status = 0
                snmpconf.StatusText = "No data retrieved"

                Call mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

            End If
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorPowershell_WindowsDHCP_Agent", ex.Message)
            ' Any exception ends with Status 0, the exception message as StatusText and an empty
            ' LastTextValue, persisted so the failure shows on the monitor.
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            Call mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try

    End Sub


    ''' <summary>
    ''' Same flow as the DHCP method, but the failover state is judged as text. The threshold check
    ''' compares LastTextValue instead of LastValue, and the event key uses the
    ''' "DHCPFAILOVERSTATUSMONITOR_" prefix.
    ''' </summary>
    Public Sub MonitorPowershell_WindowsDHCPFailoverStatus_Agent(snmpconf As PelbeVel.SNMPMonitorConfiguration)
        Try

            If IsNothing(snmpconf) = False Then

                If snmpconf.Status = 1 Then

                    Call mdDefaults.ServerDBlog.SNMP_AddMonitorData(mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorUTCTime, snmpconf.MonitorID, snmpconf.LastValue, snmpconf.LastTextValue, 0, snmpconf.ResponseTime)

                    'Check with LogEvent if we need to spool a Log Message
                    Dim LogEventIndex As Integer = 0
                    LogEventIndex = LogMessageEventCollection.Find("DHCPFAILOVERSTATUSMONITOR_" & snmpconf.MonitorID)
                    If LogEventIndex >= 0 Then
                        Dim LogEventAction As New PelbeVel.mLogMessageEventAction
                        LogEventAction = LogMessageEventCollection.Item(LogEventIndex)

                        ' The string-based check is used because the failover result is judged by
                        ' its text, and its returned configuration replaces snmpconf before
                        ' storage.
                        snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, snmpconf.LastTextValue, DeviceConfiguration, snmpconf.MonitorUTCTime, LogEventAction)
                    Else
                        'no Event defined
                    End If

                    Call mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)


                ElseIf snmpconf.Status = 0 Then

                    RaiseEvent WriteToErrorLog("SNMPStatistics - DHCP Failover Status", "Error : " & snmpconf.StatusText)
                    ' The down row matches the DHCP method: value 0, text "0", and 100 in the
                    ' argument that success rows set to 0.
                    Call mdDefaults.ServerDBlog.SNMP_AddMonitorData(mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorUTCTime, snmpconf.MonitorID, 0, "0", 100, 0)
                    Call mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                End If

            Else
                RaiseEvent WriteToErrorLog("SNMPStatistics - DHCP Failover Status", "No data retrieved")
                snmpconf.Status = 0
                snmpconf.StatusText = "No data retrieved"

                Call mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

            End If
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorPowershell_WindowsDHCPFailoverStatus_Agent", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            Call mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try

    End Sub

    ''' <summary>
    ''' Starts a command-line check and writes nothing itself on success, because recording happens
    ''' when the process reports through CommandLineOutput into CommandLineMonitorOutputHandler.
    ''' Inactive monitors are skipped without any status update.
    ''' </summary>
    Public Sub MonitorWMI_Commandline(snmpconf As PelbeVel.SNMPMonitorConfiguration, StatTime As Long)
        Try

            If IsNothing(snmpconf) = False Then
                If snmpconf.Active = True Then

                    Dim monCmd As New CommandLineMonitorClass(snmpconf.OID, 30000, snmpconf, StatTime)
                    ' The handler is attached before StartProcess, so an output event raised
                    ' during or right after start still reaches it.
                    AddHandler monCmd.CommandLineOutput, AddressOf CommandLineMonitorOutputHandler
                    monCmd.StartProcess()


                End If
            End If
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorWMI_Commandline", ex.Message)
            ' Only a failure while creating or starting the process lands here, since the output
            ' handler catches its own exceptions.
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            Call mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a finished command-line run. When MonitorData.Status is True, the output becomes
    ''' LastTextValue, and MonitorData.Value drives the data row and the threshold check. When it is
    ''' False, the monitor is recorded as down with 100 in the row.
    ''' </summary>
    Public Sub CommandLineMonitorOutputHandler(MonitorData As PelbeVel.SNMP_Data, ProcessOutput As String, SnmpConf As PelbeVel.SNMPMonitorConfiguration, Stattime As Long)
        Try

            If MonitorData.Status = True Then

                'Managed Proc successfully

                SnmpConf.Status = 1
                SnmpConf.LastTextValue = ProcessOutput

                Try
                    ' CMDSTATE is updated in place if present and created otherwise, so repeated
                    ' runs keep one bucket per monitor. Errors in this block are swallowed so the
                    ' row and status update below still run.
                    Dim tempbucket As PelbeVel.DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(SnmpConf.DataBuckets, "CMDSTATE")

                    If IsNothing(tempbucket) = False Then
                        tempbucket.TextVal = MonitorData.Value.ToString
                        tempbucket.DateTimeUTC = Stattime
                    Else
                        Dim newbucket As New PelbeVel.DataBucket
                        newbucket.Key = "CMDSTATE"
                        newbucket.Description = "Commandline State - " & SnmpConf.OID
                        newbucket.MonType = PelbeVel.MonitorType.TEXTALERTSTATUS
                        newbucket.TextVal = MonitorData.Value.ToString
                        newbucket.DateTimeUTC = Stattime
                        newbucket.Legend = "Monitor State"

                        SnmpConf.DataBuckets.Add(newbucket)
                    End If
                Catch exx As Exception

                End Try

                ' Only the exact strings "Success" and "Failed" write a row, storing value 1 or 0.
                ' Any other Value writes no row and leaves StatusText as it was before this run,
                ' though the threshold check and status update still run.
                Select Case MonitorData.Value.ToString

                    Case "Success"

                        SnmpConf.StatusText = "Success - Response Time : " & PelbeVel.mdSyslogFunctions.getPrettyTimeFromMilliSeconds(MonitorData.ResponseTime)
                        Call mdDefaults.ServerDBlog.SNMP_AddMonitorData(SnmpConf.Device, Stattime, SnmpConf.MonitorID, 1, ProcessOutput, 0, MonitorData.ResponseTime)
                    Case "Failed"
                        SnmpConf.StatusText = "Failed - Response Time : " & PelbeVel.mdSyslogFunctions.getPrettyTimeFromMilliSeconds(MonitorData.ResponseTime)
                        Call mdDefaults.ServerDBlog.SNMP_AddMonitorData(SnmpConf.Device, Stattime, SnmpConf.MonitorID, 0, ProcessOutput, 0, MonitorData.ResponseTime)

                End Select

                'Check with LogEvent if we need to spool a Log Message

                Dim LogEventIndex As Integer = 0
                LogEventIndex = LogMessageEventCollection.Find("CUSTOMCMDMONITOR_" & SnmpConf.MonitorID)
                If LogEventIndex >= 0 Then
                    Dim LogEventAction As New PelbeVel.mLogMessageEventAction
                    LogEventAction = LogMessageEventCollection.Item(LogEventIndex)

                    ' The threshold is judged on the Value text ("Success" or "Failed"), not on
                    ' the process output. The key prefix "CUSTOMCMDMONITOR_" is shared with the
                    ' agent variant below.
                    SnmpConf = mdThresholdHandler.checkStringBasedMonitorThreshold(SnmpConf, MonitorData.Value.ToString, DeviceConfiguration, Stattime, LogEventAction)
                Else
                    'no Event defined
                End If

                Call mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(SnmpConf)

            Else

                'Host not reachable or error on snmp data retriveal
                'update all monitors with status 0

                SnmpConf.Status = 0
                ' StatusText carries the raw output, while LastTextValue gets the output plus a
                ' formatted response time. The row stores the raw output with value 0 and 100.
                SnmpConf.StatusText = "Monitor Error " & ProcessOutput
                SnmpConf.LastTextValue = ProcessOutput & " - Response Time : " & PelbeVel.mdSyslogFunctions.getPrettyTimeFromMilliSeconds(MonitorData.ResponseTime)

                Call mdDefaults.ServerDBlog.SNMP_AddMonitorData(SnmpConf.Device, Stattime, SnmpConf.MonitorID, 0, ProcessOutput, 100, MonitorData.ResponseTime)

                Call mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(SnmpConf)

            End If


        Catch ex As Exception
            ' Exceptions raised after Status was set to 1 also end here, and the catch resets it
            ' to 0 before persisting.
            RaiseEvent WriteToErrorLog("Error in CommandLineMonitorOutputHandler", ex.Message)
            SnmpConf.Status = 0
            SnmpConf.StatusText = ex.Message
            SnmpConf.LastTextValue = ""
            Call mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(SnmpConf)
        End Try

    End Sub

    ''' <summary>
    ''' Agent counterpart of the handler above: the run's result arrives inside SnmpConf. LastValue
    ''' "1" or "0" gives the outcome, LastTextValue the output, and MonitorUTCTime the timestamp.
    ''' Unlike the other methods, it calls UpdateSNMPMonitor before the database status update on
    ''' every path.
    ''' </summary>
    Public Sub CommandLineMonitorOutputHandler_Agent(SnmpConf As PelbeVel.SNMPMonitorConfiguration)
        Try
            ' result stays empty when LastValue is neither "1" nor "0". In that case no row is
            ' written and the threshold check receives an empty string.
            Dim result As String = ""

            If SnmpConf.Status = 1 Then

                'Managed Proc successfully

                Try
                    ' Here CMDSTATE holds the process output text, whereas the non-agent handler
                    ' stores "Success" or "Failed" in it.
                    Dim tempbucket As PelbeVel.DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(SnmpConf.DataBuckets, "CMDSTATE")

                    If IsNothing(tempbucket) = False Then
                        tempbucket.TextVal = SnmpConf.LastTextValue
                        tempbucket.DateTimeUTC = SnmpConf.MonitorUTCTime
                    Else
                        Dim newbucket As New PelbeVel.DataBucket
                        newbucket.Key = "CMDSTATE"
                        newbucket.Description = "Commandline State - " & SnmpConf.OID
                        newbucket.MonType = PelbeVel.MonitorType.TEXTALERTSTATUS
                        newbucket.TextVal = SnmpConf.LastTextValue
                        newbucket.DateTimeUTC = SnmpConf.MonitorUTCTime
                        newbucket.Legend = "Monitor State"

                        SnmpConf.DataBuckets.Add(newbucket)
                    End If
                Catch exx As Exception

                End Try

                ' "1" maps to result "Success" and stored value 1, and "0" maps to "Failed" and
                ' value 0. The threshold check therefore sees the same words as in the non-agent
                ' handler.
                Select Case SnmpConf.LastValue

                    Case "1" 'Success

                        result = "Success"
                        SnmpConf.StatusText = "Success - Response Time : " & PelbeVel.mdSyslogFunctions.getPrettyTimeFromMilliSeconds(SnmpConf.ResponseTime)
                        Call mdDefaults.ServerDBlog.SNMP_AddMonitorData(SnmpConf.Device, SnmpConf.MonitorUTCTime, SnmpConf.MonitorID, 1, SnmpConf.LastTextValue, 0, SnmpConf.ResponseTime)
                    Case "0" 'Failed

                        result = "Failed"
                        SnmpConf.StatusText = "Failed - Response Time : " & PelbeVel.mdSyslogFunctions.getPrettyTimeFromMilliSeconds(SnmpConf.ResponseTime)
                        Call mdDefaults.ServerDBlog.SNMP_AddMonitorData(SnmpConf.Device, SnmpConf.MonitorUTCTime, SnmpConf.MonitorID, 0, SnmpConf.LastTextValue, 0, SnmpConf.ResponseTime)

                End Select

                'Check with LogEvent if we need to spool a Log Message

                Dim LogEventIndex As Integer = 0
                LogEventIndex = LogMessageEventCollection.Find("CUSTOMCMDMONITOR_" & SnmpConf.MonitorID)
                If LogEventIndex >= 0 Then
                    Dim LogEventAction As New PelbeVel.mLogMessageEventAction
                    LogEventAction = LogMessageEventCollection.Item(LogEventIndex)

                    ' Passing result rather than LastTextValue lets one set of event rules under
                    ' this key serve both command-line paths.
                    SnmpConf = mdThresholdHandler.checkStringBasedMonitorThreshold(SnmpConf, result, DeviceConfiguration, SnmpConf.MonitorUTCTime, LogEventAction)
                Else
                    'no Event defined
                End If

                ' UpdateSNMPMonitor receives the configuration returned by the threshold check,
                ' and the same object is then persisted.
                Call UpdateSNMPMonitor(SnmpConf)
                Call mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(SnmpConf)


            Else
                'Host not reachable or error on snmp data retriveal
                'update all monitors with status 0

                SnmpConf.Status = 0
                ' This must precede the next line, which rewrites LastTextValue. Output "timeout"
                ' gives StatusText "Monitor Error timeout", while LastTextValue becomes "timeout -
                ' Response Time : " plus the formatted time.
                SnmpConf.StatusText = "Monitor Error " & SnmpConf.LastTextValue
                SnmpConf.LastTextValue = SnmpConf.LastTextValue & " - Response Time : " & PelbeVel.mdSyslogFunctions.getPrettyTimeFromMilliSeconds(SnmpConf.ResponseTime)

                ' Unlike the non-agent handler, the stored row text includes the appended response
                ' time, because LastTextValue was already rewritten.
                Call mdDefaults.ServerDBlog.SNMP_AddMonitorData(SnmpConf.Device, SnmpConf.MonitorUTCTime, SnmpConf.MonitorID, 0, SnmpConf.LastTextValue, 100, SnmpConf.ResponseTime)

                Call UpdateSNMPMonitor(SnmpConf)
                Call mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(SnmpConf)


            End If


        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in CommandLineMonitorOutputHandler_Agent", ex.Message)
            SnmpConf.Status = 0
            SnmpConf.StatusText = ex.Message
            SnmpConf.LastTextValue = ""
            Call UpdateSNMPMonitor(SnmpConf)
            Call mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(SnmpConf)
        End Try

    End Sub


    ''' <summary>
    ''' Queries one volume, identified by OID, through the device's WMI agent and records total,
    ''' used and free space with percentages. When WMIAgent is Nothing or the query returns Nothing,
    ''' nothing is written and the monitor status is left untouched.
    ''' </summary>
    Public Sub MonitorWMI_Storage(snmpconf As PelbeVel.SNMPMonitorConfiguration, StatTime As Long)
        Try

            If IsNothing(WMIAgent) = False Then
                Dim alReturn As ArrayList
                If WMIAgent.IsConnected = True Then
                    alReturn = WMIAgent.WMIgetStorageSpace(snmpconf.OID)
                Else
                    ' A disconnected agent writes an all-zero statistics row with 100 as the last
                    ' argument. The agent's LoginStatus becomes the status text.
                    Call mdDefaults.ServerDBlog.WriteDataDeviceStorageUsageStatisticsToDB(StatTime, mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorID, 0, 0, 0, 0, 0, 100)
                    snmpconf.Status = 0
                    snmpconf.StatusText = WMIAgent.LoginStatus
                    Call mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub
                End If
                If IsNothing(alReturn) = False Then
                    If alReturn.Count > 0 Then
                        ' The result list is read as free bytes at index 0 and total bytes at
                        ' index 1; used bytes are total minus free.
                        Dim fs As Long = CLng(alReturn.Item(0))
                        Dim ts As Long = CLng(alReturn.Item(1))
                        Dim us As Long = ts - fs

                        ' "/" divides as Double and the assignment rounds to a Long, with halves
                        ' going to even. Total 8 and free 1 give used 7, usp 87.5 rounded to 88,
                        ' and fsp 12.5 rounded to 12. A total of 0 gives a non-finite quotient
                        ' whose conversion throws, ending in the catch block.
                        Dim usp As Long = us / ts * 100
                        Dim fsp As Long = fs / ts * 100

                        ' Argument order is total, used, free, free percent, used percent, then 0
                        ' in the slot that failure rows set to 100.
                        Call mdDefaults.ServerDBlog.WriteDataDeviceStorageUsageStatisticsToDB(StatTime, mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorID, ts, us, fs, fsp, usp, 0)

                        'Storage state is up - 

                        'Total Size
                        Try
                            ' Each of the five buckets is upserted in its own Try, so a failure on
                            ' one leaves the others and the status update unaffected. Existing
                            ' buckets keep their description and legend and only get a new value
                            ' and time.
                            Dim tempbucket As PelbeVel.DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZESTORAGE")

                            If IsNothing(tempbucket) = False Then
                                tempbucket.Val = ts
                                tempbucket.DateTimeUTC = StatTime
                            Else

                                Dim newbucket As New PelbeVel.DataBucket
                                newbucket.Key = "TOTALSIZESTORAGE"
                                newbucket.Description = "Total Storage size in Bytes"
                                newbucket.MonType = PelbeVel.MonitorType.NUMERICSTORAGESIZE
                                newbucket.Val = ts
                                newbucket.DateTimeUTC = StatTime
                                newbucket.Legend = "Bytes"

                                snmpconf.DataBuckets.Add(newbucket)
                            End If
                        Catch ex As Exception

                        End Try

                        'Free Storage Size
                        Try
                            Dim tempbucket As PelbeVel.DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREESTORAGE")

                            If IsNothing(tempbucket) = False Then
                                tempbucket.Val = fs
                                tempbucket.DateTimeUTC = StatTime
                            Else

                                Dim newbucket As New PelbeVel.DataBucket
                                newbucket.Key = "FREESTORAGE"
                                newbucket.Description = "Free Storage in Bytes"
                                newbucket.MonType = PelbeVel.MonitorType.NUMERICSTORAGESIZE
                                newbucket.Val = fs
                                newbucket.DateTimeUTC = StatTime
                                newbucket.Legend = "Bytes"

                                snmpconf.DataBuckets.Add(newbucket)
                            End If
                        Catch ex As Exception

                        End Try

                        'Free Storage Percent
                        Try
                            Dim tempbucket As PelbeVel.DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREESTORAGEPERCENT")

                            If IsNothing(tempbucket) = False Then
                                tempbucket.Val = fsp
                                tempbucket.DateTimeUTC = StatTime
                            Else

                                Dim newbucket As New PelbeVel.DataBucket
                                newbucket.Key = "FREESTORAGEPERCENT"
                                newbucket.Description = "Free Storage in Percent"
                                newbucket.MonType = PelbeVel.MonitorType.NUMERICSTORAGESIZE
                                newbucket.Val = fsp
                                newbucket.DateTimeUTC = StatTime
                                newbucket.Legend = "%"

                                snmpconf.DataBuckets.Add(newbucket)
                            End If
                        Catch ex As Exception

                        End Try

                        'Used Storage
                        Try
                            Dim tempbucket As PelbeVel.DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDSTORAGE")

                            If IsNothing(tempbucket) = False Then
                                tempbucket.Val = us
                                tempbucket.DateTimeUTC = StatTime
                            Else

                                Dim newbucket As New PelbeVel.DataBucket
                                newbucket.Key = "USEDSTORAGE"
                                newbucket.Description = "Used Storage in Bytes"
                                newbucket.MonType = PelbeVel.MonitorType.NUMERICSTORAGESIZE
                                newbucket.Val = us
                                newbucket.DateTimeUTC = StatTime
                                newbucket.Legend = "Bytes"

                                snmpconf.DataBuckets.Add(newbucket)
                            End If
                        Catch ex As Exception

                        End Try

                        'UsedStorage Percent
                        Try
                            Dim tempbucket As PelbeVel.DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDSTORAGEPERCENT")

                            If IsNothing(tempbucket) = False Then
                                tempbucket.Val = usp
                                tempbucket.DateTimeUTC = StatTime
                            Else

                                Dim newbucket As New PelbeVel.DataBucket
                                newbucket.Key = "USEDSTORAGEPERCENT"
                                newbucket.Description = "Used Storage in Percent"
                                newbucket.MonType = PelbeVel.MonitorType.NUMERICSTORAGESIZE
                                newbucket.Val = usp
                                newbucket.DateTimeUTC = StatTime
                                newbucket.Legend = "%"

                                snmpconf.DataBuckets.Add(newbucket)
                            End If
                        Catch ex As Exception

                        End Try


                        snmpconf.Status = 1
                        snmpconf.StatusText = "OK"
                        snmpconf.LastTextValue = "Used " & usp & "% - Free " & PelbeVel.mdSyslogFunctions.CalcBytesShortSizeDescr(fs) & " of " & PelbeVel.mdSyslogFunctions.CalcBytesShortSizeDescr(ts)

                        ' LastValue holds the used percent, but the threshold check below receives
                        ' free space instead.
                        snmpconf.LastValue = usp

                        'Check with LogEvent if we need to spool a Log Message
                        Dim LogEventIndex As Integer = 0
                        LogEventIndex = LogMessageEventCollection.Find("STORAGEMONITOR_" & snmpconf.MonitorID)
                        ' The monitor's Legend picks the measure. Byte-unit legends pass free
                        ' bytes, in bytes whatever unit the legend names, and "%" passes free
                        ' percent, e.g. 12 in the 8/1 example. Any other legend skips the check
                        ' even when an event is defined.
                        If LogEventIndex >= 0 Then
                            Dim LogEventAction As New PelbeVel.mLogMessageEventAction
                            LogEventAction = LogMessageEventCollection.Item(LogEventIndex)

                            'check storage
                            Select Case snmpconf.Legend
                                Case "TBytes", "GBytes", "MBytes", "KBytes", "Bytes"
                                    snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, fs, DeviceConfiguration, StatTime, LogEventAction)
                                Case "%"
                                    snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, fsp, DeviceConfiguration, StatTime, LogEventAction)
                            End Select


                        Else
                            'no Event defined
                        End If


                        Call mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                    Else
                        'storage volume not found

                        Call mdDefaults.ServerDBlog.WriteDataDeviceStorageUsageStatisticsToDB(StatTime, mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorID, 0, 0, 0, 0, 0, 100)
                        ' An empty result list writes a zero row with 100 and marks the monitor
                        ' down with "No WMI Instance".
                        snmpconf.Status = 0
                        snmpconf.StatusText = "No WMI Instance"
                        Call mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                    End If

                End If
            End If

        Catch ex As Exception

            ' As in the DHCP and command-line methods, errors here are logged and mark the
            ' monitor down.
            RaiseEvent WriteToErrorLog("Error in MonitorWMI_Storage on " & mdDefaults.INET_NTOA(snmpconf.Device), ex.Message)

            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            Call mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub

    ''' <summary>
    ''' Takes host CPU from the virtual-infrastructure connections rather than from the device.
    ''' DeviceID maps to an infrastructure host, whose infrastructure ID and instance UUID locate
    ''' the vmHost and its CPU figures. Without a mapping nothing is written; a missing host or
    ''' missing CPU data records 0% and "DOWN".
    ''' </summary>
    Public Sub MonitorVMware_Host_CPU(snmpconf As PelbeVel.SNMPMonitorConfiguration, StatTime As Long)
        Try
            Dim VMHostCPUPerf As PelbeVel.CPUData
            Dim tvmInfrastructureHost As PelbeVel.vmInfrastructureHost
            tvmInfrastructureHost = vmInfrastructure.vmGetVirtualInfrastructureHostByDeviceID(Me.DeviceID)
            If IsNothing(tvmInfrastructureHost) = False Then
                If IsNothing(tvmInfrastructureHost) = False Then

                    Dim myHost As PelbeVel.vmHost = mdDefaults.VirtualInfrastructureConnections.vmInfrastructure_getvmHostByInstanceUUID(tvmInfrastructureHost.vmInfrastructureID, tvmInfrastructureHost.vmInstanceUUID)
                    If IsNothing(myHost) = False Then

                        VMHostCPUPerf = mdDefaults.VirtualInfrastructureConnections.vmInfrastructure_getvmHostCPUPerfByInstanceUUID(tvmInfrastructureHost.vmInfrastructureID, tvmInfrastructureHost.vmInstanceUUID)

                        If IsNothing(VMHostCPUPerf) = False Then

                            ' A negative average is clamped to 0 before use. For example, -1 is
                            ' stored as 0 in LastCPUUsedVal, the statistics row, the bucket,
                            ' LastValue and the threshold check.
                            If VMHostCPUPerf.avgval < 0 Then VMHostCPUPerf.avgval = 0
                            'Write CPU Statistcs to DB
                            Me.DeviceConfiguration.LastCPUUsedVal = VMHostCPUPerf.avgval
                            ' This method addresses the device by Me.IPAddress, whereas the DHCP
                            ' and storage methods use DeviceConfiguration.IPAddress.
                            Call mdDefaults.ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, mdDefaults.INET_ATON(Me.IPAddress), VMHostCPUPerf.avgval)

                            'TOTALCPUUSAGE BUCKET
                            Try
                                ' TOTALCPUUSAGE is upserted like the storage buckets. A failure
                                ' here is swallowed and the status update still happens.
                                Dim tempbucket As PelbeVel.DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALCPUUSAGE")

                                If IsNothing(tempbucket) = False Then
                                    tempbucket.Val = VMHostCPUPerf.avgval
                                    tempbucket.DateTimeUTC = StatTime
                                Else

                                    Dim newbucket As New PelbeVel.DataBucket
                                    newbucket.Key = "TOTALCPUUSAGE"
                                    newbucket.Description = "Total CPU Usage in %"
                                    newbucket.MonType = PelbeVel.MonitorType.NUMERICCPUUTIL
                                    newbucket.Val = VMHostCPUPerf.avgval
                                    newbucket.DateTimeUTC = StatTime
                                    newbucket.Legend = "%"

                                    snmpconf.DataBuckets.Add(newbucket)
                                End If
                            Catch ex As Exception

                            End Try


                            snmpconf.Status = 1
                            snmpconf.StatusText = "OK"
                            snmpconf.LastValue = VMHostCPUPerf.avgval
                            ' An avgval of 37 gives LastValue 37 and LastTextValue "Used 37%".
                            snmpconf.LastTextValue = "Used " & VMHostCPUPerf.avgval & "%"

                            'Check with LogEvent if we need to spool a Log Message
                            Dim LogEventIndex As Integer = 0
                            LogEventIndex = LogMessageEventCollection.Find("CPUMONITOR_" & snmpconf.MonitorID)
                            If LogEventIndex >= 0 Then
                                Dim LogEventAction As New PelbeVel.mLogMessageEventAction
                                LogEventAction = LogMessageEventCollection.Item(LogEventIndex)

                                ' The numeric check runs on the clamped average under the
                                ' "CPUMONITOR_" key, and its returned configuration is what gets
                                ' persisted.
                                snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, VMHostCPUPerf.avgval, DeviceConfiguration, StatTime, LogEventAction)
                            Else
                                'no Event defined
                            End If

                            Call mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                        Else
                            ' Missing CPU data writes a 0% row for this StatTime and marks the
                            ' monitor "DOWN". LastValue and LastTextValue keep their previous
                            ' values.
                            Call mdDefaults.ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, mdDefaults.INET_ATON(IPAddress), 0)

                            snmpconf.Status = 0
                            snmpconf.StatusText = "DOWN"

                            Call mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                            Exit Sub
                        End If
                    Else
                        ' The same down handling applies when no vmHost matches the instance UUID.
                        Call mdDefaults.ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, mdDefaults.INET_ATON(IPAddress), 0)

                        snmpconf.Status = 0
                        snmpconf.StatusText = "DOWN"

                        Call mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                        Exit Sub
                    End If
                End If
            End If


        Catch ex As Exception
            ' Any exception, including one from the infrastructure lookups, is logged and leaves
            ' Status 0 with the message as StatusText.
            RaiseEvent WriteToErrorLog("Error in MonitorVMware_Host_CPU ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            Call mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub

End Class
