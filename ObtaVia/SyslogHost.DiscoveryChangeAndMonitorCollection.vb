' Turns SNMP activity for one device into alerts, notifications and queued database records.
' SNMPDiscovery_Changed handles a discovery change. It looks up the DISC_CHANGED rule in
' LogMessageEventCollection, lets that rule's CheckEvent decide whether a new alert or an update
' to an open one is due, raises AlertByNotification for each configured target and queues a
' DbQueueData record on mdDefaults.ServerDBlog. MonitorSNMP_MonitorCollection walks
' SNMPMonitorConfigurationCollection once and sends each active monitor to one device-specific
' check, chosen from the monitor type and from the shared DeviceConfiguration's SNMP_SysObjectID,
' DeviceType and WMIEnable. Both methods report failures through the WriteToErrorLog event instead
' of throwing to their caller.
Imports PelbeVel


Partial Public Class SyslogHost

#Region "Events"


#End Region

#Region "SNMP Events for DB workers"
    ''' <summary>
    ''' Handles a discovery change for this device. The caller's Message goes only into the queued
    ''' record's EventMessage; CheckEvent and the notification targets get the fixed LogMessage text
    ''' instead. Nothing happens unless an enabled DISC_CHANGED rule exists. Nothing reaches the
    ''' database unless AlertEnabled is set and CheckEvent either asks for a new alert or reports an
    ''' existing alert ID.
    ''' </summary>
    Public Sub SNMPDiscovery_Changed(Message As String)
        ' Starts at -1 and is only used when Find gives a non-negative position, so a tag with no
        ' rule skips all handling.
        Dim EventLoc As Integer = -1
        Dim EventTAG As String = "DISC_CHANGED"
        Dim LogMessageReturn As LogMessageEventReturn
        ' Captured once and handed to CheckEvent, so the rule judges the event at the moment the
        ' handler started, not when the later timestamps are read.
        Dim EventTime = Date.Now
        Dim LogMessage As String = "SNMP Discovery changed - device configuration has changed"
        Dim LogMessageAlert As DbQueueData
        Try
            EventLoc = LogMessageEventCollection.Find(EventTAG)
            ' AndAlso stops EventEnabled from being read when the position is negative, so the
            ' collection is never indexed with -1.
            If EventLoc >= 0 AndAlso LogMessageEventCollection(EventLoc).EventEnabled Then 'found event handler for the message
                'do test for the event successful
                LogMessageReturn = LogMessageEventCollection(EventLoc).CheckEvent(EventTime, LogMessage)
                ' CheckEvent's result carries the flags used below: CreateAlert, HasAlertID,
                ' AlertID, EventCount and AlertCounts. Only a true Status gets the device address
                ' and host name stamped on it. The alert steps that follow run whatever Status is.
                If LogMessageReturn.Status Then
                    LogMessageReturn.DeviceIPAddress = DeviceConfiguration.IPAddress
                    LogMessageReturn.DeviceName = DeviceConfiguration.HostName
                End If

                ' AlertEnabled gates both the notifications and the database records; with it off,
                ' CheckEvent has run and nothing is sent or queued.
                If LogMessageEventCollection(EventLoc).AlertEnabled Then
                    ' Built from today's month, day, long time string and year. It is stored on
                    ' the return object, so each AlertByNotification handler receives it inside
                    ' LogMessageReturn.
                    Dim UTCTime As Long = DateToUtc(Month(Date.Now), Microsoft.VisualBasic.DateAndTime.Day(Date.Now), Date.Now.ToLongTimeString, Date.Today.Year)
                    LogMessageReturn.UTCTime = UTCTime
                    'alert is enabled and selected for this event
                    '
                    'send notifications
                    If LogMessageEventCollection(EventLoc).EventNotificationEnabled Then 'notificaiton is enabled for this event
                        ' Raises one AlertByNotification per array entry, in array order, each
                        ' with the same text, return object and Warning severity. An empty array
                        ' raises nothing. RaiseEvent runs handlers synchronously, so an exception
                        ' from a handler jumps to the Catch before any record is built.
                        For J As Integer = 0 To LogMessageEventCollection(EventLoc).EventNotificationArray.Count - 1
                            'Send the messages to the notification array
                            RaiseEvent AlertByNotification(LogMessageEventCollection(EventLoc).EventNotificationArray(J), LogMessage, LogMessageReturn, SeverityTypes.Warning)
                        Next
                    End If
                    'handle events
                    If LogMessageReturn.CreateAlert Then
                        ' New-alert path: a fresh record with EventCount and AlertCount of 1, a
                        ' new alert GUID and a separate event GUID, flagged to create both the
                        ' alert and its first event.
                        LogMessageAlert = New DbQueueData
                        ' The record's Device comes from mIPAddress, while the return object and
                        ' the mapping below use DeviceConfiguration.IPAddress.
                        LogMessageAlert.Device = mIPAddress
                        LogMessageAlert.EventTag = "DISC_CHANGED"
                        LogMessageAlert.Alerdescription = "SNMP Device discovery has changed - device configuration has been changed"
                        LogMessageAlert.AlertSeverity = SeverityTypes.Warning
                        LogMessageAlert.AlertResolution = 0 'is unresolved initially
                        ' Each of these four timestamps reads Date.Now again and uses the short
                        ' time string, whereas the return object's UTCTime used the long one, so
                        ' the values need not be identical.
                        LogMessageAlert.AlertTimeCreatedUtcTime = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year) 'date when the alert was created
                        LogMessageAlert.TimeFirstEventUtcTime = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year) 'date whan the first event was received
                        LogMessageAlert.TimeLastEventUtcTime = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year) 'date of the last event received
                        LogMessageAlert.UTCTime = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
                        LogMessageAlert.Severity = SeverityTypes.Warning
                        LogMessageAlert.Facility = PelbeVel.Facilitys.local0
                        LogMessageAlert.EventMessage = Message
                        LogMessageAlert.DeviceType = DeviceConfiguration.DeviceType
                        LogMessageAlert.EventCount = 1
                        LogMessageAlert.AlertCount = 1
                        ' One GUID serves as the record's AlertID, the rule's stored AlertID and
                        ' the key passed to AddAlertEventMapping, so all three places agree on a
                        ' single alert identity.
                        Dim alertguid = getAlertGuid()
                        LogMessageAlert.AlertID = alertguid.ToString()
                        ' The event gets its own GUID from a second getAlertGuid call.
                        ' EventIdentity is overwritten with it, so it holds the event ID from the
                        ' latest run of either queuing path.
                        LogMessageAlert.EventID = getAlertGuid().ToString
                        EventIdentity = LogMessageAlert.EventID
                        LogMessageEventCollection(EventLoc).AlertID = alertguid.ToString
                        ' Records the alert against the device address and the DISC_CHANGED tag;
                        ' only the new-alert path makes this call.
                        AddAlertEventMapping(alertguid.ToString, DeviceConfiguration.IPAddress, EventTAG)
                        LogMessageAlert.CreateAlert = True
                        LogMessageAlert.CreateEvent = True
                        ' Hands the finished record to ServerDBlog with CreateAlert and
                        ' CreateEvent both set.
                        mdDefaults.ServerDBlog.PutToDBQueue(LogMessageAlert)
                    Else
                        ' Update path: taken only when CheckEvent declined a new alert but
                        ' reported an existing alert ID. If neither flag is set, the change leads
                        ' to notifications only and nothing is queued.
                        If LogMessageReturn.HasAlertID Then
                            ' update alert and create event
                            LogMessageAlert = New DbQueueData
                            ' Filled like the new-alert record, except that TimeLastEventUtcTime
                            ' is not set here.
                            LogMessageAlert.Device = mIPAddress
                            LogMessageAlert.EventTag = "DISC_CHANGED"
                            LogMessageAlert.Alerdescription = "SNMP Device discovery has changed - device configuration has been changed"
                            LogMessageAlert.AlertSeverity = SeverityTypes.Warning
                            LogMessageAlert.AlertResolution = 0 'is unresolved initially
                            LogMessageAlert.AlertTimeCreatedUtcTime = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year) 'date when the alert was created
                            LogMessageAlert.TimeFirstEventUtcTime = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year) 'date whan the first event was received
                            LogMessageAlert.UTCTime = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
                            LogMessageAlert.Severity = SeverityTypes.Warning
                            LogMessageAlert.Facility = PelbeVel.Facilitys.local0
                            LogMessageAlert.EventMessage = Message
                            LogMessageAlert.DeviceType = DeviceConfiguration.DeviceType
                            ' Counts come from CheckEvent rather than being reset to 1, so the
                            ' record carries the running totals that CheckEvent reported.
                            LogMessageAlert.EventCount = LogMessageReturn.EventCount
                            Dim alertguid = getAlertGuid()
                            ' Reuses the existing alert's ID and refreshes the rule's stored
                            ' AlertID to match. Unlike the new-alert path, no AddAlertEventMapping
                            ' call is made.
                            LogMessageAlert.AlertID = LogMessageReturn.AlertID
                            LogMessageAlert.AlertCount = LogMessageReturn.AlertCounts
                            LogMessageAlert.EventID = getAlertGuid().ToString
                            EventIdentity = LogMessageAlert.EventID
                            LogMessageEventCollection(EventLoc).AlertID = LogMessageReturn.AlertID
                            ' CreateUpdateAlert is set in place of CreateAlert, together with
                            ' CreateEvent, for a record that refers to an alert already known to
                            ' CheckEvent.
                            LogMessageAlert.CreateUpdateAlert = True
                            LogMessageAlert.CreateEvent = True
                            mdDefaults.ServerDBlog.PutToDBQueue(LogMessageAlert)
                        End If
                    End If

                End If
            End If
        Catch ex As Exception
            ' Any failure, including one from a notification handler, CheckEvent or the queue
            ' call, is logged with the device address and swallowed, so the caller never sees an
            ' exception.
            RaiseEvent WriteToErrorLog("SNMPDiscovery_Changed " + IPAddress, ex.Message)
        Finally
            ' Runs on every exit path. Clearing the local does not affect a record already handed
            ' to PutToDBQueue.
            LogMessageAlert = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Runs one pass over this device's monitor configurations. Each active one goes to a check
    ''' picked by MonType, MonAgentType, DeviceConfiguration.SNMP_SysObjectID, DeviceType and
    ''' WMIEnable. Each monitor has its own Try, so an exception from one check is reported through
    ''' WriteToErrorLog and the pass goes on with the remaining monitors.
    ''' </summary>
    Sub MonitorSNMP_MonitorCollection()
        'this sub will process the SNMPMonitor configuration and dispatch the jobs to the snmp work
        Dim UTCTime As Long
        ' This outer Try covers the work outside the per-monitor Try: the start message, the
        ' timestamp, the enumeration itself and the closing statistics line.
        Try
            ' An empty collection skips the whole pass, including both statistics messages.
            If SNMPMonitorConfigurationCollection.Count > 0 Then
                ' Start and stop messages travel through the same WriteToErrorLog event as errors
                ' and are tagged SNMPStatistics.
                RaiseEvent WriteToErrorLog("SNMPStatistics - SNMPMonitor ", DeviceConfiguration.IPAddress + "Starting")
                ' One timestamp is taken for the whole pass and given to every check, so all
                ' readings from this pass share one time, however long the loop runs.
                UTCTime = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToLongTimeString, Date.Now.Year)
                ' Times the entire loop; the elapsed milliseconds go into the closing statistics
                ' message.
                Dim watch As New System.Diagnostics.Stopwatch()
                watch.Start()
                For Each SMC As SNMPMonitorConfiguration In SNMPMonitorConfigurationCollection
                  Try
                    ' Inactive monitors are passed over without a message but still count in the
                    ' closing total.
                    If SMC.Active Then
                        ' Each Case handles one monitor type. A type with no Case falls through
                        ' with no check.
                        Select Case SMC.MonType
                            Case MonitorType.SNMP_Custom
                                ' Custom monitors run only for the SNMP agent type; any other
                                ' agent type is ignored here.
                                If SMC.MonAgentType = MonitorAgentType.SNMP Then
                                    MonitorSNMP_Custom(SMC, UTCTime)
                                End If
                            Case MonitorType.Storage
                                ' Storage compares the full SysObjectID for exact equality against
                                ' four listed IDs, and those four branches do not look at
                                ' MonAgentType. Only the generic fallback requires the SNMP agent
                                ' type.
                                Select Case DeviceConfiguration.SNMP_SysObjectID
                                    Case "1.3.6.1.4.1.789.2.3" 'Netapp
                                        MonitorSNMPNetapp_Storage(SMC, UTCTime)
                                    Case "1.3.6.1.4.1.12740.17.1" 'Equallogic
                                        MonitorSNMPEquallogic_Storage(SMC, UTCTime)
                                    Case "1.3.6.1.4.1.24681" 'QNAP
                                        MonitorSNMPQNAP_Storage(SMC, UTCTime)
                                    case "1.3.6.1.4.1.8072.3.2.10" 'Ubuntu
                                        MonitorSNMP_Storage_Ubuntu(SMC, UTCTime)

                                    Case Else

                                        ' Any ID outside the four listed values, including
                                        ' Nothing, lands here and gets the generic storage check
                                        ' when the agent type is SNMP.
                                        If SMC.MonAgentType = MonitorAgentType.SNMP Then
                                            MonitorSNMP_Storage(SMC, UTCTime)
                                        End If
                                End Select

                            ' CPU dispatch is an ordered chain. Each block below that matches
                            ' calls its check and leaves with Exit Select, so the first match
                            ' wins. The MonitorSNMP_Custom fallback at the end only runs when
                            ' nothing above matched. The first block follows the same rule: a
                            ' Synology or Linux match leaves the Select there.
                            Case MonitorType.CPU
                                ' The whole CPU chain sits under this agent-type test, so a CPU
                                ' monitor with any other agent type gets no check.
                                If SMC.MonAgentType = MonitorAgentType.SNMP Then
                                    Dim SysObjectID As String
                                    ' The first three tests guard against a missing SysObjectID
                                    ' before calling Left.
                                    If Not IsNothing(DeviceConfiguration.SNMP_SysObjectID) Then
                                        ' 16 characters is the exact length of both
                                        ' 1.3.6.1.4.1.8072 and 1.3.6.1.4.1.2021, which makes this
                                        ' a prefix test. For example, 1.3.6.1.4.1.8072.3.2.10 cuts
                                        ' to 1.3.6.1.4.1.8072 and matches. A shorter ID comes back
                                        ' whole and cannot be equal.
                                        SysObjectID = Left(DeviceConfiguration.SNMP_SysObjectID, 16)
                                        ' The Synology check needs both the 8072 prefix and
                                        ' DeviceType SYNOLOGYNAS. The same prefix with any other
                                        ' type falls through to the Linux check below.
                                        If SysObjectID.Equals("1.3.6.1.4.1.8072") And DeviceConfiguration.DeviceType = "SYNOLOGYNAS" Then
                                            MonitorSNMPSynology_CPU(SMC, UTCTime)
                                            Exit Select
                                        Else
                                            ' Either prefix sends the monitor to
                                            ' MonitorSNMPLinux_CPU. Or evaluates both comparisons,
                                            ' which is harmless here.
                                            If SysObjectID.Equals("1.3.6.1.4.1.8072") Or SysObjectID.Equals("1.3.6.1.4.1.2021") Then
                                                'if ubuntu or centos
                                                MonitorSNMPLinux_CPU(SMC, UTCTime)
                                                Exit Select
                                            End If
                                        End If
                                    End If
                                    'do Ubuntu
                                    If Not IsNothing(DeviceConfiguration.SNMP_SysObjectID) Then
                                        ' This block is reached only when the block above matched
                                        ' nothing, so a 1.3.6.1.4.1.8072 or 1.3.6.1.4.1.2021 prefix
                                        ' has already left the Select. No later CPU
                                        ' branch is reached for these devices, including the
                                        ' custom fallback.
                                        SysObjectID = Left(DeviceConfiguration.SNMP_SysObjectID, 16)
                                        If (SysObjectID.Equals("1.3.6.1.4.1.8072") Or SysObjectID.Equals("1.3.6.1.4.1.2021")) Then
                                            'if ubuntu
                                            MonitorSNMPLinux_CPU(SMC, UTCTime)
                                            Exit Select
                                        End If
                                    End If

                                    If Not IsNothing(DeviceConfiguration.SNMP_SysObjectID) Then
                                        'check for cisco do cpu here
                                        SysObjectID = Left(DeviceConfiguration.SNMP_SysObjectID & ".", 14)
                                        ' With a dot appended and 14 characters, "1.3.6.1.4.1.9.1.1069"
                                        ' becomes "1.3.6.1.4.1.9.", so only enterprise 9 enters, not 94.
                                        If SysObjectID.Equals("1.3.6.1.4.1.9.") Then
                                            'this is cisco and WLC
                                            If DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.9.1.1069") Or DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.9.1.1279") Or DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.9.1.1631") Then
                                                ' Three exact IDs under enterprise 9 pick the WLC
                                                ' check.
                                                MonitorSNMPCiscoWLC_CPU(SMC, UTCTime)
                                                Exit Select
                                            ElseIf DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.9.1.2483") Or DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.9.1.1902") Or DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.9.1.2404") Or DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.9.1.2405") Or DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.9.1.2406") Or DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.9.1.2663") Then
                                                'this is a switch
                                                If DeviceConfiguration.DeviceType = "CISCOFTD" Then
                                                    'this is a ftd
                                                    If SMC.OID = "CPUMONITOR" Then 'this is asd
                                                        'Do ASDM
                                                        MonitorSNMPCiscoFTD_CPU_AVG(SMC, UTCTime)
                                                    ElseIf SMC.OID.StartsWith("1.3.6.1.4.1.9.9.109.1.1.1.1.8") Then
                                                        'this is ftd - raw version
                                                        MonitorSNMPCiscoFTD_CPU_RAW(SMC, UTCTime)
                                                    End If
                                                Else
                                                    ' A listed ID whose DeviceType is not CISCOFTD gets
                                                    ' the same general check as an unlisted ID under
                                                    ' this prefix.
                                                    MonitorSNMPCisco_CPU(SMC, UTCTime)
                                                End If
                                                ' For CISCOFTD, SMC.OID picks the check: CPUMONITOR
                                                ' runs the averaged one, and an OID starting
                                                ' 1.3.6.1.4.1.9.9.109.1.1.1.1.8 runs the raw one.
                                                ' Any other OID runs nothing, yet the Select is
                                                ' still left here.
                                                Exit Select
                                            Else
                                                ' An ID under 1.3.6.1.4.1.9. that is in neither list
                                                ' gets the general MonitorSNMPCisco_CPU check.
                                                MonitorSNMPCisco_CPU(SMC, UTCTime)
                                            End If

                                            ' Every OID under enterprise 1.3.6.1.4.1.9. ends the CPU
                                            ' dispatch here, whichever branch ran.
                                            Exit Select
                                        End If
                                    End If

                                    ' From here on, all remaining tests except the
                                    ' 1.3.6.1.4.1.789.2.3, 1.3.6.1.4.1.12356 and QNAP ones require
                                    ' WMIEnable to be off. The custom fallback requires it too.
                                    ' With WMI on and none of those three matching, the chain ends
                                    ' with no CPU check.
                                    If Not DeviceConfiguration.WMIEnable Then
                                        ' 15 characters is the length of 1.3.6.1.4.1.311, so any
                                        ' ID beginning with that string matches.
                                        SysObjectID = Left(DeviceConfiguration.SNMP_SysObjectID, 15)
                                        If SysObjectID.Equals("1.3.6.1.4.1.311") Then
                                            'windows -microsoft
                                            MonitorSNMPWindows_CPU(SMC, UTCTime)
                                            Exit Select
                                        End If
                                    End If

                                    If Not IsNothing(DeviceConfiguration.SNMP_SysObjectID) Then
                                        ' 19 characters is the length of 1.3.6.1.4.1.789.2.3, so
                                        ' IDs below it match too. The Storage case, by contrast,
                                        ' needs the exact ID.
                                        SysObjectID = Left(DeviceConfiguration.SNMP_SysObjectID, 19)
                                        If SysObjectID.Equals("1.3.6.1.4.1.789.2.3") Then
                                            'Netapp cpu
                                            MonitorSNMPNetapp_CPU(SMC, UTCTime)
                                            Exit Select
                                        End If
                                    End If

                                    If Not IsNothing(DeviceConfiguration.SNMP_SysObjectID) Then
                                        ' 17 characters is the length of 1.3.6.1.4.1.12356, so
                                        ' this is a prefix test like the ones above.
                                        SysObjectID = Left(DeviceConfiguration.SNMP_SysObjectID, 17)
                                        If SysObjectID.Equals("1.3.6.1.4.1.12356") Then


                                            'fortinet
                                            MonitorSNMPFortinet_CPU(SMC, UTCTime)

                                            Exit Select
                                        End If
                                    End If

                                    ' DeviceType QNAPNAS alone reaches the QNAP check. Otherwise
                                    ' the 17-character prefix 1.3.6.1.4.1.24681 is tried, so
                                    ' either source leads to the same check.
                                    If DeviceConfiguration.DeviceType = "QNAPNAS" Then
                                        MonitorSNMPQNAP_CPU(SMC, UTCTime)
                                        Exit Select
                                    Else
                                        'qnap nas
                                        If Not IsNothing(DeviceConfiguration.SNMP_SysObjectID) Then
                                            SysObjectID = Left(DeviceConfiguration.SNMP_SysObjectID, 17)
                                            If SysObjectID.Equals("1.3.6.1.4.1.24681") Then


                                                'QNAP NAS
                                                MonitorSNMPQNAP_CPU(SMC, UTCTime)

                                                Exit Select
                                            End If
                                        End If
                                    End If


                                    If Not DeviceConfiguration.WMIEnable Then
                                        ' 23 characters is exactly the length of
                                        ' 1.3.6.1.4.1.11.2.3.7.11, so IDs beginning with it match
                                        ' by prefix.
                                        SysObjectID = Left(DeviceConfiguration.SNMP_SysObjectID, 23)
                                        If SysObjectID.Equals("1.3.6.1.4.1.11.2.3.7.11") Then
                                            'HP Procurve
                                            MonitorSNMP_HP_Procurve_CPU(SMC, UTCTime)
                                            Exit Select
                                        End If
                                    End If


                                    If Not DeviceConfiguration.WMIEnable Then
                                        ' The literal is 24 characters but 25 are taken, so only
                                        ' an ID exactly equal to 1.3.6.1.4.1.12196.250.10 matches.
                                        ' For example, 1.3.6.1.4.1.12196.250.10.1 cuts to
                                        ' 1.3.6.1.4.1.12196.250.10. and fails.
                                        SysObjectID = Left(DeviceConfiguration.SNMP_SysObjectID, 25)
                                        If SysObjectID.Equals("1.3.6.1.4.1.12196.250.10") Then
                                            'Kemp loadmaster
                                            MonitorSNMP_Kemp_CPU(SMC, UTCTime)
                                            Exit Select
                                        End If
                                    End If

                                    If Not DeviceConfiguration.WMIEnable Then
                                        ' 1.3.6.1.4.1.5951.1 is 18 characters, so taking 22 leaves
                                        ' an exact match. For example, 1.3.6.1.4.1.5951.1.1 stays
                                        ' whole at 20 characters and fails.
                                        SysObjectID = Left(DeviceConfiguration.SNMP_SysObjectID, 22)
                                        If SysObjectID.Equals("1.3.6.1.4.1.5951.1") Then
                                            'Netscaler Loadbalancer
                                            MonitorSNMP_Netscaler_CPU(SMC, UTCTime)
                                            Exit Select
                                        End If
                                    End If


                                    ' Reached only when every test above missed. With WMIEnable
                                    ' on, nothing runs here, so that monitor produces no CPU
                                    ' reading in this pass.
                                    If Not DeviceConfiguration.WMIEnable Then
                                        'not fortinet
                                        MonitorSNMP_Custom(SMC, UTCTime)

                                    Else
                                        ' this should never happen

                                    End If

                                Else

                                End If


                            Case MonitorType.SWAP
                                ' Swap has a check only for the 1.3.6.1.4.1.8072 and
                                ' 1.3.6.1.4.1.2021 prefixes. Any other device, or another agent
                                ' type, gets nothing for a swap monitor.
                                If SMC.MonAgentType = MonitorAgentType.SNMP Then
                                    If Not IsNothing(DeviceConfiguration.SNMP_SysObjectID) Then
                                        Dim SysObjectID As String = Left(DeviceConfiguration.SNMP_SysObjectID, 16)
                                        If SysObjectID.Equals("1.3.6.1.4.1.8072") Or SysObjectID.Equals("1.3.6.1.4.1.2021") Then
                                            'centos
                                            MonitorSNMPLinux_Swap(SMC, UTCTime)
                                        End If
                                    End If
                                End If


                            Case MonitorType.Memory
                                ' Unlike the CPU chain, the memory tests never leave the Select,
                                ' so each one below is evaluated in turn. Their prefixes differ,
                                ' so one ID can match at most one of them. An ID that matches none
                                ' gets no memory check, because there is no custom fallback.
                                If SMC.MonAgentType = MonitorAgentType.SNMP Then
                                    Dim SysObjectID As String
                                    If Not IsNothing(DeviceConfiguration.SNMP_SysObjectID) Then
                                        SysObjectID = Left(DeviceConfiguration.SNMP_SysObjectID, 16)
                                        ' Same rule as for CPU: the 8072 prefix picks the Synology
                                        ' check only with DeviceType SYNOLOGYNAS, and otherwise
                                        ' either prefix picks the Linux check.
                                        If SysObjectID.Equals("1.3.6.1.4.1.8072") And DeviceConfiguration.DeviceType = "SYNOLOGYNAS" Then
                                            MonitorSNMPSynology_Memory(SMC, UTCTime)
                                        Else
                                            'do CentOS
                                            If SysObjectID.Equals("1.3.6.1.4.1.8072") Or SysObjectID.Equals("1.3.6.1.4.1.2021") Then
                                                MonitorSNMPLinux_Memory(SMC, UTCTime)
                                            End If
                                        End If
                                    End If

                                    ' Any OID under enterprise 1.3.6.1.4.1.9. gets a memory check.
                                    ' It is the WLC check, the FTD check when DeviceType is
                                    ' CISCOFTD, or MonitorSNMPCisco_MEM.
                                    If Not IsNothing(DeviceConfiguration.SNMP_SysObjectID) Then
                                        'check for cisco do cpu and memory here
                                        SysObjectID = Left(DeviceConfiguration.SNMP_SysObjectID & ".", 14)
                                        If SysObjectID.Equals("1.3.6.1.4.1.9.") Then
                                            'this is cisco and WLC
                                            If DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.9.1.1069") Or DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.9.1.1279") Or DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.9.1.1631") Then
                                                MonitorSNMPCiscoWLC_Memory(SMC, UTCTime)
                                            ElseIf DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.9.1.2483") Or DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.9.1.1902") Or DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.9.1.2404") Or DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.9.1.2405") Or DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.9.1.2406") Or DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.9.1.2663") Then
                                                'this is a Switch
                                                If DeviceConfiguration.DeviceType = "CISCOFTD" Then
                                                    'this is a ftd
                                                    MonitorSNMPCiscoFTD_Memory(SMC, UTCTime)

                                                Else
                                                    MonitorSNMPCisco_MEM(SMC, UTCTime)
                                                End If
                                            Else
                                                'this is generic Cisco
                                                MonitorSNMPCisco_MEM(SMC, UTCTime)
                                            End If

                                        End If
                                    End If
                                    ' The remaining memory tests are all skipped when WMIEnable is
                                    ' on.
                                    If Not DeviceConfiguration.WMIEnable Then
                                        SysObjectID = Left(DeviceConfiguration.SNMP_SysObjectID, 15)
                                        If SysObjectID.Equals("1.3.6.1.4.1.311") Then
                                            'windows -microsoft
                                            MonitorSNMPWindows_Mem(SMC, UTCTime)
                                        End If
                                    End If

                                    If Not DeviceConfiguration.WMIEnable Then
                                        SysObjectID = Left(DeviceConfiguration.SNMP_SysObjectID, 17)
                                        ' Unlike the CPU chain, the QNAP memory check depends only
                                        ' on the 17-character ID prefix, never on DeviceType.
                                        If SysObjectID.Equals("1.3.6.1.4.1.24681") Then
                                            'QNAP


                                            MonitorSNMPQNAP_Memory(SMC, UTCTime)

                                        End If
                                    End If

                                    If Not DeviceConfiguration.WMIEnable Then
                                        SysObjectID = Left(DeviceConfiguration.SNMP_SysObjectID, 23)
                                        If SysObjectID.Equals("1.3.6.1.4.1.11.2.3.7.11") Then
                                            'HP Procurve Switch
                                            MonitorSNMP_HP_Procurve_Memory(SMC, UTCTime)

                                        End If
                                    End If

                                    If Not DeviceConfiguration.WMIEnable Then
                                        SysObjectID = Left(DeviceConfiguration.SNMP_SysObjectID, 25)
                                        ' As in the CPU chain, 25 characters of a 24-character
                                        ' literal means only the exact ID matches.
                                        If SysObjectID.Equals("1.3.6.1.4.1.12196.250.10") Then
                                            'Kemp Loadbalancer

                                            MonitorSNMP_Kemp_Memory(SMC, UTCTime)

                                        End If
                                    End If


                                    If Not DeviceConfiguration.WMIEnable Then
                                        SysObjectID = Left(DeviceConfiguration.SNMP_SysObjectID, 22)
                                        ' As in the CPU chain, 22 characters of the 18-character
                                        ' literal means only the exact ID matches.
                                        If SysObjectID.Equals("1.3.6.1.4.1.5951.1") Then
                                            'Netscaler Loadbalancer

                                            MonitorSNMP_Netscaler_Memory(SMC, UTCTime)

                                        Else
                                            'this is no vendor specific
                                        End If
                                    Else
                                        'this should never happen 
                                    End If

                                Else

                                End If

                            Case MonitorType.SNMP_Process
                                ' Process monitors go straight to MonitorSNMPLinux_Process with no
                                ' agent-type or SysObjectID test, so every device that has such a
                                ' monitor runs it.
                                MonitorSNMPLinux_Process(SMC, UTCTime)
                            Case MonitorType.SNMP_Hardware_CPU
                                ' The hardware cases compare the whole SysObjectID for exact
                                ' equality. IsNullOrEmpty keeps a missing or empty ID out, and an
                                ' ID matching none of the listed values runs nothing.
                                If SMC.MonAgentType = MonitorAgentType.SNMP Then
                                    If Not String.IsNullOrEmpty(DeviceConfiguration.SNMP_SysObjectID) Then
                                        If DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.674.10892.5") Then
                                            'this is Dell Server with ILO
                                            MonitorSNMPHWHDelliDrac_CPU(SMC, UTCTime)
                                        Else
                                            If DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.2.3.51.3") Then
                                                'this is IBM
                                            ElseIf DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.19046.11.1") Then
                                                'this is a Lenovo BMC type

                                                MonitorSNMPHW_Lenovo_BMC_CPU(SMC, UTCTime)
                                            End If
                                        End If

                                    End If
                                End If

                            ' The memory check follows the same exact-ID rule, with a separate
                            ' call for each of the three listed IDs.
                            Case MonitorType.SNMP_Hardware_MEM
                                If SMC.MonAgentType = MonitorAgentType.SNMP Then
                                    If Not String.IsNullOrEmpty(DeviceConfiguration.SNMP_SysObjectID) Then
                                        If DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.674.10892.5") Then
                                            'this is Dell Server with ILO
                                            MonitorSNMPHWHDelliDrac_Mem(SMC, UTCTime)
                                        Else
                                            If DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.2.3.51.3") Then
                                                'this is IBM
                                                MonitorSNMPHWHIBM_IMM_Mem(SMC, UTCTime)
                                            ElseIf DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.19046.11.1") Then
                                                'this is Lenovo 

                                                MonitorSNMPHW_Lenovo_BMC_Mem(SMC, UTCTime)
                                            End If

                                        End If
                                    End If
                                End If
                            ' The disk check follows the same exact-ID rule, with a separate call
                            ' for each of the three listed IDs.
                            Case MonitorType.SNMP_Hardware_DISK
                                If SMC.MonAgentType = MonitorAgentType.SNMP Then
                                    If Not String.IsNullOrEmpty(DeviceConfiguration.SNMP_SysObjectID) Then
                                        If DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.674.10892.5") Then
                                            'this is Dell Server with ILO
                                            MonitorSNMPHWHDelliDrac_Disk(SMC, UTCTime)
                                        Else
                                            If DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.2.3.51.3") Then
                                                'this is IBM
                                                MonitorSNMPHWH_IBM_IMM_Disk(SMC, UTCTime)
                                            ElseIf DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.19046.11.1") Then
                                                'this is Lenovo BMC
                                                MonitorSNMPHW_Lenovo_BMC_Disk(SMC, UTCTime)
                                            ElseIf DeviceConfiguration.SNMP_SysObjectID.Equals("") Then

                                            End If

                                        End If
                                    End If
                                End If

                            Case MonitorType.SNMP_Hardware_PSU
                                If SMC.MonAgentType = MonitorAgentType.SNMP Then
                                    If Not String.IsNullOrEmpty(DeviceConfiguration.SNMP_SysObjectID) Then
                                        If DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.674.10892.5") Then
                                            'this is Dell Server with ilo
                                            MonitorSNMPHWH_Dell_iDrac_PSU(SMC, UTCTime)
                                        Else
                                            ' The order is 1.3.6.1.4.1.2.3.51.3, then any ID under
                                            ' enterprise 9, then the Lenovo ID. The enterprise 9
                                            ' test appends a dot before StartsWith, so
                                            ' 1.3.6.1.4.1.9 and 1.3.6.1.4.1.9.1.1 pass but
                                            ' 1.3.6.1.4.1.94 does not.
                                            If DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.2.3.51.3") Then
                                                'this is IBM

                                                MonitorSNMPHWH_IBM_IMM_PSU(SMC, UTCTime)
                                            ElseIf (DeviceConfiguration.SNMP_SysObjectID & ".").StartsWith("1.3.6.1.4.1.9.") Then
                                                'this is device
                                                MonitorSNMPHWH_Cisco_PSU(SMC, UTCTime)

                                            ElseIf DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.19046.11.1") Then
                                                'this is Lenovo BMC

                                                MonitorSNMPHW_Lenovo_BMC_PSU(SMC, UTCTime)
                                            ElseIf DeviceConfiguration.SNMP_SysObjectID.Equals("") Then

                                            End If

                                        End If

                                    End If
                                End If
                            ' Temperature handles only the three exact IDs, without the enterprise
                            ' 9 prefix test used for PSU and fan.
                            Case MonitorType.SNMP_Hardware_Temp
                                If SMC.MonAgentType = MonitorAgentType.SNMP Then
                                    If Not String.IsNullOrEmpty(DeviceConfiguration.SNMP_SysObjectID) Then
                                        If DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.674.10892.5") Then
                                            'this is Dell with ilo
                                            MonitorSNMPHWH_Dell_iDrac_Temp(SMC, UTCTime)
                                        Else
                                            If DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.2.3.51.3") Then
                                                'this is IBM

                                                MonitorSNMPHWH_IBM_IMM_Temp(SMC, UTCTime)
                                            ElseIf DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.19046.11.1") Then
                                                'this is Lenovo BMC

                                                MonitorSNMPHW_Lenovo_BMC_Temp(SMC, UTCTime)
                                            ElseIf DeviceConfiguration.SNMP_SysObjectID.Equals("") Then

                                            End If

                                        End If
                                    End If
                                End If
                            Case MonitorType.SNMP_Hardware_FAN
                                If SMC.MonAgentType = MonitorAgentType.SNMP Then
                                    If Not String.IsNullOrEmpty(DeviceConfiguration.SNMP_SysObjectID) Then
                                        If DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.674.10892.5") Then
                                            'this is Dell with ilo
                                            MonitorSNMPHWH_Dell_iDrac_FAN(SMC, UTCTime)
                                        Else
                                            ' Same order as the PSU case: the IBM exact ID first,
                                            ' then any ID under enterprise 9 with the appended-dot
                                            ' test, then the Lenovo exact ID.
                                            If DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.2.3.51.3") Then
                                                'this is IBM

                                                MonitorSNMPHWH_IBM_IMM_FAN(SMC, UTCTime)
                                            ElseIf (DeviceConfiguration.SNMP_SysObjectID & ".").StartsWith("1.3.6.1.4.1.9.") Then
                                                'this is device
                                                MonitorSNMPHWH_Cisco_FAN(SMC, UTCTime)

                                            ElseIf DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.19046.11.1") Then
                                                'this is Lenovo BMC 
                                                MonitorSNMPHW_Lenovo_BMC_FAN(SMC, UTCTime)
                                            ElseIf DeviceConfiguration.SNMP_SysObjectID.Equals("") Then

                                            End If

                                        End If

                                    End If
                                End If
                            ' Like temperature, voltage handles only the three exact IDs.
                            Case MonitorType.SNMP_Hardware_Voltage
                                If SMC.MonAgentType = MonitorAgentType.SNMP Then
                                    If Not String.IsNullOrEmpty(DeviceConfiguration.SNMP_SysObjectID) Then
                                        If DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.674.10892.5") Then
                                            'this is Dell with ilo
                                            MonitorSNMPHWH_Dell_iDrac_Voltage(SMC, UTCTime)
                                        Else
                                            If DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.2.3.51.3") Then
                                                'this is IBM

                                                MonitorSNMPHWH_IBM_IMM_Voltage(SMC, UTCTime)
                                            ElseIf DeviceConfiguration.SNMP_SysObjectID.Equals("1.3.6.1.4.1.19046.11.1") Then
                                                'this is Lenovo BMC
                                                MonitorSNMPHW_Lenovo_BMC_Voltage(SMC, UTCTime)
                                            ElseIf DeviceConfiguration.SNMP_SysObjectID.Equals("") Then

                                            End If

                                        End If
                                    End If
                                End If
                            ' These types are matched but run nothing, the same outcome as a type
                            ' with no Case at all.
                            Case MonitorType.SNMP_Application
                            Case MonitorType.Pingincoming
                            Case MonitorType.SNMP_HW_MemoySensor


                        End Select


                    End If


                  Catch ex As Exception
                    ' Logs the device address and message only, not which monitor failed, then
                    ' continues with the next configuration.
                    RaiseEvent WriteToErrorLog("MonitorSNMP_MonitorCollection " + IPAddress, ex.Message)
                  End Try
                Next
                watch.Stop()
                ' The count is the full collection size, inactive entries included. The elapsed
                ' time covers the whole loop, including every check it called.
                RaiseEvent WriteToErrorLog("SNMPStatistics - Snmpmonitor ", SNMPMonitorConfigurationCollection.Count.ToString() + " SNMP Monitors " + IPAddress + " " & watch.ElapsedMilliseconds & " ms - Stopped")
            End If
        Catch ex As Exception
            ' Reached only by failures outside a single monitor's check, such as the start message
            ' or the enumeration. Such a failure ends the pass without the closing statistics
            ' line.
            RaiseEvent WriteToErrorLog("MonitorSNMP_MonitorCollection " + IPAddress, ex.Message)
        End Try

    End Sub

#End Region

End Class
