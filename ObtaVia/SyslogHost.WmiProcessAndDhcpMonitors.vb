' Polls agentless monitors for a device and records each outcome on the SNMPMonitorConfiguration
' passed in. WMI custom, process and process-count monitors go through a shared WMIAgent, while
' Windows DHCP scope usage and failover status come from PowerShellMonitors queries. Each public
' method takes the monitor configuration and a statistics time, then fetches the value and writes
' a data row through ServerDBlog.SNMP_AddMonitorData where it has one. It then upserts keyed
' DataBuckets on the configuration, runs a threshold check when LogMessageEventCollection holds a
' matching entry, and persists the result with SNMP_UpdateMonitorStatus. The WMIAgent field is
' created by whichever WMI method runs first and then reused, and errors are logged through
' WriteToErrorLog and turned into Status 0 with the error text.
Imports FGReport
Imports FGServerCommGeneral
Imports PelbeVel
Imports PelbeVel.mdIntegration

Partial Public Class SyslogHost

#Region "Process WMI Based monitors"

    'Wrapper for WMI Based agent less monitors

    Public Sub MonitorWMI_Custom(snmpconf As PelbeVel.SNMPMonitorConfiguration, StatTime As Long)

        ' Runs a custom WMI class and instance query for the monitor. Only devices whose
        ' DeviceType is "EVTLOG" are handled. For any other type the method returns without
        ' touching snmpconf or the database, so no status is written for that run.
        Try
            If DeviceConfiguration.DeviceType = "EVTLOG" Then
                'IF WMIAGENT device 
                'Connect ! 
                'Get data
                'check status
                Try
                    ' WMIAgent is shared by every WMI monitor method here, and this null check
                    ' means it is built and its seven events wired only on first use. Wiring on
                    ' every call would attach duplicate handlers, and each event would then be
                    ' delivered several times.
                    If (IsNothing(WMIAgent)) Then
                        ' The agent is built from the device's WMI credentials, the host IPAddress
                        ' and the WMIAgentLessEventLog setting.
                        WMIAgent = New NSWMI.WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)

                        AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                        AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                        AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                        AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                        AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                        AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                        AddHandler WMIAgent.WMIDebug, AddressOf WMIDebugHandler
                    End If

                    ' On the connected path the statistics time is stamped on the configuration
                    ' before the query is handed to the agent. This method writes no status on
                    ' this path itself.
                    If WMIAgent.IsConnected Then
                        snmpconf.MonitorUTCTime = StatTime
                        WMIAgent.WMIgetDataFromClassAndInstance(snmpconf)
                    Else
                        ' When the agent is not connected, a null data row is saved and the
                        ' monitor is marked down with the agent's LoginStatus as the reason.
                        ' RunFirstTime is cleared before SaveMonitorNullDataFromAgent runs, so
                        ' that call already sees it as False.
                        snmpconf.MonitorUTCTime = StatTime
                        snmpconf.RunFirstTime = False

                        SaveMonitorNullDataFromAgent(snmpconf)
                        snmpconf.Status = 0
                        snmpconf.StatusText = WMIAgent.LoginStatus
                        snmpconf.LastTextValue = ""
                        ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    End If
                Catch ex As Exception
                    ' Exceptions here are logged and also mark the monitor as failed.
                    RaiseEvent WriteToErrorLog("SnmpStatistics - Monitor Type = Custom - Monagent = WMI IP : " & DeviceConfiguration.IPAddress, ex.Message)
                    ' LastTextValue is blanked so that no earlier reading is left next to the
                    ' error text.
                    snmpconf.Status = 0
                    snmpconf.StatusText = ex.Message
                    snmpconf.LastTextValue = ""
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                End Try


            End If
        Catch ex As Exception
            ' The outer handler catches what escapes the inner block, including a failing status
            ' write inside the inner Catch. If the status write fails again here, the exception
            ' leaves the method.
            RaiseEvent WriteToErrorLog("Error in MonitorWMI_Custom", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try

    End Sub

    ''' <summary>
    ''' Follows the same flow as MonitorWMI_Custom but with two guards: the monitor's MonAgentType
    ''' must be WMI and the device type must be "EVTLOG", otherwise nothing is written. On a
    ''' connected agent the work is delegated to WMIgetProcessData.
    ''' </summary>
    Public Sub MonitorWMI_Process(snmpconf As PelbeVel.SNMPMonitorConfiguration, StatTime As Long)

        Try
            If snmpconf.MonAgentType = PelbeVel.MonitorAgentType.WMI Then
                If DeviceConfiguration.DeviceType = "EVTLOG" Then
                    'IF WMIAGENT device 
                    'Connect ! 
                    'Get data
                    'check status
                    Try
                        If (IsNothing(WMIAgent)) Then
                            WMIAgent = New NSWMI.WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)

                            AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                            AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                            AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                            AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                            AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                            AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                            AddHandler WMIAgent.WMIDebug, AddressOf WMIDebugHandler
                        End If

                        If WMIAgent.IsConnected Then

                            snmpconf.MonitorUTCTime = StatTime
                            WMIAgent.WMIgetProcessData(snmpconf)


                        Else
                            ' The disconnected path mirrors the custom monitor: it writes a null
                            ' data row and sets Status 0 with the agent's LoginStatus as the
                            ' reason.
                            snmpconf.MonitorUTCTime = StatTime
                            snmpconf.RunFirstTime = False

                            SaveMonitorNullDataFromAgent(snmpconf)
                            snmpconf.Status = 0
                            snmpconf.StatusText = WMIAgent.LoginStatus
                            snmpconf.LastTextValue = ""
                            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                        End If
                    Catch ex As Exception
                        RaiseEvent WriteToErrorLog("SnmpStatistics - Monitor Type = Process - Monagent = WMI IP : " & DeviceConfiguration.IPAddress, ex.Message)
                        ' As in the custom monitor, a failure here also marks the monitor as
                        ' failed.
                        snmpconf.Status = 0
                        snmpconf.StatusText = ex.Message
                        snmpconf.LastTextValue = ""
                        ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                    End Try


                End If
            End If
        Catch ex As Exception
            ' Reached for errors outside the inner block, such as reading MonAgentType or
            ' DeviceConfiguration, and for a status write that fails in the inner Catch.
            RaiseEvent WriteToErrorLog("Error in MonitorWMI_Process ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try

    End Sub

    ''' <summary>
    ''' Unlike the two methods above, this one checks neither the device type nor the agent type. It
    ''' reads a single number directly: WMIgetProcessCount receives snmpconf.OID, and its return
    ''' value decides which branch runs.
    ''' </summary>
    Public Sub MonitorWMI_ProcessCount(snmpconf As PelbeVel.SNMPMonitorConfiguration, StatTime As Long)

        Try
            ' MonValue starts at 0, so the disconnected branch below records a zero value.
            Dim MonValue As Integer = 0
            'IF WMIAGENT device 
            If IsNothing(WMIAgent) Then
                WMIAgent = New NSWMI.WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)

                AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                AddHandler WMIAgent.WMIDebug, AddressOf WMIDebugHandler
            End If

            If WMIAgent.IsConnected Then
                MonValue = WMIAgent.WMIgetProcessCount(snmpconf.OID)

                ' The count has three outcomes. Any value of 0 or more is a reading, and -1 means
                ' no data. Any other negative value falls into the empty Else, which leaves status
                ' and data untouched for this run.
                If MonValue >= 0 Then
                    ' A reading is stored against snmpconf.Device at StatTime. Throughout this
                    ' file, the sixth argument of SNMP_AddMonitorData is 0 on success paths and
                    ' 100 on failure paths.
                    ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, MonValue, "", 0, 0)
                    'Add
                    Try
                        ' Upserts the PROCESSCOUNT bucket: a bucket found under the key is updated
                        ' in place, and when Nothing comes back a new one is appended. Errors here
                        ' are swallowed so the status update below still runs.
                        Dim DataBucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "PROCESSCOUNT")
                        If Not IsNothing(DataBucket) Then
                            'Exists
                            DataBucket.Val = MonValue
                            DataBucket.DateTimeUTC = StatTime

                        Else
                            Dim newDataBucket As New DataBucket
                            newDataBucket.Key = "PROCESSCOUNT"
                            newDataBucket.Description = "Total Process Count - " & snmpconf.OID
                            newDataBucket.MonType = MonitorType.PROCESSCOUNT
                            newDataBucket.Val = MonValue
                            newDataBucket.DateTimeUTC = StatTime
                            newDataBucket.Legend = "Nr"
                            snmpconf.DataBuckets.Add(newDataBucket)
                        End If
                    Catch ex As Exception

                    End Try


                    ' Status and both last values are set before the threshold check, so the
                    ' checker receives the fresh reading.
                    snmpconf.Status = 1
                    snmpconf.StatusText = "OK"
                    snmpconf.LastValue = MonValue.ToString
                    snmpconf.LastTextValue = MonValue.ToString

                    Dim foundIndex As Integer = 0
                    'Threshold
                    foundIndex = LogMessageEventCollection.Find("PROCESSCOUNTMONITOR_" & snmpconf.MonitorID)
                    If foundIndex >= 0 Then
                        Dim lme As New PelbeVel.mLogMessageEventAction
                        lme = LogMessageEventCollection.Item(foundIndex)

                        ' checkSystemMonitorThreshold returns the configuration that replaces
                        ' snmpconf. Whatever it sets is therefore what SNMP_UpdateMonitorStatus
                        ' writes below.
                        snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, MonValue, DeviceConfiguration, StatTime, lme)
                    Else
                        'No monitor found!
                    End If

                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                ElseIf MonValue = -1 Then
                    'Nodata found etc
                    ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, MonValue, "", 100, 0)
                    ' When there is no data, a row carrying -1 has already been written with
                    ' marker 100, and the monitor goes down with a fixed reason.
                    snmpconf.Status = 0
                    snmpconf.StatusText = "No data retrieved"
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Else

                End If
            Else
                'WMIAgent "Disconnected from device..."
                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, MonValue, "", 100, 0)
                ' For a disconnected agent, a zero row is written because MonValue was never
                ' assigned, and the reason is the agent's LoginStatus. The agent object is kept
                ' and reused on the next call.
                snmpconf.Status = 0
                snmpconf.StatusText = WMIAgent.LoginStatus
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            End If

        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorWMI_ProcessCount ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try

    End Sub
