' Polls one device over SNMP for a Linux process and for Windows CPU and memory, and records what
' it finds on the monitor configuration, the device record, the statistics tables and the
' monitor's data buckets. The process path works in two steps: MonitorSNMPLinux_Process compares
' the new process ID with the stored one to choose "Running", "Restarted" or "Stopped", then hands
' the record to SaveSNMPProcessData, which sets the status text and RunFirstTime. All pollers
' share snmpClient, IPAddress, DeviceConfiguration and LogMessageEventCollection. A threshold
' check runs only when a matching event action is registered, and the last
' SNMP_UpdateMonitorStatus call in each poller is what persists.
Imports PelbeVel
Imports FGReport.ReportGenerator
Imports ObtaVia.mdDefaults
Imports FGWMI
Imports NeoSecTransfer
Imports NSMSTeams
Imports NSPIXActions
Imports NSslackClient
Imports NSSnmpInfo
Imports NSSWRemoteFileGenerel
Imports nswcf
Imports nsvmware
Imports RedFishApiStandard
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceProcess
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports System.Management.Automation
Imports LiteDB
Imports NSvCenter
Imports System.Threading

Partial Public Class SyslogHost


    ''' <summary>
    ''' Polls one Linux process monitor over SNMP, through the network agent when NetworkAgentID
    ''' is set, otherwise directly. Does nothing unless the agent type is SNMP and snmpClient is
    ''' set. Status is written several times; the last write, after the threshold check, wins.
    ''' Any failure sets Status 0 with the exception message as status text.
    ''' </summary>
    Public Sub MonitorSNMPLinux_Process(ByVal snmpconf As PelbeVel.SNMPMonitorConfiguration, ByVal StatTime As Long)

        ' The outer Try also catches failures thrown by the inner Catch, such as its own status
        ' write.
        Try

            ' Monitors of any other agent type are skipped, and no status is written for them.
            If snmpconf.MonAgentType = PelbeVel.MonitorAgentType.SNMP Then
                Try
                    ' Both routes need snmpClient to be set, the network-agent route included;
                    ' otherwise the monitor is left untouched.
                    If Not IsNothing(snmpClient) Then

                        Dim mLinProc As PelbeVel.ProcessInfo

                        If Not String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                            mLinProc = NetworkAgent_Linux.NetworkAgent_getProcessInfoUbuntu(DeviceConfiguration.NetworkAgentID, IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                        Else
                            mLinProc = snmpClient.getProcessInfo(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion, snmpconf.OID)
                        End If

                        ' A Nothing result means the process was not found and is handled as
                        ' stopped; exceptions go to the Catch instead.
                        If Not IsNothing(mLinProc) Then

                            snmpconf.MonitorUTCTime = StatTime

                            'check if wmi_process is nothing than create new wni_process obj
                            If Not IsNothing(snmpconf.ProcessMonitorData) Then
                                ' An existing record keeps its stored ProcessID here, so the
                                ' comparison below can still see a change of PID.
                                snmpconf.ProcessMonitorData.ProcessName = mLinProc.ProcessName
                                snmpconf.ProcessMonitorData.ProcessRunning = True
                                snmpconf.RunFirstTime = False
                            Else
                                ' On first sighting the record takes the current PID, so the
                                ' comparison below matches and the state is "Running".
                                ' RunFirstTime True sends SaveSNMPProcessData down its first-time
                                ' branch.
                                Dim mWMI_Process As New PelbeVel.WMI_ProcessData
                                mWMI_Process.ProcessID = mLinProc.ProcessID.ToString
                                mWMI_Process.ProcessName = mLinProc.ProcessName
                                mWMI_Process.ProcessRunning = True
                                snmpconf.ProcessMonitorData = mWMI_Process
                                snmpconf.RunFirstTime = True
                            End If

                            ' Called before the status fields and the PID below are changed on
                            ' this poll.
                            mdDefaults.ServerDBlog.SNMP_AddMonitorProcessData(snmpconf)

                            ' These values are provisional: SaveSNMPProcessData replaces
                            ' StatusText and LastTextValue, and the threshold check may change
                            ' them again.
                            snmpconf.Status = 1
                            snmpconf.StatusText = "OK"
                            snmpconf.LastTextValue = "Running"

                            ' Example: stored "1200" and new PID 1350 give "Restarted" when the
                            ' last state was "Running", but "Running" when it was "Stopped". CInt
                            ' throws if the stored ID is not numeric, and the Catch then sets
                            ' Status 0.
                            If mLinProc.ProcessID = CInt(snmpconf.ProcessMonitorData.ProcessID) Then
                                snmpconf.ProcessMonitorData.ProcessID = mLinProc.ProcessID.ToString
                                snmpconf.OldCounterStrValue = "Running"
                            Else
                                If snmpconf.OldCounterStrValue = "Stopped" Then
                                    snmpconf.ProcessMonitorData.ProcessID = mLinProc.ProcessID.ToString
                                    snmpconf.OldCounterStrValue = "Running"
                                Else
                                    'restarted
                                    snmpconf.ProcessMonitorData.ProcessID = mLinProc.ProcessID.ToString
                                    snmpconf.OldCounterStrValue = "Restarted"
                                End If
                            End If

                            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                            SaveSNMPProcessData(snmpconf, snmpconf.ProcessMonitorData)
                        Else
                            ' Stopped path, used when no process info came back.
                            snmpconf.MonitorUTCTime = StatTime

                            If Not IsNothing(snmpconf.ProcessMonitorData) Then

                                snmpconf.ProcessMonitorData.ProcessRunning = False
                                ' The PID is reset to 0, so when the process reappears the PIDs
                                ' differ and, because the state is "Stopped", it reports "Running"
                                ' rather than "Restarted".
                                snmpconf.ProcessMonitorData.ProcessID = 0
                                snmpconf.RunFirstTime = False
                            Else
                                Dim mWMI_Process As New PelbeVel.WMI_ProcessData
                                mWMI_Process.ProcessID = "0"
                                mWMI_Process.ProcessName = ""
                                mWMI_Process.ProcessRunning = False
                                snmpconf.ProcessMonitorData = mWMI_Process
                                snmpconf.RunFirstTime = True
                            End If

                            mdDefaults.ServerDBlog.SNMP_AddMonitorProcessData(snmpconf)


                            ' SaveSNMPProcessData overwrites this with Status 0 and "STOPPED",
                            ' because ProcessRunning is False.
                            snmpconf.Status = 1
                            snmpconf.StatusText = "OK"
                            snmpconf.LastTextValue = "Stopped"
                            snmpconf.OldCounterStrValue = "Stopped"
                            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                            SaveSNMPProcessData(snmpconf, snmpconf.ProcessMonitorData)
                        End If
                        Dim mMonCounter As Integer = 0

                        ' The threshold check runs only if an event action is registered under
                        ' "PROCESSMONITOR_" plus the monitor ID. It tests the state string
                        ' ("Running", "Restarted" or "Stopped"), and its returned configuration
                        ' replaces snmpconf.
                        mMonCounter = LogMessageEventCollection.Find("PROCESSMONITOR_" & snmpconf.MonitorID)
                        If mMonCounter >= 0 Then
                            Dim mLogMessageEvent As New PelbeVel.mLogMessageEventAction
                            mLogMessageEvent = LogMessageEventCollection.Item(mMonCounter)
                            snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, snmpconf.OldCounterStrValue, DeviceConfiguration, snmpconf.MonitorUTCTime, mLogMessageEvent)
                        End If

                        ' This final write persists whatever the threshold check left.
                        mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                    End If
                Catch ex As Exception
                    ' On failure the status is set to 0, the message becomes the status text and
                    ' the value text is cleared before saving.
                    RaiseEvent WriteToErrorLog("SnmpStatistics - Monitor Type = Process - Monagent = SNMP IP : " & DeviceConfiguration.IPAddress, ex.Message)
                    snmpconf.Status = 0
                    snmpconf.StatusText = ex.Message
                    snmpconf.LastTextValue = ""
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                End Try
            End If
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPLinux_Process ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the running flag and Monitor.RunFirstTime into a status. A later poll with the process
    ''' running gives 1 and "RUNNING" with no agent save; a later poll with it stopped gives 0 and
    ''' "STOPPED" plus SaveMonitorDataFromAgent. A first-time poll with it running gives 1 and keeps
    ''' RunFirstTime True; a first-time poll with it stopped gives 0 and clears the flag. Both
    ''' first-time outcomes also call SaveMonitorDataFromAgent.
    ''' </summary>
    Public Sub SaveSNMPProcessData(ByVal Monitor As PelbeVel.SNMPMonitorConfiguration, ByVal ProcessData As PelbeVel.WMI_ProcessData)
        Try
            If Not IsNothing(ProcessData) Then
                Dim curProcessData As PelbeVel.WMI_ProcessData
                ' When the monitor has no record yet, a new one is filled in. Otherwise the
                ' existing record is changed in place.
                If IsNothing(Monitor.ProcessMonitorData) Then
                    curProcessData = New WMI_ProcessData

                Else
                    curProcessData = Monitor.ProcessMonitorData
                End If

                ' RunFirstTime was set by MonitorSNMPLinux_Process: True only when it had just
                ' created the process record.
                If Not Monitor.RunFirstTime Then
                    'Process already running
                    If ProcessData.ProcessRunning Then

                        ' From MonitorSNMPLinux_Process, ProcessData is
                        ' Monitor.ProcessMonitorData, so curProcessData and ProcessData are the
                        ' same object here.
                        curProcessData.ProcessID = ProcessData.ProcessID
                        curProcessData.RunFirstTime = False
                        Monitor.RunFirstTime = False
                        Monitor.ProcessMonitorData = curProcessData
                        Monitor.Status = 1
                        Monitor.StatusText = "RUNNING"
                        Monitor.LastTextValue = "Process is Running"
                        mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(Monitor)
                    Else
                        curProcessData.Loss = ProcessData.Loss
                        curProcessData.ProcessRunning = ProcessData.ProcessRunning
                        curProcessData.RunFirstTime = False
                        Monitor.RunFirstTime = False
                        ' Stores ProcessData rather than curProcessData; the two differ only when
                        ' Monitor.ProcessMonitorData was Nothing.
                        Monitor.ProcessMonitorData = ProcessData
                        Monitor.Status = 0
                        Monitor.StatusText = "STOPPED"
                        Monitor.LastTextValue = "Process is stopped"
                        mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(Monitor)

                        SaveMonitorDataFromAgent(Monitor)

                    End If
                Else
                    'star first time
                    If Monitor.RunFirstTime Then

                        If ProcessData.ProcessRunning Then

                            ' RunFirstTime stays True after a first-time running poll.
                            ' MonitorSNMPLinux_Process clears it on the next poll, because the
                            ' record then exists.
                            curProcessData.RunFirstTime = True
                            Monitor.RunFirstTime = True
                            'Process started
                            If ProcessData.ProcessID > 0 And curProcessData.ProcessID > 0 Then
                                If ProcessData.ProcessID <> curProcessData.ProcessID Then
                                    curProcessData.ProcessID = ProcessData.ProcessID
                                End If
                            End If

                            curProcessData.Loss = ProcessData.Loss
                            Monitor.ProcessMonitorData = curProcessData
                            Monitor.Status = 1
                            Monitor.StatusText = "RUNNING"
                            Monitor.LastTextValue = "Running"
                            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(Monitor)

                            SaveMonitorDataFromAgent(Monitor)

                        Else
                            ' A first-time poll that finds the process stopped clears the flag at
                            ' once, so the next poll takes the later-poll branch.
                            curProcessData.RunFirstTime = False
                            Monitor.RunFirstTime = False
                            'Process Not started
                            curProcessData.ResponseTime = ProcessData.ResponseTime
                            curProcessData.Loss = ProcessData.Loss
                            Monitor.ProcessMonitorData = curProcessData
                            Monitor.Status = 0
                            Monitor.StatusText = "STOPPED"
                            Monitor.LastTextValue = "Process Stopped"
                            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(Monitor)

                            SaveMonitorDataFromAgent(Monitor)
                        End If
                    End If
                End If

            Else

                Dim myProcessData As New PelbeVel.WMI_ProcessData
                myProcessData.Loss = ProcessData.Loss
                myProcessData.ProcessRunning = ProcessData.ProcessRunning
                myProcessData.RunFirstTime = False
                Monitor.RunFirstTime = False
                Monitor.ProcessMonitorData = myProcessData
                Monitor.Status = 0
                Monitor.StatusText = "STOPPED"
                Monitor.LastTextValue = "Process Stopped"
                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(Monitor)

                SaveMonitorDataFromAgent(Monitor)
            End If
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Polls CPU and memory into the device record and the statistics tables without touching
    ''' any monitor configuration. Any failure, including snmpClient being Nothing, is logged
    ''' and may leave the device values partly updated.
    ''' </summary>
    Public Sub MonitorSNMPWindows_CPU_Mem()

        Try

            ' The timestamp is built from the local clock's month, day, culture-formatted long
            ' time and year through DateToUtc.
            Dim mMonUTCTime As Long = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToLongTimeString(), Date.Now.Year)
            Dim mCpuUsage As Long

            '' '' Get CPU usage
            mCpuUsage = snmpClient.getSNMPWindowsCPU1Min(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion)

            Dim mMemUsed As Long = snmpClient.getSNMPWindowsMemUsed(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
            Dim mMemTotal As Long = snmpClient.getSNMPWindowsMemTotal(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion)

            ' Free memory is clamped at 0. Example: total 4,000 and used 4,100 give LastmemFreeVal
            ' 0, not -100.
            If mMemTotal = 0 And mMemUsed = 0 Then
                DeviceConfiguration.LastmemFreeVal = 0
            Else
                If mMemTotal < mMemUsed Then
                    DeviceConfiguration.LastmemFreeVal = 0
                Else
                    DeviceConfiguration.LastmemFreeVal = (mMemTotal - mMemUsed)
                End If
            End If

            DeviceConfiguration.LastmemUsedVal = (mMemUsed)


            ' CType to Integer throws OverflowException for values outside the Integer range, and
            ' the Catch logs it.
            DeviceConfiguration.LastCPUUsedVal = CType(mCpuUsage, Integer)

            ' Rows are keyed by INET_ATON of the device address and by the timestamp built above.
            ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(mMonUTCTime, INET_ATON(IPAddress), CType(mCpuUsage, Integer))

            ' The free figure written here is the raw difference, not the clamped LastmemFreeVal.
            ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(mMonUTCTime, INET_ATON(IPAddress), mMemUsed, mMemTotal - mMemUsed, 0)
        Catch e As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPWindows_CPU_Mem ", e.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Polls CPU for one monitor. A failure in the bucket update is ignored so the status is
    ''' still written; any other failure, including snmpClient being Nothing, sets Status 0 with
    ''' the message.
    ''' </summary>
    Public Sub MonitorSNMPWindows_CPU(ByVal snmpconf As PelbeVel.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Try

            Dim mCpuUsage As Long

            '' '' Get CPU usage
            mCpuUsage = snmpClient.getSNMPWindowsCPU1Min(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion)

            ' The device record is updated before the statistics row and the bucket, so it keeps
            ' the value even if a later step fails.
            DeviceConfiguration.LastCPUUsedVal = CType(mCpuUsage, Integer)

            ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(IPAddress), CType(mCpuUsage, Integer))

            Try
                Dim mCPUDataBucket As DataBucket
                ' DataBucketKeyExist returns the existing bucket or Nothing. The existing one is
                ' updated in place, so each monitor keeps one TOTALCPUUSAGE bucket.
                mCPUDataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALCPUUSAGE")
                If Not IsNothing(mCPUDataBucket) Then
                    mCPUDataBucket.Val = mCpuUsage
                    mCPUDataBucket.DateTimeUTC = StatTime
                Else
                    Dim mNewDataBucket As New DataBucket
                    mNewDataBucket.Key = "TOTALCPUUSAGE"
                    mNewDataBucket.Description = "Total CPU Usage in %"
                    mNewDataBucket.MonType = MonitorType.CPU
                    mNewDataBucket.Val = mCpuUsage
                    mNewDataBucket.DateTimeUTC = StatTime
                    mNewDataBucket.Legend = "%"
                    snmpconf.DataBuckets.Add(mNewDataBucket)
                End If
            Catch ex As Exception

            End Try


            snmpconf.Status = 1
            snmpconf.StatusText = "OK"
            snmpconf.LastValue = mCpuUsage
            ' Example: a CPU value of 42 shows "Used 42%", and LastValue becomes 42.
            snmpconf.LastTextValue = "Used " & CType(mCpuUsage, String) & "%"

            Dim mMonCounter As Integer = 0

            ' Uses the fixed key "CPUMONITOR" with no monitor ID, unlike the process and memory
            ' pollers.
            mMonCounter = LogMessageEventCollection.Find("CPUMONITOR")
            If mMonCounter >= 0 Then
                Dim mLogMessageEvent As New PelbeVel.mLogMessageEventAction
                mLogMessageEvent = LogMessageEventCollection.Item(mMonCounter)
                ' The threshold check compares the raw CPU percentage, and its returned
                ' configuration replaces snmpconf.
                snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, mCpuUsage, DeviceConfiguration, StatTime, mLogMessageEvent)
            End If


            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch e As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPWindows_CPU ", e.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = e.Message
            snmpconf.LastTextValue = ""
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub

    ''' <summary>
    ''' Reads used and total bytes and derives free bytes and both percentages. It then updates the
    ''' device record, the statistics table and five data buckets, and finally sets the status, runs
    ''' the threshold check on free bytes and saves.
    ''' </summary>
    Public Sub MonitorSNMPWindows_Mem(snmpconf As PelbeVel.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Try
            Dim mMemPercentUsed As Long = 0
            Dim mMemPercentFree As Long = 0

            Dim mMemUsed As Long = snmpClient.getSNMPWindowsMemUsed(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
            Dim mMemTotal As Long = snmpClient.getSNMPWindowsMemTotal(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
            Dim mFreeMem As Long = mMemTotal - mMemUsed
            ' "/" gives a Double that is rounded to even when assigned to Long. Example:
            ' 3,221,225,472 used of 8,589,934,592 gives 37.5, so 38% used, and 62.5, so 62% free.
            ' A total of 0 gives NaN or Infinity, the conversion throws, and the outer Catch sets
            ' Status 0.
            mMemPercentUsed = (mMemUsed / mMemTotal * 100)
            mMemPercentFree = (mFreeMem / mMemTotal * 100)

            ' Only the device record's free value is clamped at 0; mFreeMem, used for the buckets
            ' and the status, is not.
            If mMemTotal = 0 And mMemUsed = 0 Then
                DeviceConfiguration.LastmemFreeVal = 0
            Else
                If mMemTotal < mMemUsed Then
                    DeviceConfiguration.LastmemFreeVal = 0
                Else
                    DeviceConfiguration.LastmemFreeVal = (mMemTotal - mMemUsed)
                End If
            End If

            DeviceConfiguration.LastmemUsedVal = (mMemUsed)


            ' As in MonitorSNMPWindows_CPU_Mem, the statistics row gets total minus used without
            ' the clamp.
            ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(IPAddress), mMemUsed, mMemTotal - mMemUsed, 0)

            ' Each bucket is handled in its own Try, so one failure skips neither the other
            ' buckets nor the status.
            Try
                Dim mMemTotalDataBucket As DataBucket
                mMemTotalDataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZEMEMORY")
                If Not IsNothing(mMemTotalDataBucket) Then
                    mMemTotalDataBucket.Val = mMemTotal
                    mMemTotalDataBucket.DateTimeUTC = StatTime
                Else
                    Dim mNewDataBucket As New DataBucket
                    mNewDataBucket.Key = "TOTALSIZEMEMORY"
                    mNewDataBucket.Description = "Total Memory size in Bytes"
                    mNewDataBucket.MonType = MonitorType.MEMORY
                    mNewDataBucket.Val = mMemTotal
                    mNewDataBucket.DateTimeUTC = StatTime
                    mNewDataBucket.Legend = "Bytes"
                    snmpconf.DataBuckets.Add(mNewDataBucket)
                End If
            Catch ex As Exception

            End Try


            Try
                Dim mMemFreeDataBucket As DataBucket
                mMemFreeDataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORY")
                If Not IsNothing(mMemFreeDataBucket) Then
                    mMemFreeDataBucket.Val = mFreeMem
                    mMemFreeDataBucket.DateTimeUTC = StatTime
                Else
                    Dim mNewDataBucket As New DataBucket
                    mNewDataBucket.Key = "FREEMEMORY"
                    mNewDataBucket.Description = "Free Memory in Bytes"
                    mNewDataBucket.MonType = MonitorType.MEMORY
                    mNewDataBucket.Val = mFreeMem
                    mNewDataBucket.DateTimeUTC = StatTime
                    mNewDataBucket.Legend = "Bytes"
                    snmpconf.DataBuckets.Add(mNewDataBucket)
                End If
            Catch ex As Exception

            End Try

            Try
                Dim mMemFreeDataBucket As DataBucket
                mMemFreeDataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORYPERCENT")
                If Not IsNothing(mMemFreeDataBucket) Then
                    mMemFreeDataBucket.Val = mMemPercentFree
                    mMemFreeDataBucket.DateTimeUTC = StatTime
                Else
                    Dim mNewDataBucket As New DataBucket
                    mNewDataBucket.Key = "FREEMEMORYPERCENT"
                    mNewDataBucket.Description = "Free Memory in Percent"
                    mNewDataBucket.MonType = MonitorType.MEMORY
                    mNewDataBucket.Val = mMemPercentFree
                    mNewDataBucket.DateTimeUTC = StatTime
                    mNewDataBucket.Legend = "%"
                    snmpconf.DataBuckets.Add(mNewDataBucket)
                End If
            Catch ex As Exception

            End Try


            Try
                Dim mMemUsedDataBucket As DataBucket
                mMemUsedDataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORY")
                If Not IsNothing(mMemUsedDataBucket) Then
                    mMemUsedDataBucket.Val = mMemUsed
                    mMemUsedDataBucket.DateTimeUTC = StatTime
                Else
                    Dim mNewDataBucket As New DataBucket
                    mNewDataBucket.Key = "USEDMEMORY"
                    mNewDataBucket.Description = "Used Memory in Bytes"
                    mNewDataBucket.MonType = MonitorType.MEMORY
                    mNewDataBucket.Val = mMemUsed
                    mNewDataBucket.DateTimeUTC = StatTime
                    mNewDataBucket.Legend = "Bytes"
                    snmpconf.DataBuckets.Add(mNewDataBucket)
                End If
            Catch ex As Exception

            End Try

            Try
                Dim mMemUsedDataBucket As DataBucket
                mMemUsedDataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORYPERCENT")
                If Not IsNothing(mMemUsedDataBucket) Then
                    mMemUsedDataBucket.Val = mMemPercentUsed
                    mMemUsedDataBucket.DateTimeUTC = StatTime
                Else
                    Dim mNewDataBucket As New DataBucket
                    mNewDataBucket.Key = "USEDMEMORYPERCENT"
                    mNewDataBucket.Description = "Used Memory in Percent"
                    mNewDataBucket.MonType = MonitorType.MEMORY
                    mNewDataBucket.Val = mMemPercentUsed
                    mNewDataBucket.DateTimeUTC = StatTime
                    mNewDataBucket.Legend = "%"
                    snmpconf.DataBuckets.Add(mNewDataBucket)
                End If
            Catch ex As Exception

            End Try


            snmpconf.Status = 1
            snmpconf.StatusText = "OK"
            ' LastValue holds free bytes, and the threshold check below is compared against this
            ' same figure.
            snmpconf.LastValue = mFreeMem
            Try
                ' The unit is chosen by free memory over 999 MB, the figure shown. Example:
                ' 2,147,483,648 bytes free shows "Free 2.00 GB". ToString("0.00") uses the
                ' current culture's decimal separator.
                If mFreeMem / 1024 / 1024 > 999 Then
                    snmpconf.LastTextValue = "Used " & CType(mMemPercentUsed, String) & "% - Free " & (mFreeMem / 1024 / 1024 / 1024).ToString("0.00") & " GB of " & mdSyslogFunctions.CalcBytesShortSizeDescr(mMemTotal)
                    snmpconf.LastValue = mFreeMem
                Else
                    snmpconf.LastTextValue = "Used " & CType(mMemPercentUsed, String) & "% - Free " & (mFreeMem / 1024 / 1024).ToString("0.00") & " MB of " & mdSyslogFunctions.CalcBytesShortSizeDescr(mMemTotal)
                    snmpconf.LastValue = mFreeMem
                End If
            Catch ex As Exception
                ' A formatting failure is only logged. Status 1 and "OK" are still saved, with
                ' LastTextValue left unchanged.
                RaiseEvent WriteToErrorLog("SNMPStatistics - Memory - calculate percentused and MB/GB " & IPAddress & " ", ex.Message)
            End Try

            Dim mMonCounter As Integer = 0
            ' The event action is looked up per monitor, by "MEMORYMONITOR_" plus the monitor ID.
            mMonCounter = LogMessageEventCollection.Find("MEMORYMONITOR_" & snmpconf.MonitorID)
            If mMonCounter >= 0 Then
                Dim mLogMessageEvent As New PelbeVel.mLogMessageEventAction
                mLogMessageEvent = LogMessageEventCollection.Item(mMonCounter)
                ' The threshold is tested against free bytes, not against either percentage.
                snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, mFreeMem, DeviceConfiguration, StatTime, mLogMessageEvent)
            End If

            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch e As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPWindows_Mem", e.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = e.Message
            snmpconf.LastTextValue = ""
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try

    End Sub

End Class
