' Persists a device's settings, event actions and log-message counts to XML files, and reloads and
' repairs event-action settings against the log database. It also answers status queries from
' in-memory statistics and database counts, and starts and stops the device's polling timers. Each
' save method overwrites its target file with an XmlSerializer and reports failure through the
' WriteToErrorLog event instead of throwing. LoadEventSettings replaces LogMessageEventCollection,
' which CheckForAlertID, SetAlertIDinLogmessage and CheckForMonitorEventActionMapping then read
' and change. The Start methods write default intervals back into DeviceConfiguration before
' creating their timers, and StopEveryThing halts and releases the timers the class holds.
Imports PelbeVel
Imports System.Threading
Imports System.IO
Imports System.Xml.Serialization

Partial Public Class SyslogHost



    ''' <summary>
    ''' Returns the live DeviceConfiguration object, not a copy, so callers that change it change
    ''' the host's settings. Each call also sets LogFileQueueTimerState to True as a side effect.
    ''' Any failure is logged and gives Nothing.
    ''' </summary>
    Public Function GetDeviceSettings() As DeviceSettings
        Try
            DeviceConfiguration.LogFileQueueTimerState = True
            Return DeviceConfiguration

        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in GetDeviceSettings " & Me.IPAddress, ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds one SNMP_InterfaceTraffic per database row for this device, looking the device up by
    ''' its address passed through mdDefaults.INET_ATON. A Nothing dataset or an empty table gives
    ''' an empty list. A failure outside the row loop, such as a missing table, gives Nothing
    ''' instead of a partial list.
    ''' </summary>
    Private Function getAllSNMPInterfaces() As ArrayList
        Dim result As ArrayList = New ArrayList
        Dim dsInterfaces As PelbeVel.DataSetData = New PelbeVel.DataSetData

        Try
            dsInterfaces = ServerDBlog.SNMPgetAllInterfacesByDevice(mdDefaults.INET_ATON(DeviceConfiguration.IPAddress))

            If (IsNothing(dsInterfaces) = False) Then
                If (dsInterfaces.Data.Tables(0).Rows.Count > 0) Then
                    For Each row As DataRow In dsInterfaces.Data.Tables(0).Rows
                      ' Each row has its own Try, so one bad row is logged and skipped while the
                      ' rest are still read.
                      Try
                        Dim snmpInterace As SNMP_InterfaceTraffic = New SNMP_InterfaceTraffic
                        Dim interfaceID As Integer = row.Item(0)
                        snmpInterace.InterfaceID = interfaceID
                        ' The name comes from column 2 when it holds a non-empty value, otherwise
                        ' from column 1, otherwise it is empty. If column 2 is empty and column 1
                        ' is DBNull, DBNull.ToString yields an empty string, so the name is still
                        ' "".
                        If (IsDBNull(row.Item(2))) Then
                            If (IsDBNull(row.Item(1))) Then
                                snmpInterace.InterfaceName = ""
                            Else
                                snmpInterace.InterfaceName = Trim(row.Item(1).ToString)
                            End If

                        Else
                            If (String.IsNullOrEmpty(row.Item(2))) Then
                                snmpInterace.InterfaceName = Trim(row.Item(1).ToString)
                            Else
                                snmpInterace.InterfaceName = Trim(row.Item(2).ToString)
                            End If


                        End If

                        Dim DBInterfaceType As Integer
                        ' A null interface type in column 14 is stored as 0.
                        If (IsDBNull(row.Item(14))) Then
                            DBInterfaceType = 0
                        Else
                            DBInterfaceType = CInt(row.Item(14))
                        End If

                        snmpInterace.InterfaceType = DBInterfaceType

                        ' Column 15 has no DBNull check; a null there ends in the row's Catch, and
                        ' that row is left out of the list.
                        If (row.Item(15) = 0) Then
                            snmpInterace.CollectStats = False
                        Else
                            snmpInterace.CollectStats = True
                        End If
                        result.Add(snmpInterace)
                      Catch rowEx As Exception
                        RaiseEvent WriteToErrorLog("Error in getAllSNMPInterfaces " & Me.IPAddress, rowEx.Message)
                      End Try
                    Next
                End If
            End If
            Return result

        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in getAllSNMPInterfaces " & Me.IPAddress, ex.Message)
            Return Nothing
        Finally
            ' Return has already captured the list reference, so clearing the local here does not
            ' empty the list the caller receives.
            result = Nothing
            dsInterfaces = Nothing
        End Try

    End Function


    ''' <summary>
    ''' FileMode.Create overwrites any existing file at the path. The Using block closes the stream
    ''' even when Serialize throws, and the error is only logged.
    ''' </summary>
    Public Sub SaveDeviceConfigurationToDisk(ByRef mypath As String, ByRef mySettings As DeviceSettings)

        Dim writer As XmlSerializer = New XmlSerializer(GetType(PelbeVel.DeviceSettings))
        Try
            Using file As FileStream = New FileStream(mypath, FileMode.Create, FileAccess.ReadWrite)
                writer.Serialize(file, mySettings)
            End Using
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("SaveDeviceConfigurationToDisk " & Me.IPAddress, ex.Message)
        Finally
            writer = Nothing
        End Try
    End Sub

    Public Sub SaveLogMessageCounts()
        Try
            Dim fs As String = ServerConfiguration.ProfilePath & "\" & IPAddress & "_logcount.xml"
            SaveLogMessageCountToDisk(fs, LogMessageCount)
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in SaveLogMessageCounts " & Me.IPAddress, ex.Message)
        End Try
    End Sub

    Public Sub SaveLogMessageCountToDisk(ByRef mypath As String, ByRef mySettings As List(Of LogMessageClass))

        Dim writer As XmlSerializer = New XmlSerializer(GetType(List(Of PelbeVel.LogMessageClass)))
        Try
            Using file As FileStream = New FileStream(mypath, FileMode.Create, FileAccess.ReadWrite)
                writer.Serialize(file, mySettings)
            End Using
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("SaveLogMessageCountToDisk", ex.Message)
        Finally
            writer = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Clone gives the caller its own copy of the per-severity counters, so later counting does not
    ''' change the returned array. The function has no declared type, so the result comes back as
    ''' Object.
    ''' </summary>
    Public Function GetSeverityStatus()
        Try
            Dim result() As Long = Statistics.SyslogEventsBySeverity.Clone
            Return result
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The eight syslog fields are filled from in-memory counters by severity index 0 to 7, so
    ''' Timerange does not affect them. Only the five event-log fields are queried from the database
    ''' for that range, using codes 8 to 12. Any failure, including a failed database call, gives
    ''' Nothing, not a partly filled result.
    ''' </summary>
    Public Function GetEventSeverityStatus(ByVal Timerange As ReportTime) As DeviceSeverity
        Dim result As DeviceSeverity = New DeviceSeverity

        Try

            result.Emergency = Statistics.SyslogEventsBySeverity(0)
            result.Alert = Statistics.SyslogEventsBySeverity(1)
            result.Critical = Statistics.SyslogEventsBySeverity(2)
            result.Error = Statistics.SyslogEventsBySeverity(3)
            result.Warning = Statistics.SyslogEventsBySeverity(4)
            result.Notification = Statistics.SyslogEventsBySeverity(5)
            result.Informational = Statistics.SyslogEventsBySeverity(6)
            result.Debug = Statistics.SyslogEventsBySeverity(7)


            result.EvtLogError = ServerDBlog.getEventSeverityCount(DeviceConfiguration.IPAddress, 8, Timerange)
            result.EvtLogWarning = ServerDBlog.getEventSeverityCount(DeviceConfiguration.IPAddress, 9, Timerange)
            result.EvtLogInformation = ServerDBlog.getEventSeverityCount(DeviceConfiguration.IPAddress, 10, Timerange)
            result.EvtLogSuccessAudit = ServerDBlog.getEventSeverityCount(DeviceConfiguration.IPAddress, 11, Timerange)
            result.EvtLogFailureAudit = ServerDBlog.getEventSeverityCount(DeviceConfiguration.IPAddress, 12, Timerange)

            Return result
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Date.MinValue stands for "unknown" when the statistics cannot be read.
    ''' </summary>
    Public Function GetLastEventDate() As Date
        Try
            Return Statistics.mLastEvent
        Catch ex As Exception

            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Will return the current statistics showing the overal log messages
    ''' </summary>
    ''' <returns>The LogMessage must always be filled in a String Data Format</returns>
    Public Function GetLogMessageStatus() As List(Of LogMessageClass)
        ' Returns the same list the host keeps counting into, not a snapshot.
        Try
            Return LogMessageCount
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Will return the current statistics about denie src and dst ip
    ''' </summary>
    ''' <returns>The Srcip and DStip must always be filled in a String Data Format</returns>
    Public Function GetDenySrcDstStatus()
        Try
            Dim result(,) As String = New String(2, 0) {}
            Dim cnt As Integer = 0

            If (DenySourceCount.Count > 0) Then
                ' Members are read through late binding on Object, so each entry must expose
                ' sourceip, destip and denycount at run time, or the Catch returns Nothing.
                For Each item As Object In DenySourceCount
                    ReDim Preserve result(2, cnt)
                    result(0, cnt) = item.sourceip
                    result(1, cnt) = item.destip
                    result(2, cnt) = item.denycount
                    cnt += 1
                Next
                Return result
            Else
                ' When there are no entries yet, callers still get a single column, holding a
                ' "Nothing Yet" placeholder.
                result(0, 0) = "Nothing Yet"
                result(1, 0) = ""
                result(2, 0) = ""
                Return result
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub SaveLogMessageEventsToDisk(ByRef mypath As String, ByRef mySettings As Collection)
        Dim writer As XmlSerializer = New XmlSerializer(GetType(Collection))
        Try
            Using file As FileStream = New FileStream(mypath, FileMode.Create, FileAccess.ReadWrite)
                writer.Serialize(file, mySettings)
            End Using
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("SaveLogMessageEventsToDisk " & Me.IPAddress, ex.Message)
        Finally
            writer = Nothing
        End Try
    End Sub


    Public Sub SaveEventSettingsToDisk(ByRef mypath As String, ByRef mySettings As EventActionCollection)
        Dim writer As XmlSerializer = New XmlSerializer(GetType(PelbeVel.EventActionCollection))
        Try
            Using file As FileStream = New FileStream(mypath, FileMode.Create, FileAccess.ReadWrite)
                writer.Serialize(file, mySettings)
            End Using
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("SaveEventSettingsToDisk", IPAddress & " " & ex.Message)
        Finally
            writer = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Replaces LogMessageEventCollection with the deserialized file, then repairs each action in
    ''' place. If opening or deserializing fails, the earlier collection stays in memory and is
    ''' written to ProfilePath\&lt;IP&gt;.xml, which may not be the same file as mypath.
    ''' </summary>
    Public Sub LoadEventSettings(ByRef mypath As String)
        Dim writer As XmlSerializer = New XmlSerializer(GetType(PelbeVel.EventActionCollection))
        Try
            Dim mySettings As EventActionCollection
            Using file As FileStream = New FileStream(mypath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                mySettings = writer.Deserialize(file)
                LogMessageEventCollection = mySettings
            End Using

            Dim mAction As mLogMessageEventAction
            For Each mAction In LogMessageEventCollection


                'Need to convert EventCounts to EventBeforeEvent + EventCounts
                If (mAction.EventCounts = 1) Then
                    mAction.EventBeforeEvent = 1
                    mAction.EventCounts = 0
                End If

                If (mAction.AlertEnabled = True) Then

                    ' An alert ID is kept only if the database still knows it. Otherwise the
                    ' action's alert ID and counter are reset, so a later event can raise a new
                    ' alert.
                    If (IsNothing(mAction.AlertID) = False) Then
                        If (mAction.AlertID.Length > 0) Then
                            If (ServerDBlog.checkIfAlertExist(mAction.AlertID) = False) Then
                                mAction.ResetAlertIDAndCounter()
                            End If
                        End If
                    End If
                    ' A zero threshold is raised to 1, so an enabled alert fires on the first
                    ' qualifying event.
                    If (mAction.EventBeforeAlert = 0) Then
                        mAction.EventBeforeAlert = 1
                    End If
                End If

                ' Prefix entries carry their own alert IDs and get the same existence check, each
                ' reset by its index.
                If (mAction.PrefixArray.Count > 0) Then
                    For i As Integer = 0 To mAction.PrefixArray.Count - 1
                        If (IsNothing(mAction.PrefixArray(i).alertid) = False) Then
                            If (mAction.PrefixArray(i).AlertID.Length > 0) Then
                                If (ServerDBlog.checkIfAlertExist(mAction.PrefixArray(i).AlertID) = False) Then
                                    mAction.ResetAlertIDAndCounterPrefix(i)
                                End If
                            End If
                        End If
                    Next
                End If

            Next


        Catch ex As Exception
            RaiseEvent WriteToErrorLog("LoadEventSettings - " & Me.IPAddress, ex.Message)
            'In case problem - just save new xml
            Dim fs As String = ServerConfiguration.ProfilePath & "\" & IPAddress & ".xml"
            SaveEventSettingsToDisk(fs, LogMessageEventCollection)

        Finally
            writer = Nothing
        End Try
    End Sub

    Public Sub CheckForAlertID()
        Try
            ' An AlertID of "0" counts as no alert and is cleared. Every other non-empty ID is
            ' registered with the device address and log message name in mdAlertEventMapper.
            ' Exceptions end the loop silently.
            For Each mLogMessageEvent As PelbeVel.mLogMessageEventAction In LogMessageEventCollection
                If (String.IsNullOrEmpty(mLogMessageEvent.AlertID) = False) Then
                    If (mLogMessageEvent.AlertID = "0") Then
                        mLogMessageEvent.AlertID = Nothing
                    Else
                        mdAlertEventMapper.AddAlertEventMapping(mLogMessageEvent.AlertID, DeviceConfiguration.IPAddress, mLogMessageEvent.LogMessageName)
                    End If

                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Finds the action holding AlertID and resets the matching alert. When the action has prefix
    ''' entries, only matching prefix entries are reset and the action's own AlertID is not checked.
    ''' Each reset saves the configuration at once, so several matching prefixes cause several
    ''' saves. Any exception, for example from the lookup, is swallowed.
    ''' </summary>
    Public Sub SetAlertIDinLogmessage(AlertID As String, LogMessage As String)
        Try
            Dim idx As Integer = LogMessageEventCollection.FindAlertID(AlertID)

            If (LogMessageEventCollection.Item(idx).PrefixArray.Count > 0) Then
                For i As Integer = 0 To LogMessageEventCollection.Item(idx).PrefixArray.Count - 1
                    If (LogMessageEventCollection.Item(idx).PrefixArray.Item(i).alertid = AlertID) Then
                        LogMessageEventCollection.Item(idx).ResetAlertIDAndCounterPrefix(i)
                        SaveEventConfiguration()
                    End If
                Next
            Else

                If (LogMessageEventCollection.Item(idx).AlertID = AlertID) Then
                    LogMessageEventCollection.Item(idx).ResetAlertIDAndCounter()
                    SaveEventConfiguration()
                End If

            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Ensures every SNMP monitor has an event action named by its event tag, an underscore and its
    ''' monitor ID; for example, tag "X" and ID 7 give "X_7". An existing action only gets its
    ''' notifications replaced, and only when the monitor's notification list is non-empty.
    ''' </summary>
    Public Sub CheckForMonitorEventActionMapping()
        Try
            For Each snmpMonitorConf As SNMPMonitorConfiguration In SNMPMonitorConfigurationCollection
                Dim logMessageEventName As String = ""
                logMessageEventName = mdSyslogFunctions.MonTypeToEventTag(snmpMonitorConf.MonType) & "_" & snmpMonitorConf.MonitorID

                If (EventActionExist(logMessageEventName) = True) Then
                    Dim ActionArray As ArrayList = New ArrayList
                    ActionArray = ServerDBlog.GetAllNotificationsFromMonitor(snmpMonitorConf.NotificationListID)
                    If (ActionArray.Count > 0) Then
                        ApplyNotificationsToEventAction(logMessageEventName, ActionArray)
                    Else
                    End If
                Else
                    ' not found
                    If String.IsNullOrEmpty(logMessageEventName) Then
                        'do nothing
                    Else
                        ' A new action gets fixed defaults: enabled, one event before triggering,
                        ' and collapsing over 60 minutes for both events and alerts. The alert
                        ' switch and alert threshold come from the monitor's threshold settings.
                        Dim mlogMessageEventAction As mLogMessageEventAction = New mLogMessageEventAction
                        mlogMessageEventAction.LogMessageName = logMessageEventName
                        mlogMessageEventAction.EventTag = mdSyslogFunctions.MonTypeToEventTag(snmpMonitorConf.MonType)
                        mlogMessageEventAction.LogMessageType = mdSyslogFunctions.MonTypeToEventTag(snmpMonitorConf.MonType)
                        mlogMessageEventAction.EventDescription = snmpMonitorConf.Description
                        mlogMessageEventAction.EventEnabled = True
                        mlogMessageEventAction.EventBeforeEvent = 1
                        mlogMessageEventAction.EventTimeMinutes = 60
                        mlogMessageEventAction.CollapseEventsEnabled = True

                        mlogMessageEventAction.AlertEnabled = snmpMonitorConf.EnableThreshold
                        mlogMessageEventAction.CollapseAlertEnabled = True
                        mlogMessageEventAction.AlertTimeMinutes = 60
                        mlogMessageEventAction.EventBeforeAlert = snmpMonitorConf.ThresholdAlarmCounts

                        If Not String.IsNullOrEmpty(snmpMonitorConf.NotificationListID) Then
                            mlogMessageEventAction.EventNotificationArray = ServerDBlog.GetAllNotificationsFromMonitor(snmpMonitorConf.NotificationListID)
                        End If

                        AddEventAction(mlogMessageEventAction)
                    End If

                End If
            Next
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' An interval of 0 becomes 60 minutes and is written back to the configuration. A set value of
    ''' N minutes becomes N×60000 ms, so 15 gives 900000. The first discovery runs 5 minutes after
    ''' start and then repeats at that interval. Calling this again replaces the field without
    ''' stopping the previous timer. False means the timer was not created.
    ''' </summary>
    Public Function StartSNMPDiscovery() As Boolean

        Try
            If (DeviceConfiguration.SNMPDiscoveryInterval = 0) Then
                Dim interval As TimeSpan = New TimeSpan(0, 60, 0)
                mSNMPDiscoveryTimerInterval = CLng(interval.TotalMilliseconds)
                DeviceConfiguration.SNMPDiscoveryInterval = 60
            Else
                Dim interval As TimeSpan = New TimeSpan(0, DeviceConfiguration.SNMPDiscoveryInterval, 0)
                mSNMPDiscoveryTimerInterval = CLng(interval.TotalMilliseconds)
            End If




            Dim tc As New TimerCallback(AddressOf SNMPDiscovery)
            snmpDiscoveryTimer = New Threading.Timer(tc, vbNull, CLng(New TimeSpan(0, 5, 0).TotalMilliseconds), mSNMPDiscoveryTimerInterval)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Uses a 2-minute default, written back when unset, and a first check after 10 seconds. The
    ''' start date is set only once, when it is still Date.MinValue, but the average and maximum
    ''' round-trip values are cleared on every start.
    ''' </summary>
    Public Function StartAvailabilityMonitor() As Boolean
        Try
            If (DeviceConfiguration.AvailabilityMonitorInterval = 0) Then
                Dim interval As TimeSpan = New TimeSpan(0, 2, 0)
                mAvailabilityMonitorInterval = CLng(interval.TotalMilliseconds)
                DeviceConfiguration.AvailabilityMonitorInterval = 2
            Else
                Dim interval As TimeSpan = New TimeSpan(0, DeviceConfiguration.AvailabilityMonitorInterval, 0)
                mAvailabilityMonitorInterval = CLng(interval.TotalMilliseconds)
            End If


            Dim tc As New TimerCallback(AddressOf getSnmpUPTime)
            AvailabilityTimer = New Threading.Timer(tc, vbNull, 10000L, mAvailabilityMonitorInterval)

            If (DeviceConfiguration.AvailabilityStartMonitorDateTime = Date.MinValue) Then
                DeviceConfiguration.AvailabilityStartMonitorDateTime = Date.Now
            End If
            DeviceConfiguration.AvailabilityAvgRTT = 0
            DeviceConfiguration.AvailablityMaxRTT = 0

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Uses a 5-minute default, written back when unset, and a first collection 10 seconds after
    ''' start.
    ''' </summary>
    Public Function StartSNMPStatistics() As Boolean
        Try
            If (DeviceConfiguration.SNMPStatisticsInterval = 0) Then
                Dim interval As TimeSpan = New TimeSpan(0, 5, 0)
                mSNMPStatisticsTimerInterval = CLng(interval.TotalMilliseconds)
                DeviceConfiguration.SNMPStatisticsInterval = 5
            Else
                Dim interval As TimeSpan = New TimeSpan(0, DeviceConfiguration.SNMPStatisticsInterval, 0)
                mSNMPStatisticsTimerInterval = CLng(interval.TotalMilliseconds)
            End If


            Dim tc As New TimerCallback(AddressOf SnmpStatistics)
            snmpStatisticsTimer = New Threading.Timer(tc, vbNull, 10000L, mSNMPStatisticsTimerInterval)


            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function


    ''' <summary>
    ''' For each timer, Change(-1, -1) stops future callbacks before Dispose, and the field is then
    ''' set to Nothing. This makes a second call harmless and lets the Start methods create fresh
    ''' timers. A callback already running may still finish. If one step throws, the timers after it
    ''' are left running and the result is False.
    ''' </summary>
    Public Function StopEveryThing() As Boolean

        Try
            If Not IsNothing(snmpStatisticsTimer) Then
                snmpStatisticsTimer.Change(-1, -1)
                snmpStatisticsTimer.Dispose()
                snmpStatisticsTimer = Nothing
            End If

            If Not IsNothing(snmpTimer) Then
                snmpTimer.Change(-1, -1)
                snmpTimer.Dispose()
                snmpTimer = Nothing
            End If


            If Not IsNothing(AvailabilityTimer) Then
                AvailabilityTimer.Change(-1, -1)
                AvailabilityTimer.Dispose()
                AvailabilityTimer = Nothing
            End If

            If Not IsNothing(snmpDiscoveryTimer) Then
                snmpDiscoveryTimer.Change(-1, -1)
                snmpDiscoveryTimer.Dispose()
                snmpDiscoveryTimer = Nothing
            End If

            If Not IsNothing(snmpMonitorTimer) Then
                snmpMonitorTimer.Change(-1, -1)
                snmpMonitorTimer.Dispose()
                snmpMonitorTimer = Nothing
            End If

            If Not IsNothing(PIXConnectionStatsTimer) Then
                PIXConnectionStatsTimer.Change(-1, -1)
                PIXConnectionStatsTimer.Dispose()
                PIXConnectionStatsTimer = Nothing
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Dispose()
    End Sub


End Class
