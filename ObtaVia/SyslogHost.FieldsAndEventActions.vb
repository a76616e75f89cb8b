' Holds one syslog device's runtime state and configuration and keeps three stores in step: the
' in-memory lists and collections, the DeviceConfiguration object, and the database or disk files.
' The SNMP interface methods update both DeviceConfiguration.SNMPInterfaces (what is saved) and
' the private snmpInterfaces list (what is polled), then write the collect flag to the database.
' The event-action methods edit LogMessageEventCollection and then sync monitor notifications.
' Some of them also persist the collection to "<ProfilePath>\<IP>.xml", the same file
' LoadEventConfiguration reads. The constructor must run first, because it starts the per-minute
' statistics timer and wires the SNMP result and error events.
Imports System.Math
Imports System.Threading
Imports PelbeVel
Imports FGSchedule
Imports NSSnmpInfo
Imports NSWMI

Partial Public Class SyslogHost

    Private PIXStats As New PIXConnectionStatsClass
    Private Statistics As New DeviceStatisticsClass
    Private LogMessageCount As New List(Of LogMessageClass)
    Private DenySourceCount As New Collection

    Private snmpClient As New SNMP_Info
    Private snmpInterfaces As New List(Of SNMP_InterfaceTraffic)
    ''' <summary>
    ''' Declared with upper bound 1439, so it has 1440 slots, indexed 0 to 1439, one for each minute
    ''' of a 24-hour day.
    ''' </summary>
    Private PIXConnectionStatsPrMinute(1439) As Long

    Private debug_SNMPDiscovery As Boolean = True


    Private getsrcdst As New srcdstClass
    Public DeviceConfiguration As New DeviceSettings
    Public LogMessageEventCollection As New EventActionCollection
    Public SNMPMessageEventCollection As New EventActionCollection
    Public StatisticsMessageEventCollection As New StatisticsActionCollection
    Public SNMPMonitorConfigurationCollection As New SNMPMonitorCollection
    Private mWindowsServiceList As New List(Of WindowsServiceInfo)


    Public Function SNMPAddInterfaces(ByVal Interfaces As ArrayList) As Boolean
        Try
            ' The saved configuration takes the caller's list as a whole before any merge, so it
            ' always matches the argument. The runtime list below is only merged, and entries
            ' missing from Interfaces stay in it.
            Me.DeviceConfiguration.SNMPInterfaces = Interfaces

            If Interfaces.Count > 0 Then
                For Each nicInterface As SNMP_InterfaceTraffic In Interfaces
                    ' Entries are matched on InterfaceID plus InterfaceType. An existing runtime
                    ' entry takes the new collect flag, and only new ones are flagged RunFirstTime and added.
                    Dim snmpIntface = (From i As SNMP_InterfaceTraffic In Me.snmpInterfaces Where i.InterfaceID = nicInterface.InterfaceID And i.InterfaceType = nicInterface.InterfaceType Select i).FirstOrDefault
                    If IsNothing(snmpIntface) Then
                        nicInterface.RunFirstTime = True
                        Me.snmpInterfaces.Add(nicInterface)
                    Else
                        snmpIntface.CollectStats = nicInterface.CollectStats
                    End If
                    ' The database collect flag is written for every incoming interface, whether
                    ' it was new or already present. The device IP is passed through INET_ATON as
                    ' the device key.
                    ServerDBlog.SNMP_UpdateInterfaceCollect(INET_ATON(Me.IPAddress), nicInterface.InterfaceID, nicInterface.CollectStats, nicInterface.InterfaceType)
                    ServerDBlog.SendErrorMessage("SNMPAddStatisticsInterfaces", "Device " & Me.IPAddress & " Updating CollectStats : Interface = " & nicInterface.InterfaceID & " InterfaceType = " & nicInterface.InterfaceType.ToString)
                Next
            End If
            ' Reached only after the loop finishes. Any exception skips both the save and Return
            ' True, so the function then returns the default False.
            SaveDeviceConfiguration(Me.DeviceConfiguration)
            Return True
        Catch ex As Exception

        End Try
    End Function

    Public Function ClearAllNetworkInterfaces() As ActionResult
        Dim ar As New ActionResult
        Try
            ' The saved interface list is emptied even when the database call below fails or is
            ' skipped.
            If Not IsNothing(Me.DeviceConfiguration.SNMPInterfaces) Then Me.DeviceConfiguration.SNMPInterfaces.Clear()

            ' With no IP address, no database call is made and ar is returned without this method
            ' setting its Status or StatusText.
            If Not String.IsNullOrEmpty(Me.DeviceConfiguration.IPAddress) Then
                If ServerDBlog.SNMP_RemoveAllInterfaces(INET_ATON(Me.DeviceConfiguration.IPAddress)) Then
                    ar.StatusText = "Successfully removed all Network Interfaces"
                    ar.Status = True
                Else
                    ar.StatusText = "Failed to remove all Network Interfaces"
                    ar.Status = False
                End If
            End If
            Return ar
        Catch ex As Exception
            ar.Status = False
            ar.StatusText = "Error in ClearAllNetworkIntefaces " & ex.Message.ToString
            Return ar
        End Try
    End Function

    Public Function UpdateNetworkInterface(ByVal NetworkInterface As SNMP_Interface) As Boolean
        Try
            If Not IsNothing(NetworkInterface) Then
                RaiseEvent WriteToErrorLog("UpdateNetworkInterface", "Interface ID " & NetworkInterface.IfIndex & " Description " & NetworkInterface.IfDescr & " CollectStats " & NetworkInterface.CollectStats.ToString & " InterfaceType " & NetworkInterface.InterfaceType & " " &
                                           "InterfaceName " & NetworkInterface.NodeIfName)
            End If
            ' A missing or empty saved interface list is first filled from getAllSNMPInterfaces.
            ' Without this, the loop below would have nothing to match against.
            If Not IsNothing(Me.DeviceConfiguration.SNMPInterfaces) Then
                If Me.DeviceConfiguration.SNMPInterfaces.Count = 0 Then
                    Me.DeviceConfiguration.SNMPInterfaces = Me.getAllSNMPInterfaces
                End If
            Else
                Me.DeviceConfiguration.SNMPInterfaces = Me.getAllSNMPInterfaces
            End If
            If Not IsNothing(NetworkInterface) Then


                For Each nicInterface As SNMP_InterfaceTraffic In Me.DeviceConfiguration.SNMPInterfaces
                    ' A saved entry must match on ID, type and name, but the runtime lookup just
                    ' below matches on ID and type only. Runtime entries with a different name are
                    ' therefore still updated.
                    If nicInterface.InterfaceID = NetworkInterface.IfIndex And nicInterface.InterfaceType = NetworkInterface.InterfaceType And nicInterface.InterfaceName = NetworkInterface.NodeIfName Then
                        nicInterface.CollectStats = NetworkInterface.CollectStats
                        Dim snmpIntface = (From i As SNMP_InterfaceTraffic In snmpInterfaces Where i.InterfaceID = NetworkInterface.IfIndex And i.InterfaceType = NetworkInterface.InterfaceType Select i).ToList
                        If IsNothing(snmpIntface) Or snmpIntface.Count = 0 Then
                            Dim newSnmpIntface As New SNMP_InterfaceTraffic
                            newSnmpIntface.InterfaceID = NetworkInterface.IfIndex
                            newSnmpIntface.InterfaceType = NetworkInterface.InterfaceType
                            newSnmpIntface.InterfaceName = NetworkInterface.NodeIfName
                            newSnmpIntface.RunFirstTime = True
                            newSnmpIntface.CollectStats = NetworkInterface.CollectStats

                            snmpInterfaces.Add(newSnmpIntface)
                            RaiseEvent WriteToErrorLog("UpdateNetworkInterface-Added", "Interface ID " & NetworkInterface.IfIndex & " Description " & NetworkInterface.IfDescr & " CollectStats " & NetworkInterface.CollectStats.ToString & " InterfaceType " & NetworkInterface.InterfaceType & " " &
                                           "InterfaceName " & NetworkInterface.NodeIfName)
                        Else
                            For Each updIntface In snmpIntface
                                updIntface.CollectStats = NetworkInterface.CollectStats
                                ' Existing runtime entries are also reset to RunFirstTime, just
                                ' like a newly added one.
                                updIntface.RunFirstTime = True
                                RaiseEvent WriteToErrorLog("UpdateNetworkInterface-Updated", "Interface ID " & NetworkInterface.IfIndex & " Description " & NetworkInterface.IfDescr & " CollectStats " & NetworkInterface.CollectStats.ToString & " InterfaceType " & NetworkInterface.InterfaceType & " " &
                                           "InterfaceName " & NetworkInterface.NodeIfName)
                            Next
                        End If
                        ' The database is written once for each matching saved entry, and only
                        ' when one matched. An interface not found in the saved list changes
                        ' nothing.
                        ServerDBlog.SNMP_UpdateInterfaceCollect(INET_ATON(Me.IPAddress), nicInterface.InterfaceID, nicInterface.CollectStats, nicInterface.InterfaceType)
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("UpdateNetworkInterface", ex.Message.ToString)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Order matters: the action is added, then its monitor notifications are synced to the
    ''' database, then the whole collection is written to the profile XML file.
    ''' </summary>
    Public Sub AddEventAction(ByVal LogMessage As mLogMessageEventAction)
        Try
            Me.LogMessageEventCollection.Add(LogMessage)
            UpdateEventActionNotifications(LogMessage)
            SaveEventConfiguration()
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("AddEventAction " & Me.IPAddress, ex.Message.ToString)
        End Try
    End Sub
    Public Function RemoveAllEventActions(ByVal MessageType As String) As Boolean
        Try
            Dim Actions As mLogMessageEventAction
            Dim RemoveActions As New ArrayList
            ' Names are gathered first and removed in a second pass, so the collection is not
            ' changed while For Each is enumerating it.
            For Each Actions In LogMessageEventCollection
                If Actions.LogMessageType = MessageType Then RemoveActions.Add(Actions.LogMessageName)
            Next
            If RemoveActions.Count > 0 Then
                Dim FoundEvent As Integer
                Dim Cnt As Integer
                For Cnt = 0 To RemoveActions.Count - 1
                    ' Each name is looked up again just before removal, because indices move after
                    ' each Remove. A negative result means the name is already gone.
                    FoundEvent = LogMessageEventCollection.Find(RemoveActions.Item(Cnt))
                    If FoundEvent >= 0 Then LogMessageEventCollection.Remove(FoundEvent)
                Next
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function getEventList() As Array
        Try
            Return LogMessageEventCollection.getList
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function getEventActionCollection() As EventActionCollection
        Try
            ' Returns the live collection, not a copy, so callers that change it change this
            ' device's policy.
            Return Me.LogMessageEventCollection
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub SaveEventAction(ByVal inEvent As mLogMessageEventAction)
        Try
            If Not IsNothing(inEvent) Then
                ' Unlike AddEventAction, this updates the collection and the notifications but
                ' does not call SaveEventConfiguration, so the XML file is not rewritten here.
                LogMessageEventCollection.Save(inEvent)
                UpdateEventActionNotifications(inEvent)
            End If

        Catch ex As Exception

        End Try
    End Sub
    Public Sub UpdateEventActionNotifications(ByVal inEvent As mLogMessageEventAction)

        Dim LogMessageNameSplit() As String
        Dim monitor As SNMPMonitorConfiguration
        Dim allNotificationsList As New ArrayList
        Dim notificationsToDelete As New ArrayList
        Try
            If Not IsNothing(inEvent.EventNotificationArray) Then

                ' Only names that split on "_" into exactly two parts are handled, and the second
                ' part is the monitor key. For example, "A_B" looks up monitor "B", while "A_B_C"
                ' gives three parts and is skipped.
                LogMessageNameSplit = Split(inEvent.LogMessageName, "_")
                If LogMessageNameSplit.Length = 2 Then
                    monitor = Me.getMonitorLoaded(LogMessageNameSplit(1))
                    If Not IsNothing(monitor) Then
                        If Not String.IsNullOrEmpty(monitor.NotificationListID) Then

                            ' The monitor's list is made to mirror the event's array in two steps.
                            ' Stored notifications missing from the array are deleted first, then
                            ' array entries not yet stored are added. Either step is skipped
                            ' silently on any exception.
                            allNotificationsList = ServerDBlog.GetAllNotificationsFromMonitor(monitor.NotificationListID)
                            If Not IsNothing(allNotificationsList) Then
                                notificationsToDelete = FindNotificationsToDelete(allNotificationsList, inEvent.EventNotificationArray)
                                For Each notification As String In notificationsToDelete
                                    ServerDBlog.DeleteNotificationFromMonitor(monitor.NotificationListID, notification)
                                Next
                            End If
                            For Each notification As String In inEvent.EventNotificationArray
                                If Not ServerDBlog.ExistNotificationFromMonitor(monitor.NotificationListID, notification) Then
                                    ServerDBlog.AddNotificationToMonitor(monitor.NotificationListID, notification)
                                End If
                            Next
                        End If
                    End If


                End If

            End If

        Catch ex As Exception

        Finally
            LogMessageNameSplit = Nothing
            monitor = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Returns the saved entries that are absent from the loaded list, compared by String.Equals.
    ''' For example, saved {a, b, c} and loaded {b} give {a, c}. The declared return type is Object,
    ''' and a partial list is returned if enumeration fails.
    ''' </summary>
    Public Function FindNotificationsToDelete(ByVal SavedNotifications As ArrayList, LoadedNotifications As ArrayList)
        Dim notificationList As New ArrayList
        Try
            For Each notification As String In SavedNotifications
                If Not LoadedNotifications.Contains(notification) Then
                    notificationList.Add(notification)
                End If
            Next
            Return notificationList
        Catch ex As Exception
            Return notificationList
        End Try
    End Function
    Public Sub ApplyNotificationsToEventAction(ByVal Logmessage As String, ByVal NotificationArray As ArrayList)
        Try
            Dim FoundEvent As Integer
            FoundEvent = LogMessageEventCollection.Find(Logmessage)
            ' Changes only the in-memory action and leaves the database and XML file untouched. A
            ' name that is not found is ignored.
            If FoundEvent <> -1 Then
                LogMessageEventCollection.Item(FoundEvent).EventNotificationArray = NotificationArray
            End If
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("ApplyNotificationToEcentAction - " & Logmessage, ex.Message.ToString)
        End Try
    End Sub

    Public Sub EnableDisableEventAction(ByVal Logmessage As String, ByVal EnableDisable As Boolean)
        Try
            Dim FoundEvent As Integer
            FoundEvent = LogMessageEventCollection.Find(Logmessage)
            ' The index from Find is used without a check. Any exception from the lookup or
            ' assignment is logged through WriteToErrorLog and not rethrown.
            LogMessageEventCollection.Item(FoundEvent).EventEnabled = EnableDisable
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("EnableDisableEventAction - " & Logmessage, ex.Message.ToString)
        End Try
    End Sub
    Public Sub RemoveEventAction(ByVal Logmessage As String)
        Try
            Dim FoundEvent As Integer
            FoundEvent = LogMessageEventCollection.Find(Logmessage)
            LogMessageEventCollection.Remove(FoundEvent)
        Catch ex As Exception

        End Try
    End Sub

    Public Function getEventAction(ByVal Logmessage As String) As mLogMessageEventAction
        Try
            Dim FoundEvent As Integer
            FoundEvent = LogMessageEventCollection.Find(Logmessage)
            ' Any exception during the lookup makes this return Nothing. Callers must therefore
            ' check for Nothing.
            Return LogMessageEventCollection.Item(FoundEvent)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function EventActionExist(ByVal Logmessage As String) As Boolean
        Try
            ' Null or empty names return False without searching the collection.
            If String.IsNullOrEmpty(Logmessage) Then Return False

            If (LogMessageEventCollection.Exist(Logmessage)) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Sub ClearAllStatistics()
        Try
            With Me.Statistics
                .CollectedSyslogEventBySeverity = Nothing
                Me.LogMessageCount = New List(Of LogMessageClass)
                ' ReDim with bound 13 creates 14 zeroed elements, indices 0 to 13, for both
                ' severity arrays. The per-message counts list is replaced as well.
                ReDim .SyslogEventsBySeverity(13)
                ReDim .CollectedSyslogEventBySeverity(13)
                .mtotalSyslogCounts = 0
                ' The configuration's total is mirrored to the freshly zeroed statistics count, so
                ' both read 0.
                Me.DeviceConfiguration.TotalSyslogCounts = .mtotalSyslogCounts
                RaiseEvent WriteToErrorLog("ClearAllStatistics", Me.IPAddress & " Cleared statistcs")
            End With
        Catch ex As Exception

        End Try
    End Sub
    Public Function ApplyNewPolicy(ByVal Policy As EventActionCollection) As Boolean
        Try
            Me.LogMessageEventCollection = Policy
            Dim filename As String = mdConfig.ServerConfiguration.ProfilePath & "\" & Me.IPAddress & ".xml"
            SaveEventSettingsToDisk(filename, LogMessageEventCollection)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function setLogFileTimerState(ByVal State As Boolean) As Boolean
        Try

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Sub New(ByVal inIpaddress As String)

        DeviceConfiguration.IPAddress = inIpaddress
        Me.Statistics.mtotalSyslogCounts = 0
        Me.DeviceConfiguration.Status = DeviceState.Unknown
        Me.DeviceConfiguration.DeviceGroup = 1
        Dim timeSpan As New TimeSpan(0, 1, 0) ' every minute
        ' TimeSpan(0, 1, 0).TotalMilliseconds is 60000. That value is used as both the due time
        ' and the period, so the first callback fires one minute after construction and then every
        ' minute.
        Me.mPixConnectionStatTimerInterval = timeSpan.TotalMilliseconds
        Dim _TimerCallback As New TimerCallback(AddressOf PIXStatsConnectionTimerCallBack)
        Me.PIXConnectionStatsTimer = New Timer(_TimerCallback, VariantType.Null, mPixConnectionStatTimerInterval, mPixConnectionStatTimerInterval)


        ' The handlers are attached outside the Try, so a failure here makes the constructor throw
        ' instead of being swallowed.
        AddHandler PIXStats.PIXConnectionStateError, AddressOf ServerDBLogErrorHandler.ServerDBLog_ErrorHandler
        AddHandler snmpClient.ReturnSNMPInOut, AddressOf saveSNMPInOut
        AddHandler snmpClient.ReturnSNMPInOutAllCounters, AddressOf saveSNMPInOutAllCounters
        AddHandler snmpClient.ReturnSNMPUptimeError, AddressOf SNMPUptime_Error
        AddHandler snmpClient.ReturnSNMPUptime, AddressOf SNMPUptime_Success


        AddHandler snmpClient.ReturnError, AddressOf ServerDBLogErrorHandler.ServerDBLog_ErrorHandler

        Try

            If Me.DeviceConfiguration.LogFileType = LogFileType.UnKnown Then
                Me.DeviceConfiguration.LogFileType = LogFileType.UnKnown
            End If

            Me.DeviceConfiguration.SaveSyslogToFile = True

            Me.DeviceConfiguration.ArchiveLogfile = True
            ' WriteToErrorLog events raised by this class are routed to ServerDBLogErrorHandler
            ' only from this point on.
            AddHandler WriteToErrorLog, AddressOf ServerDBLogErrorHandler.ServerDBLog_ErrorHandler

        Catch ex As Exception

        End Try
    End Sub

    Public Sub LoadEventConfiguration()
        Try
            ' Reads the same "<ProfilePath>\<IP>.xml" path that ApplyNewPolicy and
            ' SaveEventConfiguration write.
            Dim filename As String = mdConfig.ServerConfiguration.ProfilePath & "\" & Me.IPAddress & ".xml"
            LoadEventSettings(filename)
        Catch ex As Exception

        End Try
    End Sub


    Public Sub getSNMPDiscovery()
        Try

        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in getSNMPDiscovery " & Me.DeviceConfiguration.IPAddress, ex.Message)
        End Try
    End Sub


    Public Function AgentAddPerfMem(ByVal DeviceID As String, ByVal IPAddress As String, ByVal StatTime As Long, ByVal MemUsedVal As Long, ByVal MemFreeVal As Long) As Boolean
        Try
            ' Values are stored only while the device is Active or Warning. In any other state the
            ' function reaches its end without Return and gives the default False.
            If Me.DeviceConfiguration.State = DeviceState.Active Or Me.DeviceConfiguration.State = DeviceState.Warning Then
                Me.DeviceConfiguration.LastmemFreeVal = MemFreeVal
                Me.DeviceConfiguration.LastmemUsedVal = MemUsedVal
                ' The last argument is passed as a fixed 0.
                ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), MemUsedVal, MemFreeVal, 0)
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function AgentAddPerfCpu(ByVal DeviceID As String, ByVal IPAddress As String, ByVal StatTime As Long, ByVal CpuVal As Integer) As Boolean
        Try
            If Me.DeviceConfiguration.State = DeviceState.Active Or Me.DeviceConfiguration.State = DeviceState.Warning Then
                ' Here the database write comes before the cached LastCPUUsedVal is updated. If
                ' the write throws, the cached value keeps its old reading.
                ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(Me.IPAddress), CpuVal)
                Me.DeviceConfiguration.LastCPUUsedVal = CpuVal
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub SaveEventConfiguration()
        Try
            Dim filename As String = mdConfig.ServerConfiguration.ProfilePath & "\" & Me.IPAddress & ".xml"
            ' Writes the whole LogMessageEventCollection, not just the changed action. Failures
            ' are reported through WriteToErrorLog.
            SaveEventSettingsToDisk(filename, Me.LogMessageEventCollection)
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("SaveEvenConfiguration " & Me.IPAddress, ex.Message)
        End Try
    End Sub


    Public Sub SaveLogMessageStatistics()
        Try

        Catch ex As Exception

        End Try
    End Sub
End Class
