' SnmpStatistics runs one polling pass for a single device, and UpdateLogMessageCount keeps a
' tally of how often each distinct log message occurs. SnmpStatistics stops early when SNMP is
' disabled or when the device uses an agent. Otherwise it does real work only for devices whose
' status is Up. In that case it checks SNMP uptime, polls interfaces and the monitor collection,
' and then walks SNMPMonitorConfigurationCollection in up to four separate passes (WMI, ports,
' VMware, VM host). Each pass picks out its own monitor types, stamps them with a fresh datepart
' and logs its elapsed time. UpdateLogMessageCount either increments an existing entry in
' LogMessageCount or appends a new one.
Imports PelbeVel
Imports NSSnmpInfo
Imports NSC
Imports NSS
Imports System.Threading
Imports FGReport

Imports Microsoft.VisualBasic
Imports System
Imports System.Net
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Collections.Generic

Partial Public Class SyslogHost





    Sub SnmpStatistics(State As Object)
        Dim sw As Stopwatch
        Dim datepart As Long

        Try

            ' A device with SNMP disabled is only marked NotManaged, and nothing else in the pass
            ' runs for it.
            If DeviceConfiguration.State = DeviceState.SNMPDisable Then
                DeviceConfiguration.Status = DeviceStatus.NotManaged
                Exit Sub
            End If

            ' Agent-enabled devices get only the monitor collection, and only when an agent ID, an
            ' SNMP credential ID and a credential object are all present. The Exit Sub below runs
            ' either way, so none of the WMI, port or VMware passes further down ever run for
            ' agent devices.
            If DeviceConfiguration.AgentEnabled Then
                If Not String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                    If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialSNMP_ID) Then
                        If Not IsNothing(DeviceConfiguration.CredentialSNMP) Then
                            MonitorSNMP_MonitorCollection()
                        End If
                    End If
                End If
                Exit Sub
            End If

            ' All remaining work happens only for devices that are Up. The Down and NotManaged
            ' branches at the end take no action.
            If DeviceConfiguration.Status = DeviceStatus.Up Then
                ' The WMI, port, VMware and VM host passes further down sit inside this If,
                ' despite their indentation. Turning off SNMP statistics therefore skips them too,
                ' but a missing SNMP credential skips only the uptime and interface block.
                If DeviceConfiguration.StatisticsEnableSNMP Then
                    If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialSNMP_ID) Then
                        If Not IsNothing(DeviceConfiguration.CredentialSNMP) Then
                            ' The timestamp is written before the uptime request, so it records
                            ' when an attempt was made, not when one succeeded.
                            DeviceConfiguration.SNMPLastStatisticsDatetime = System.DateTime.Now.ToString
                            Dim returnSNMPUptime As PelbeVel.SNMP_Data
                            ' With no network agent ID the uptime is queried directly from the
                            ' device. Otherwise the query goes through the named network agent,
                            ' using the standard sysUpTime.0 OID.
                            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                                returnSNMPUptime = snmpClient.SNMPUptimeWithResponse(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, "", DeviceConfiguration.AvailabilityTimeout, 2, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                            Else
                                ' If the agent is not registered, a failed SNMP_Data is built by
                                ' hand, so the outcome is logged the same way as a device that did
                                ' not answer.
                                If NetworkAgentService.NetworkAgentExist(DeviceConfiguration.NetworkAgentID) Then
                                    returnSNMPUptime = NetworkAgentService.NetworkAgent_SNMPGet(DeviceConfiguration.NetworkAgentID, DeviceConfiguration.IPAddress, "1.3.6.1.2.1.1.3.0", DeviceConfiguration.CredentialSNMP, DeviceConfiguration.AvailabilityTimeout)
                                Else
                                    returnSNMPUptime = New PelbeVel.SNMP_Data
                                    returnSNMPUptime.Status = False
                                End If
                            End If
                            ' A null result and a result with Status False write the same log
                            ' line. The uptime result is not used beyond this check, and the pass
                            ' continues in either case.
                            If IsNothing(returnSNMPUptime) Then
                                RaiseEvent WriteToErrorLog("SnmpStatistics " + DeviceConfiguration.IPAddress, "returnSNMPUptime = false, could not contact the server for SNMP Uptime information")
                            Else
                                If returnSNMPUptime.Status Then

                                Else
                                    RaiseEvent WriteToErrorLog("SnmpStatistics " + DeviceConfiguration.IPAddress, "returnSNMPUptime = false, could not contact the server for SNMP Uptime information")
                                End If
                            End If

                            ' Agent-enabled devices already left at the early exit above, so when
                            ' control reaches here AgentEnabled is false and
                            ' MonitorSNMP_Interfaces is called.
                            If DeviceConfiguration.AgentEnabled Then

                            Else
                                MonitorSNMP_Interfaces()
                            End If


                            ' The monitor collection runs after the interface poll whether or not
                            ' the uptime check succeeded.
                            MonitorSNMP_MonitorCollection()


                        End If
                    End If

                        ' The WMI pass is nested under StatisticsEnableSNMP but not under the SNMP
                        ' credential checks. A WMI-only device therefore still needs SNMP
                        ' statistics enabled.
                        If DeviceConfiguration.WMIEnable Then

                            ' The WMI client is created once and kept in WMIAgent for later
                            ' passes. Its event handlers are attached only at creation, so
                            ' repeated passes do not add duplicate handlers.
                            If IsNothing(WMIAgent) Then

                                ' The client is built from the class-level IPAddress, not
                                ' DeviceConfiguration.IPAddress.
                                WMIAgent = New NSWMI.WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)
                                AddHandler WMIAgent.UpdateMonitor, New NSWMI.WMIClass.UpdateMonitorEventHandler(AddressOf UpdateMonitorStatus)
                                AddHandler WMIAgent.WriteMonitorData, New NSWMI.WMIClass.WriteMonitorDataEventHandler(AddressOf SaveMonitorDataFromAgent)
                                AddHandler WMIAgent.WMIProcess, New NSWMI.WMIClass.WMIProcessEventHandler(AddressOf WMIProcessHandler)
                                AddHandler WMIAgent.WMIError, New NSWMI.WMIClass.WMIErrorEventHandler(AddressOf WMIErrorHandler)
                                AddHandler WMIAgent.WMIEventLog, New NSWMI.WMIClass.WMIEventLogEventHandler(AddressOf WMIEventLogHandler)
                                AddHandler WMIAgent.ReturnWMIInOutAllCounters, New NSWMI.WMIClass.ReturnWMIInOutAllCountersEventHandler(AddressOf saveWMIInOutAllCounters)
                                AddHandler WMIAgent.WMIDebug, New NSWMI.WMIClass.WMIDebugEventHandler(AddressOf WMIDebugHandler)


                            End If

                            ' Interface and not-running-service checks run before the per-monitor
                            ' loop and do not depend on the collection being non-empty.
                            If Not DeviceConfiguration.AgentEnabled Then
                                MonitorWMI_Interfaces()

                                MonitorWMI_WindowsServicesNotRunning()
                            End If

                            ' The per-monitor WMI work, including the uptime query, is skipped
                            ' entirely when the collection is empty.
                            If SNMPMonitorConfigurationCollection.Count > 0 Then

                                RaiseEvent WriteToErrorLog("SNMPStatistics - WMI Only Monitor ", DeviceConfiguration.IPAddress + " Starting")

                                ' datepart is computed once per pass, so every monitor dispatched
                                ' in that pass shares one timestamp. Each later pass computes its
                                ' own value.
                                datepart = datimeFunctions.DateToUtc(System.DateTime.Now.Month, System.DateTime.Now.Day, System.DateTime.Now.ToLongTimeString(), System.DateTime.Now.Year)

                                sw = New Stopwatch
                                sw.Start()

                                ' Uptime arrives in seconds and is stored multiplied by 100, in
                                ' hundredths of a second. For example, 3600 s becomes 360000. The
                                ' formatted text is built from the raw seconds.
                                Dim upTimeSeconds As Long = WMIAgent.WMIgetSystemUpTime()
                                DeviceConfiguration.AvailabilitySysUptime = upTimeSeconds * 100
                                DeviceConfiguration.SNMP_SysUPTime = mdSyslogFunctions.getPrettyTimeFromSeconds(upTimeSeconds)

                                ' The same collection is shared by every pass, and each pass
                                ' filters it. Here an active monitor runs only when its
                                ' MonAgentType matches: Agent_win for the WMI types,
                                ' Agent_powershell for the two DHCP types. Inactive or mismatched
                                ' monitors are skipped silently.
                                For Each itemSNMP_WMI As PelbeVel.SNMPMonitorConfiguration In SNMPMonitorConfigurationCollection
                                    If itemSNMP_WMI.Active Then
                                        Select Case itemSNMP_WMI.MonType
                                            Case MonitorType.WMI_Custom
                                                If itemSNMP_WMI.MonAgentType = MonitorAgentType.Agent_win Then MonitorWMI_Custom(itemSNMP_WMI, datepart)
                                            Case MonitorType.WMI_Storage
                                                If itemSNMP_WMI.MonAgentType = MonitorAgentType.Agent_win Then MonitorWMI_Storage(itemSNMP_WMI, datepart)
                                            Case MonitorType.WMI_Processes
                                                If itemSNMP_WMI.MonAgentType = MonitorAgentType.Agent_win Then MonitorWMI_Process(itemSNMP_WMI, datepart)
                                            Case MonitorType.WMI_ProcessCount
                                                If itemSNMP_WMI.MonAgentType = MonitorAgentType.Agent_win Then MonitorWMI_ProcessCount(itemSNMP_WMI, datepart)
                                            Case MonitorType.WMI_CPU
                                                If itemSNMP_WMI.MonAgentType = MonitorAgentType.Agent_win Then MonitorWMI_CPU(itemSNMP_WMI, datepart)
                                            Case MonitorType.WMI_Memory
                                                If itemSNMP_WMI.MonAgentType = MonitorAgentType.Agent_win Then MonitorWMI_Memory(itemSNMP_WMI, datepart)
                                            Case MonitorType.WMI_Virtual_Memory
                                                If itemSNMP_WMI.MonAgentType = MonitorAgentType.Agent_win Then MonitorWMI_VirtualMemory(itemSNMP_WMI, datepart)
                                            Case MonitorType.WMI_WindowsService
                                                If itemSNMP_WMI.MonAgentType = MonitorAgentType.Agent_win Then MonitorWMI_WindowsService(itemSNMP_WMI, datepart)
                                            Case MonitorType.WMI_Commandline
                                                If itemSNMP_WMI.MonAgentType = MonitorAgentType.Agent_win Then MonitorWMI_Commandline(itemSNMP_WMI, datepart)
                                            Case MonitorType.WMI_FileCount
                                                If itemSNMP_WMI.MonAgentType = MonitorAgentType.Agent_win Then MonitorWMI_FileCount(itemSNMP_WMI, datepart)
                                            Case MonitorType.WMI_WindowsServices
                                                If itemSNMP_WMI.MonAgentType = MonitorAgentType.Agent_win Then MonitorWMI_WindowsServices(itemSNMP_WMI, datepart)
                                            Case MonitorType.WMI_FileExist
                                                If itemSNMP_WMI.MonAgentType = MonitorAgentType.Agent_win Then MonitorWMI_FileExist(itemSNMP_WMI, datepart)
                                            Case MonitorType.DHCP_Agent_Windows
                                                If itemSNMP_WMI.MonAgentType = MonitorAgentType.Agent_powershell Then MonitorPowershell_WindowsDHCP(itemSNMP_WMI, datepart)
                                            Case MonitorType.DHCP_Failover_Status_Windows
                                                If itemSNMP_WMI.MonAgentType = MonitorAgentType.Agent_powershell Then MonitorPowershell_WindowsDHCPFailoverStatus(itemSNMP_WMI, datepart)
                                            Case MonitorType.FileLastModified
                                                If itemSNMP_WMI.MonAgentType = MonitorAgentType.Agent_win Then MonitorWMI_FileLastModified(itemSNMP_WMI, datepart)
                                        End Select
                                    End If
                                Next
                                sw.Stop()
                                ' The logged count is the size of the whole collection, not the
                                ' number of monitors this pass actually dispatched.
                                RaiseEvent WriteToErrorLog("SNMPStatistics - WMI Only Monitor ", SNMPMonitorConfigurationCollection.Count.ToString + " WMI Monitors " + IPAddress + " " & sw.ElapsedMilliseconds & " ms - Stopped")
                            End If
                        End If

                        'PORTS Collection for monitors
                        If SNMPMonitorConfigurationCollection.Count > 0 Then
                            ' The port pass runs for any Up device with SNMP statistics enabled
                            ' and a non-empty collection, whether or not WMI is enabled.
                            RaiseEvent WriteToErrorLog("SNMPStatistics - Port Only Monitor ", DeviceConfiguration.IPAddress + " Starting")
                            datepart = datimeFunctions.DateToUtc(System.DateTime.Now.Month, System.DateTime.Now.Day, System.DateTime.Now.ToLongTimeString(), System.DateTime.Now.Year)
                            sw = New Stopwatch
                            sw.Start()
                            ' Most types here require the Agent_tcpPort agent type.
                            ' DHCP_Agent_Windows is the exception: it requires the SNMP agent type
                            ' here, while its Agent_powershell form is handled in the WMI pass.
                            ' One MonType can therefore be routed to different monitors by agent
                            ' type.
                            For Each monItem As PelbeVel.SNMPMonitorConfiguration In SNMPMonitorConfigurationCollection
                                If monItem.Active Then
                                    Select Case monItem.MonType
                                        Case MonitorType.FTP
                                            If monItem.MonAgentType = MonitorAgentType.Agent_tcpPort Then MonitorFTP(monItem, datepart)
                                        Case MonitorType.WebPage
                                            If monItem.MonAgentType = MonitorAgentType.Agent_tcpPort Then MonitorHTTPGET_URL(monItem, datepart)
                                        Case MonitorType.SecureWebPage
                                            If monItem.MonAgentType = MonitorAgentType.Agent_tcpPort Then MonitorHTTPSGET_URL(monItem, datepart)
                                        Case MonitorType.LDAP_NEW
                                            If monItem.MonAgentType = MonitorAgentType.Agent_tcpPort Then MonitorLDAPConnect(monItem, datepart)
                                        Case MonitorType.TCPPORT
                                            If monItem.MonAgentType = MonitorAgentType.Agent_tcpPort Then MonitorTCPConnect(monItem, datepart)
                                        Case MonitorType.WebPage_ICMP
                                            If monItem.MonAgentType = MonitorAgentType.Agent_tcpPort Then MonitorICMPConnect(monItem, datepart)
                                        Case MonitorType.DHCP_Agent_Windows
                                            If monItem.MonAgentType = MonitorAgentType.SNMP Then MonitorSNMP_WindowsDHCP(monItem, datepart)
                                        Case MonitorType.HTTPS_Certificate_Expiry_Date
                                            If monItem.MonAgentType = MonitorAgentType.Agent_tcpPort Then MonitorHTTPSCertificate_URL(monItem, datepart)
                                        ' Visual Basic Case blocks do not fall through.
                                        ' WebPageDownload_2 and WebPageDownload match these empty
                                        ' cases and take no action; only WebPageJSON reaches the
                                        ' call below.
                                        Case MonitorType.WebPageDownload_2
                                        Case MonitorType.WebPageDownload
                                        Case MonitorType.WebPageJSON
                                            If monItem.MonAgentType = MonitorAgentType.Agent_tcpPort Then MonitorHTTPJSON_URL(monItem, datepart)
                                    End Select
                                End If
                            Next

                            sw.Stop()
                            RaiseEvent WriteToErrorLog("SNMPStatistics - Port Only Monitor ", SNMPMonitorConfigurationCollection.Count.ToString + " Monitors " + IPAddress + " " & sw.ElapsedMilliseconds & " ms - Stopped")
                            sw = Nothing
                        End If

                        ' The VMware pass is triggered by the presence of a VMware credential ID,
                        ' not by the collection size. It dispatches only active Agent_ESXHost
                        ' monitors of type VMware_Storage.
                        If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialVMware_ID) Then

                            RaiseEvent WriteToErrorLog("SNMPStatistics - VMware Monitoring ", DeviceConfiguration.IPAddress + " Starting")
                            datepart = datimeFunctions.DateToUtc(System.DateTime.Now.Month, System.DateTime.Now.Day, System.DateTime.Now.ToLongTimeString(), System.DateTime.Now.Year)
                            sw = New Stopwatch
                            sw.Start()
                            For Each monItem As PelbeVel.SNMPMonitorConfiguration In SNMPMonitorConfigurationCollection
                                If monItem.Active Then
                                    If monItem.MonAgentType = MonitorAgentType.Agent_ESXHost Then
                                        Select Case monItem.MonType
                                            Case MonitorType.VMware_Storage
                                                MonitorVMware_Storage(monItem, datepart)
                                        End Select
                                    End If
                                End If
                            Next

                            sw.Stop()

                            RaiseEvent WriteToErrorLog("SNMPStatistics - VMware Monitoring ", SNMPMonitorConfigurationCollection.Count.ToString + " Monitors " + IPAddress + " " & sw.ElapsedMilliseconds & " ms - Stopped")

                            sw = Nothing

                        End If

                        ' The VM host pass is chosen by the exact DeviceType string "VMHOST".
                        ' Unlike the other passes, it does not filter on MonAgentType, so any
                        ' active monitor of the four listed types is dispatched.
                        If DeviceConfiguration.DeviceType = "VMHOST" Then
                            If SNMPMonitorConfigurationCollection.Count > 0 Then
                                RaiseEvent WriteToErrorLog("SNMPStatistics - VMware Host Monitor ", DeviceConfiguration.IPAddress + " Starting")
                                datepart = datimeFunctions.DateToUtc(System.DateTime.Now.Month, System.DateTime.Now.Day, System.DateTime.Now.ToLongTimeString(), System.DateTime.Now.Year)
                                sw = New Stopwatch
                                sw.Start()

                                ' Host uptime is fetched before the loop on every pass. The same
                                ' stored value is then formatted for display.
                                DeviceConfiguration.AvailabilitySysUptime = MonitorVMware_Host_SysUptime()

                                DeviceConfiguration.SNMP_SysUPTime = mdSyslogFunctions.getPrettyTimeFromSeconds(DeviceConfiguration.AvailabilitySysUptime)

                                For Each itemHost As SNMPMonitorConfiguration In SNMPMonitorConfigurationCollection
                                    If itemHost.Active Then
                                        Select Case itemHost.MonType
                                            Case MonitorType.CPU
                                                MonitorVMware_Host_CPU(itemHost, datepart)
                                            Case MonitorType.Memory
                                                MonitorVMware_Host_Memory(itemHost, datepart)
                                            Case MonitorType.VMware_HardwareHealthStatus
                                                MonitorVMware_Host_HardwareHealthStatus(itemHost, datepart)
                                            ' A VMware_Storage monitor with agent type
                                            ' Agent_ESXHost on a VMHOST device that also has a
                                            ' VMware credential is dispatched twice in one run:
                                            ' once by the VMware pass and once here.
                                            Case MonitorType.VMware_Storage
                                                MonitorVMware_Host_Storage(itemHost, datepart)
                                        End Select

                                    End If
                                Next

                                sw.Stop()

                                RaiseEvent WriteToErrorLog("SNMPStatistics - VMware Host Monitor ", SNMPMonitorConfigurationCollection.Count.ToString + " VMware Host Monitors " + IPAddress + " " & sw.ElapsedMilliseconds & " ms - Stopped")
                            End If
                        End If
                End If
            Else
                If DeviceConfiguration.Status = DeviceStatus.Down Then

                ElseIf DeviceConfiguration.Status = DeviceStatus.NotManaged Then

                End If
            End If
        Catch ex As Exception
            ' Any exception ends the rest of the pass, so later passes do not run. The message and
            ' the stack trace are written as two separate log entries.
            RaiseEvent WriteToErrorLog("Error in SNMPStatistics " + IPAddress, ex.ToString)
            RaiseEvent WriteToErrorLog("Error in SNMPStatistics Stack Trace " + IPAddress, ex.StackTrace.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The loop walks a ToList snapshot of LogMessageCount and bumps the count of the first entry
    ''' whose text matches exactly. If nothing matches, it appends a new entry with count 1. For
    ''' example, calling with "A" twice leaves one entry with count 2. An empty message or a null
    ''' list is ignored, and any exception is swallowed.
    ''' </summary>
    Public Sub UpdateLogMessageCount(ByVal LogMessage As String)
        Dim newEntry As LogMessageClass

        Try
            If Not String.IsNullOrEmpty(LogMessage) Then
                If Not IsNothing(LogMessageCount) Then
                    For Each item In LogMessageCount.ToList
                        If Not IsNothing(item) Then
                            If item.mLogMessage = LogMessage Then
                                item.mCount += 1

                                ' Returning on the first match keeps the loop from reaching the
                                ' append below, so a message already present never gets a second
                                ' entry.
                                Exit Sub
                            End If
                        End If
                    Next

                    newEntry = New LogMessageClass
                    newEntry.mCount = 1
                    newEntry.mLogMessage = LogMessage
                    LogMessageCount.Add(newEntry)
                    Exit Sub

                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