#End Region

#Region "PowerShell Monitors"
    ''' <summary>
    ''' Reads Windows DHCP scope usage over PowerShell using the device's WMI credentials, and
    ''' reports the count of free addresses as the monitored value.
    ''' </summary>
    Public Sub MonitorPowershell_WindowsDHCP(snmpconf As PelbeVel.SNMPMonitorConfiguration, StatTime As Long)
        Dim snmpResults As PelbeVel.SNMP_Data

        ' Data rows in this method are stamped with the current local clock converted through
        ' DateToUtc, not with StatTime. StatTime is used only for the buckets and the threshold
        ' check.
        Dim shutdownDateTime As Long = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToLongTimeString, Date.Now.Year)


        ' Any exception below is logged and marks the monitor as failed.
        Try
            ' Without credentials the PowerShell query is not attempted. A zero row is written,
            ' the monitor is marked down, and the method exits early.
            If IsNothing(DeviceConfiguration.CredentialWMI) Then
                RaiseEvent WriteToErrorLog("SNMPStatistics - DHCP", "Error No WMI Credentials applied, apply credentials in Device Properties")

                'Save Data
                ServerDBlog.SNMP_AddMonitorData(mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), shutdownDateTime, snmpconf.MonitorID, 0, 0, 100, 0)

                'Update Monitor status
                snmpconf.Status = 0
                snmpconf.StatusText = "No WMI Credentials applied, apply credentials in Device Properties"
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            ' The result is either Nothing, a result with Status False, or a result whose Value
            ' holds the used count at index 0 and the free count at index 1. A result with fewer
            ' than two values throws, and the outer Catch handles it.
            snmpResults = PowerShellMonitors.getDHCPUsage_PowerShell(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialWMI, snmpconf)

            If Not IsNothing(snmpResults) Then
                If snmpResults.Status = True Then
                    Dim UsedAddress As Long
                    Dim FreeAddress As Long
                    Dim totalAddresses As Long

                    'we got a result
                    UsedAddress = snmpResults.Value(0)
                    FreeAddress = snmpResults.Value(1)
                    ' The total is derived rather than queried; for example, 150 used and 50 free
                    ' give 200, and LastTextValue then becomes "Free Addresses 50 - of 200".
                    totalAddresses = FreeAddress + UsedAddress

                    'Save Data
                    ServerDBlog.SNMP_AddMonitorData(mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), shutdownDateTime, snmpconf.MonitorID, FreeAddress, FreeAddress, 0, snmpResults.ResponseTime)
                    'Add Response Data to Buckets here
                    Try
                        ' Three buckets are upserted the same way: total, free and used addresses,
                        ' each stamped with StatTime. Each sits in its own Try, so a failure in
                        ' one does not stop the others or the status update.
                        Dim DataBucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALDHCPADDR")
                        If Not IsNothing(DataBucket) Then
                            'Exists
                            DataBucket.Val = totalAddresses
                            DataBucket.DateTimeUTC = StatTime

                        Else
                            Dim newDataBucket As New DataBucket
                            newDataBucket.Key = "TOTALDHCPADDR"
                            newDataBucket.Description = "Total Addreses in DHCP Scope"
                            newDataBucket.MonType = MonitorType.TOTALDHCPADDR
                            newDataBucket.Val = totalAddresses
                            newDataBucket.DateTimeUTC = StatTime
                            newDataBucket.Legend = "Addresses"
                            snmpconf.DataBuckets.Add(newDataBucket)
                        End If
                    Catch ex As Exception

                    End Try

                    Try
                        Dim DataBucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREEDHCPADDR")
                        If Not IsNothing(DataBucket) Then
                            'Exists
                            DataBucket.Val = FreeAddress
                            DataBucket.DateTimeUTC = StatTime

                        Else
                            'not available create!
                            Dim newDataBucket As New DataBucket
                            newDataBucket.Key = "FREEDHCPADDR"
                            newDataBucket.Description = "Free Addresses in Scope"
                            newDataBucket.MonType = MonitorType.TOTALDHCPADDR
                            newDataBucket.Val = FreeAddress
                            newDataBucket.DateTimeUTC = StatTime
                            newDataBucket.Legend = "Addresses"
                            snmpconf.DataBuckets.Add(newDataBucket)
                        End If
                    Catch ex As Exception

                    End Try

                    Try
                        Dim DataBucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDDHCPADDR")
                        If Not IsNothing(DataBucket) Then
                            'Exists
                            DataBucket.Val = UsedAddress
                            DataBucket.DateTimeUTC = StatTime

                        Else
                            'not availabe create!
                            Dim newDataBucket As New DataBucket
                            newDataBucket.Key = "USEDDHCPADDR"
                            newDataBucket.Description = "Used Addresses in Scope"
                            newDataBucket.MonType = MonitorType.TOTALDHCPADDR
                            newDataBucket.Val = UsedAddress
                            newDataBucket.DateTimeUTC = StatTime
                            newDataBucket.Legend = "Addresses"
                            snmpconf.DataBuckets.Add(newDataBucket)
                        End If
                    Catch ex As Exception

                    End Try


                    'Update Monitor status
                    snmpconf.Status = 1
                    ' The free count is the monitor's value: it goes into LastValue and is the
                    ' number the threshold check compares.
                    snmpconf.StatusText = snmpResults.StatusText
                    snmpconf.LastValue = FreeAddress
                    snmpconf.LastTextValue = "Free Addresses " & FreeAddress & " - of " & totalAddresses
                    snmpconf.LastValue = FreeAddress


                    ' The threshold key is "DHCPMONITOR_" followed by the monitor ID, for example
                    ' "DHCPMONITOR_7". When no entry matches, the status set above is saved as is.
                    Dim foundIndex As Integer = 0
                    'Threshold
                    foundIndex = LogMessageEventCollection.Find("DHCPMONITOR_" & snmpconf.MonitorID)
                    If foundIndex >= 0 Then
                        Dim lme As New PelbeVel.mLogMessageEventAction
                        lme = LogMessageEventCollection.Item(foundIndex)

                        snmpconf = checkSystemMonitorThreshold(snmpconf, FreeAddress, DeviceConfiguration, StatTime, lme)
                    Else
                        'No monitor found!
                    End If

                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                ElseIf snmpResults.Status = False Then
                    ' No data 
                    RaiseEvent WriteToErrorLog("SNMPStatistics - DHCP", "Error : " & snmpResults.StatusText)

                    'Save Data
                    ServerDBlog.SNMP_AddMonitorData(mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), shutdownDateTime, snmpconf.MonitorID, 0, 0, 100, 0)

                    'Update Monitor status
                    snmpconf.Status = 0
                    ' On a failed query a zero row with marker 100 has already been written, and
                    ' the query's own StatusText becomes the reason. By contrast, the Nothing
                    ' branch below only updates the status and writes no data row.
                    snmpconf.StatusText = snmpResults.StatusText
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                End If
            Else
                'No data retrieved 
                RaiseEvent WriteToErrorLog("SNMPStatistics - DHCP ", "No data retrieved")
                snmpconf.Status = 0
                snmpconf.StatusText = "No data retrieved"
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            End If

        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorPowershell_WindowsDHCP ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub

    ''' <summary>
    ''' Has the same structure as the DHCP usage monitor, but the value is text. The failover state
    ''' from getDHCPUServerFailoverStatus_PowerShell is mapped to a number, and the state text is
    ''' passed to the string-based threshold handler.
    ''' </summary>
    Public Sub MonitorPowershell_WindowsDHCPFailoverStatus(snmpconf As PelbeVel.SNMPMonitorConfiguration, StatTime As Long)
        Dim snmpResults As PelbeVel.SNMP_Data

        Dim shutdownDateTime As Long = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToLongTimeString, Date.Now.Year)


        ' Any exception below is logged and marks the monitor as failed.
        Try
            If IsNothing(DeviceConfiguration.CredentialWMI) Then
                RaiseEvent WriteToErrorLog("SNMPStatistics - Windows DHCP Failover Status", "Error No WMI Credentials applied, apply credentials in Device Properties")

                'Save Data
                ServerDBlog.SNMP_AddMonitorData(mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), shutdownDateTime, snmpconf.MonitorID, 0, "Monitor Error", 100, 0)

                'Update Monitor status
                snmpconf.Status = 0
                snmpconf.StatusText = "No WMI Credentials applied, apply credentials in Device Properties"
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            ' Value(0) holds the failover state and Value(1) a second state string. Both are read
            ' with ToString, so a result with fewer than two values throws into the outer Catch.
            snmpResults = PowerShellMonitors.getDHCPUServerFailoverStatus_PowerShell(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialWMI, snmpconf)

            If Not IsNothing(snmpResults) Then
                If snmpResults.Status = True Then
                    Dim FailoverStatusTxt As String
                    Dim FailoverStatus As Integer

                    Dim HAStateTxt As String

                    'we got a result
                    FailoverStatusTxt = snmpResults.Value(0).ToString()
                    HAStateTxt = snmpResults.Value(1).ToString()

                    'Check State Value
                    If FailoverStatusTxt = "Normal" Then
                        ' Only the text "Normal" maps to 1 with marker 0; every other state maps
                        ' to 0 with marker 100. In both cases the state text itself goes into the
                        ' row's text field.
                        FailoverStatus = 1
                        ServerDBlog.SNMP_AddMonitorData(mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), shutdownDateTime, snmpconf.MonitorID, FailoverStatus, FailoverStatusTxt, 0, snmpResults.ResponseTime)
                    Else
                        FailoverStatus = 0
                        ServerDBlog.SNMP_AddMonitorData(mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), shutdownDateTime, snmpconf.MonitorID, FailoverStatus, FailoverStatusTxt, 100, snmpResults.ResponseTime)
                    End If

                    'Add Response Data to Buckets here
                    Try
                        ' The DHCPFAILOVERSTATUS bucket keeps both the state text and its 1 or 0
                        ' mapping, and is updated in place or appended like the other buckets.
                        Dim DataBucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "DHCPFAILOVERSTATUS")
                        If Not IsNothing(DataBucket) Then
                            'Exists
                            DataBucket.TextVal = FailoverStatusTxt
                            DataBucket.DateTimeUTC = StatTime
                            DataBucket.Val = FailoverStatus
                        Else
                            'not availabe create!
                            Dim newDataBucket As New DataBucket
                            newDataBucket.Key = "DHCPFAILOVERSTATUS"
                            newDataBucket.Description = "DHCP Failover Status"
                            newDataBucket.MonType = MonitorType.DHCPFAILOVERSTATUS
                            newDataBucket.TextVal = FailoverStatusTxt
                            newDataBucket.Val = FailoverStatus
                            newDataBucket.DateTimeUTC = StatTime
                            newDataBucket.Legend = "Status"
                            snmpconf.DataBuckets.Add(newDataBucket)
                        End If
                    Catch ex As Exception

                    End Try

                    'Update Monitor status
                    snmpconf.Status = 1
                    ' Status is set to 1 whenever the query succeeded, whatever the failover
                    ' state. LastTextValue keeps the raw state, and LastValue keeps the mapped
                    ' number.
                    snmpconf.StatusText = snmpResults.StatusText
                    snmpconf.LastTextValue = FailoverStatusTxt
                    snmpconf.LastValue = FailoverStatus

                    ' The threshold key is "DHCPFAILOVERSTATUSMONITOR_" followed by the monitor
                    ' ID. The checker receives FailoverStatusTxt, not the numeric mapping.
                    Dim foundIndex As Integer = 0
                    'Threshold
                    foundIndex = LogMessageEventCollection.Find("DHCPFAILOVERSTATUSMONITOR_" & snmpconf.MonitorID)
                    If foundIndex >= 0 Then
                        Dim lme As New PelbeVel.mLogMessageEventAction
                        lme = LogMessageEventCollection.Item(foundIndex)

                        snmpconf = checkStringBasedMonitorThreshold(snmpconf, FailoverStatusTxt, DeviceConfiguration, StatTime, lme)
                    Else
                        'No monitor found!
                    End If

                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                ElseIf snmpResults.Status = False Then
                    ' No data 
                    RaiseEvent WriteToErrorLog("SNMPStatistics - MonitorPowershell_WindowsDHCPFailoverStatus", "Error : " & snmpResults.StatusText)

                    'Write no database
                    ServerDBlog.SNMP_AddMonitorData(mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), shutdownDateTime, snmpconf.MonitorID, 0, "", 100, 0)

                    'Update Monitor status
                    snmpconf.Status = 0
                    ' For a failed query, a zero row with empty text and marker 100 has already
                    ' been written above, and the query's StatusText becomes the reason.
                    snmpconf.StatusText = snmpResults.StatusText
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                End If
            Else
                'No data retrieved 
                RaiseEvent WriteToErrorLog("SNMPStatistics - MonitorPowershell_WindowsDHCPFailoverStatus ", "No data retrieved")
                ' A Nothing result writes no data row; only the status is marked down.
                snmpconf.Status = 0
                snmpconf.StatusText = "No data retrieved"
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            End If

        Catch ex As Exception
            ' Covers everything above, including the Value reads and the data row writes.
            RaiseEvent WriteToErrorLog("Error in MonitorPowershell_WindowsDHCPFailoverStatus ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try

    End Sub
#End Region


End Class
