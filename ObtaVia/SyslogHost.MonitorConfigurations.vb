' Keeps the host's in-memory list of monitor configurations in step with the database and serves
' it to callers. getAllSNMPMonitors fills or refreshes SNMPMonitorConfigurationCollection from
' ServerDBlog rows. The add, update, activate and delete methods all use Find, Add, Save and
' RemoveAt on that same collection, matched by MonitorID. Deleting a monitor also clears its
' notifications and its entry in LogMessageEventCollection. A timer callback stores a per-minute
' PIX connection count, and getSnmpUPTime runs the chosen availability check before copying
' availability figures and monitor status counts into DeviceConfiguration.
Imports System.Net
Imports System.Data.SqlClient
Imports System.Threading
Imports PelbeVel
Imports ObtaVia.mdDefaults

Partial Public Class SyslogHost

#Region "SNMP Monitors"

#Region "Get"

    ''' <summary>
    ''' Returns True only when the query result and its Data are both non-null and no exception is
    ''' raised. A row that fails to map ends the loop through the catch, so later rows are skipped
    ''' and False is returned. Device appears only in the first log line; the query uses mIPAddress
    ''' converted by INET_ATON.
    ''' </summary>
    Private Function getAllSNMPMonitors(ByVal Device As Long) As Boolean
        Dim Monitors As New PelbeVel.DataSetData
        Try
            RaiseEvent WriteToErrorLog("getAllSNMPMonitors " & INET_NTOA(Device), "Loading")
            Monitors = ServerDBlog.SNMPgetAllMonitorsByDevice(INET_ATON(mIPAddress))

            If Not IsNothing(Monitors) Then
                If Not IsNothing(Monitors.Data) Then
                    ' Only the first table is read, and columns are read by position, so the
                    ' column order of the result set is part of the contract. Columns 15 to 18 are
                    ' not read.
                    For Each dr As DataRow In Monitors.Data.Tables(0).Rows
                        ' Find on column 0 decides whether the row replaces an existing entry
                        ' through Save or is appended through Add. Reloading therefore does not
                        ' duplicate a MonitorID that is already loaded.
                        Dim Indexer As Integer = SNMPMonitorConfigurationCollection.Find(dr(0))
                        Dim SNMPMonitorItem As New SNMPMonitorConfiguration

                        SNMPMonitorItem.MonitorID = dr(0)
                        SNMPMonitorItem.Device = dr(1)
                        SNMPMonitorItem.OID = dr(2)
                        ' Every loaded monitor starts as Disabled, and this is the status that
                        ' SNMP_UpdateMonitorStatus writes for the row at the end of each pass.
                        SNMPMonitorItem.Status = MonitorStatus.Disabled
                        ' Nullable columns fall back to fixed defaults: empty texts, no threshold,
                        ' value 0, CheckHigher, one alarm count, no clear threshold and severity
                        ' 1.
                        If Not IsDBNull(dr(3)) Then SNMPMonitorItem.Description = dr(3) Else SNMPMonitorItem.Description = ""
                        SNMPMonitorItem.Interval = dr(4)
                        ' Only the value 1 counts as active, so a stored 2 gives Active False.
                        If dr(5) = 1 Then SNMPMonitorItem.Active = True Else SNMPMonitorItem.Active = False
                        If Not IsDBNull(dr(6)) Then SNMPMonitorItem.Legend = dr(6) Else SNMPMonitorItem.Legend = ""
                        SNMPMonitorItem.DataType = dr(7)
                        If Not IsDBNull(dr(8)) Then SNMPMonitorItem.EnableThreshold = dr(8) Else SNMPMonitorItem.EnableThreshold = False
                        If Not IsDBNull(dr(9)) Then SNMPMonitorItem.ThresholdValue = dr(9) Else SNMPMonitorItem.ThresholdValue = 0
                        If Not IsDBNull(dr(10)) Then SNMPMonitorItem.ThresholdCheckType = dr(10) Else SNMPMonitorItem.ThresholdCheckType = ThresholdCheckType.CheckHigher
                        If Not IsDBNull(dr(11)) Then SNMPMonitorItem.ThresholdAlarmCounts = dr(11) Else SNMPMonitorItem.ThresholdAlarmCounts = 1
                        If Not IsDBNull(dr(12)) Then SNMPMonitorItem.EnableClearThreshold = dr(12) Else SNMPMonitorItem.EnableClearThreshold = False
                        If Not IsDBNull(dr(13)) Then SNMPMonitorItem.ClearThresholdValue = dr(13) Else SNMPMonitorItem.ClearThresholdValue = 0
                        If Not IsDBNull(dr(14)) Then SNMPMonitorItem.AlertSeverityLevel = dr(14) Else SNMPMonitorItem.AlertSeverityLevel = 1

                        If Not IsDBNull(dr(19)) Then SNMPMonitorItem.MonType = dr(19) Else SNMPMonitorItem.MonType = MonitorType.OID
                        If Not IsDBNull(dr(20)) Then SNMPMonitorItem.MonAgentType = dr(20) Else SNMPMonitorItem.MonAgentType = MonitorAgentType.SNMP
                        If Not IsDBNull(dr(21)) Then SNMPMonitorItem.ThresholdStrValue = dr(21) Else SNMPMonitorItem.ThresholdStrValue = ""
                        If Not IsDBNull(dr(22)) Then SNMPMonitorItem.ClearThresholdStrValue = dr(22) Else SNMPMonitorItem.ClearThresholdStrValue = ""
                        If Not IsDBNull(dr(23)) Then SNMPMonitorItem.ValueScale = dr(23) Else SNMPMonitorItem.ValueScale = 0

                        ' A non-null dr(24) of 0, 1 or 2 maps to Division, Multiplication or
                        ' Addig. Any other non-null value leaves ValueScaleType at the new
                        ' object's default, while null gives Division.
                        If Not IsDBNull(dr(24)) Then
                            Select Case dr(24)
                                Case 0 : SNMPMonitorItem.ValueScaleType = ScaleType.Division
                                Case 1 : SNMPMonitorItem.ValueScaleType = ScaleType.Multiplication
                                Case 2 : SNMPMonitorItem.ValueScaleType = ScaleType.Addig
                            End Select
                        Else
                            SNMPMonitorItem.ValueScaleType = ScaleType.Division
                        End If
                        ' ToString turns a DBNull into an empty string, so dr(25) and dr(27) need
                        ' no IsDBNull test.
                        SNMPMonitorItem.WQL = dr(25).ToString
                        ' Any non-zero integer enables notification; for example, 2 gives True.
                        If Not IsDBNull(dr(26)) Then SNMPMonitorItem.EnableNotification = (CInt(dr(26)) <> 0) Else SNMPMonitorItem.EnableNotification = False
                        SNMPMonitorItem.NotificationListID = dr(27).ToString
                        ' An empty notification list ID is replaced by a fresh GUID, so every
                        ' loaded monitor has a non-empty NotificationListID. DeleteSNMPMonitor
                        ' tests for a non-empty ID before clearing notifications.
                        If String.IsNullOrEmpty(SNMPMonitorItem.NotificationListID) Then SNMPMonitorItem.NotificationListID = getGuid.ToString

                        If Indexer <> -1 Then
                            SNMPMonitorConfigurationCollection.Save(SNMPMonitorItem)
                        Else
                            SNMPMonitorConfigurationCollection.Add(SNMPMonitorItem)
                        End If

                        ServerDBlog.SNMP_UpdateMonitorStatus(SNMPMonitorItem)
                    Next
                    ' The logged count covers the whole collection, including entries that were
                    ' already loaded and were not in this result.
                    RaiseEvent WriteToErrorLog("getAllSNMPMonitors " & DeviceConfiguration.IPAddress, "Loaded " & SNMPMonitorConfigurationCollection.Count & " monitors")
                    Return True
                Else
                    RaiseEvent WriteToErrorLog("getAllSNMPMonitors", "No monitors")
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in getAllSNMPMonitors", ex.Message)
            Return False
        Finally
            Monitors = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the collection field itself. When the field is Nothing, or an error is caught, the
    ''' function falls through and returns Nothing.
    ''' </summary>
    Public Function getAllLoadedMonitors() As PelbeVel.SNMPMonitorCollection
        Try
            If Not IsNothing(SNMPMonitorConfigurationCollection) Then Return SNMPMonitorConfigurationCollection
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in getAllLoadedMonitors ", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' An empty collection triggers a full load first, so the first lookup can cost a database
    ''' query. Returns True only when the ID is then found.
    ''' </summary>
    Public Function getMonitorLoadedExist(ByVal MonitorId As Long) As Boolean
        Try
            If SNMPMonitorConfigurationCollection.Count = 0 Then
                getAllSNMPMonitors(INET_ATON(mIPAddress))
            End If

            Dim Indexer As Integer = SNMPMonitorConfigurationCollection.Find(MonitorId)

            If Indexer = -1 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in getMonitorLoadedExist", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike getMonitorLoadedExist, this never loads from the database. It returns Nothing when
    ''' the ID is not loaded or an error is caught.
    ''' </summary>
    Public Function getMonitorLoaded(ByVal MonitorId As Long) As PelbeVel.SNMPMonitorConfiguration
        Try
            Dim Indexer As Integer = SNMPMonitorConfigurationCollection.Find(MonitorId)

            If Indexer = -1 Then
                Return Nothing
            Else
                Return SNMPMonitorConfigurationCollection.Item(Indexer)
            End If
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in getMonitorLoaded", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Scans DeviceConfiguration.SNMPInterfaces in order and returns the first interface whose
    ''' IfIndex equals InterfaceId. It returns Nothing when none matches or an error is caught.
    ''' </summary>
    Public Function getSNMPInterfaceLoaded(ByVal InterfaceId As Long) As PelbeVel.SNMP_Interface
        Try
            For Each snmpInterface As SNMP_Interface In DeviceConfiguration.SNMPInterfaces
                If snmpInterface.IfIndex = InterfaceId Then Return snmpInterface
            Next
            Return Nothing
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in getInterfaceLoaded", ex.Message)
        End Try
    End Function

#End Region

#Region "Add/Update/Delete"

    ''' <summary>
    ''' Rejects a MonitorID that is already loaded and logs the device address and description, so
    ''' this path never adds a second entry with the same ID.
    ''' </summary>
    Public Function AddSNMPMonitor(ByVal SNMPMonitor As PelbeVel.SNMPMonitorConfiguration) As Boolean
        Try
            Dim Indexer As Integer = SNMPMonitorConfigurationCollection.Find(SNMPMonitor.MonitorID)


            If Indexer = -1 Then
                SNMPMonitorConfigurationCollection.Add(SNMPMonitor)
                Return True
            Else
                RaiseEvent WriteToErrorLog("Error in AddSNMP Monitor", Me.IPAddress & " Could not add monitor " & SNMPMonitor.Description)
                Return False
            End If
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in AddSNMPMonitor", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' An unknown ID is handed to AddSNMPMonitor and returns that result without reaching Save. A
    ''' known ID is always saved, replacing the stored entry with the passed object.
    ''' </summary>
    Public Function UpdateSNMPMonitor(ByVal SNMPMonitor As PelbeVel.SNMPMonitorConfiguration) As Boolean
        Try
            Dim Indexer As Integer = SNMPMonitorConfigurationCollection.Find(SNMPMonitor.MonitorID)

            If Indexer = -1 Then
                If AddSNMPMonitor(SNMPMonitor) Then
                    Return True
                Else
                    Return False
                End If
            Else
                ' Deactivating a known monitor resets Status to Disabled, clears both texts and
                ' sets LastValue to 0 on the incoming object. setMonitorActive does the same on
                ' the stored entry and writes its status before Save replaces that entry.
                If Not SNMPMonitor.Active Then
                    SNMPMonitor.Status = MonitorStatus.Disabled
                    SNMPMonitor.StatusText = ""
                    SNMPMonitor.LastTextValue = ""
                    SNMPMonitor.LastValue = 0
                    setMonitorActive(SNMPMonitor.MonitorID, SNMPMonitor.Active)
                End If
            End If

            SNMPMonitorConfigurationCollection.Save(SNMPMonitor)
            Return True
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in UpdateSNMPMonitor", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes the first entry whose MonitorID matches, in place, and writes its status through
    ''' UpdateMonitorStatus. Returns False when no loaded entry matches.
    ''' </summary>
    Function setMonitorActive(ByVal Monitorid As Integer, ByVal Active As Boolean) As Boolean
        Try
            For Each Monitor As SNMPMonitorConfiguration In SNMPMonitorConfigurationCollection
                If Monitor.MonitorID = Monitorid Then
                    Monitor.Active = Active

                    ' Activation leaves Status and the last values as they were; only deactivation
                    ' resets them.
                    If Not Monitor.Active Then
                        Monitor.Status = MonitorStatus.Disabled
                        Monitor.StatusText = ""
                        Monitor.LastTextValue = ""
                        Monitor.LastValue = 0
                    End If

                    UpdateMonitorStatus(Monitor)
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in setMonitorActive", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the database write so that a failure is logged here and does not reach
    ''' setMonitorActive.
    ''' </summary>
    Sub UpdateMonitorStatus(ByVal Monitor As PelbeVel.SNMPMonitorConfiguration)
        Try
            ServerDBlog.SNMP_UpdateMonitorStatus(Monitor)
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in UpdateMonitor", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Steps run in this order: clear notifications, remove the log-event handler, then drop the
    ''' entry from the collection. Returns False when the ID is not loaded.
    ''' </summary>
    Public Function DeleteSNMPMonitor(ByVal MonitorID As Integer) As Boolean
        Dim EventHandler As String
        Try
            Dim Monitor As New PelbeVel.SNMPMonitorConfiguration
            Dim Indexer As Integer = SNMPMonitorConfigurationCollection.Find(CLng(MonitorID))
            Dim LogIndexer As Integer

            If Indexer = -1 Then
                Return False
            Else
                Monitor = SNMPMonitorConfigurationCollection.Item(Indexer)
                If Not String.IsNullOrEmpty(Monitor.NotificationListID) Then
                    ServerDBlog.DeleteAllNotificationsFromMonitor(Monitor.NotificationListID)
                End If

                ' The handler key is built from the monitor type. For example, an OID monitor with
                ' ID 42 gives "SNMPMONITOR_42". CPU, Memory and GlobalServiceMonitor use one
                ' shared name without an ID, so deleting any monitor of those types removes that
                ' shared handler.
                Select Case Monitor.MonType
                    Case MonitorType.CPU : EventHandler = "CPUMONITOR"
                    Case MonitorType.OID : EventHandler = "SNMPMONITOR_" & Monitor.MonitorID.ToString
                    Case MonitorType.Memory : EventHandler = "MEMORYMONITOR"
                    Case MonitorType.Process : EventHandler = "PROCESSMONITOR_" & Monitor.MonitorID.ToString
                    Case MonitorType.ProcessCount : EventHandler = "PROCESSCOUNTMONITOR_" & Monitor.MonitorID.ToString
                    Case MonitorType.Storage : EventHandler = "STORAGEMONITOR_" & Monitor.MonitorID.ToString
                    Case MonitorType.WindowsService : EventHandler = "SERVICEMONITOR_" & Monitor.MonitorID.ToString
                    Case MonitorType.HTTP : EventHandler = "HTTPMONITOR_" & Monitor.MonitorID.ToString
                    Case MonitorType.HTTPS : EventHandler = "HTTPSMONITOR_" & Monitor.MonitorID.ToString
                    Case MonitorType.GlobalServiceMonitor : EventHandler = "GLOBALSERVICEMONITOR"
                End Select

                ' Exist is checked before Find, so Remove is only called with an index that was
                ' found.
                If LogMessageEventCollection.Exist(EventHandler) Then
                    LogIndexer = LogMessageEventCollection.Find(EventHandler)
                    LogMessageEventCollection.Remove(LogIndexer)
                End If

                SNMPMonitorConfigurationCollection.RemoveAt(Indexer)
                Return True
            End If

        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in DeleteSNMPMonitor", ex.Message)
            Return False
        End Try
    End Function

#End Region


#End Region

    ''' <summary>
    ''' Stores the current PIX connection count in the slot for the minute of the day. Exceptions
    ''' are swallowed, so a failure never leaves the callback.
    ''' </summary>
    Private Sub PIXStatsConnectionTimerCallBack(ByVal State As Object)
        Try
            Dim ndate As Date = Date.Now
            Dim midnight As DateTime = New DateTime(Date.Now.Year, Date.Now.Month, Date.Now.Day, 0, 0, 0)
            ' The index is the number of minutes since local midnight. For example, 13:45 gives
            ' 825, so a full day uses slots 0 to 1439. A slot keeps the previous day's value until
            ' the same minute comes round again.
            Dim pixStatIndex As Long = DateDiff(DateInterval.Minute, midnight, ndate)
            PIXConnectionStatsPrMinute(pixStatIndex) = PIXStats.getConnectionStatsCount()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the same array instance that the timer callback writes into, locking on that array
    ''' while taking it. On error it returns Nothing.
    ''' </summary>
    Public Function getPIXStatsConnectionTimerStats() As Array
        Try
            SyncLock PIXConnectionStatsPrMinute
                Return PIXConnectionStatsPrMinute
            End SyncLock
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' A disabled device is only marked Disabled, and nothing else is refreshed. Otherwise, the
    ''' availability check selected by AvailabilityType runs first. The database figures below are
    ''' then read whether or not a check ran.
    ''' </summary>
    Public Sub getSnmpUPTime(state As Object)
        Try
            If DeviceConfiguration.State = DeviceState.Disabled Then
                DeviceConfiguration.Status = MonitorStatus.Disabled
                Exit Sub
            End If

            ''####################################################################
            ''####################################################################
            ''#### Get Availability status and Uptime                         ####
            ''####################################################################
            ''####################################################################

            If DeviceConfiguration.AvailabilityMonitorEnable Then

                ''####################################################################
                ''#### If Retry = 0 and Timeout = 0 then it is the first start   ####
                ''#### Take the default settings if the value is zero            ####
                ''####################################################################
                If DeviceConfiguration.AvailabilityRetryCount = 0 Then
                    ' A zero is treated as unset, and the defaults of 3 retries and 5000 for the
                    ' timeout are written back into DeviceConfiguration, so later runs see them.
                    DeviceConfiguration.AvailabilityRetryCount = 3
                End If
                If DeviceConfiguration.AvailabilityTimeout = 0 Then
                    DeviceConfiguration.AvailabilityTimeout = 5000
                End If

                ''####################################################################
                ''#### Check Availability using SNMP                             ####
                ''####################################################################
                If DeviceConfiguration.AvailabilityType = AvailabilityMonitor.SNMP Then

                    ' The SNMP check is skipped when no read community is configured.
                    If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialSNMP.CommunityRead) Then
                        AvailabilityMonitor_SNMP()
                    End If

                    ''####################################################################
                    ''#### Check Availability using Network Agent (Ping Agent)       ####
                    ''#### If no Network agent Ping local                            ####
                    ''####################################################################
                ElseIf DeviceConfiguration.AvailabilityType = AvailabilityMonitor.PING Then

                    ' Pings through the network agent when an agent ID is set, and otherwise pings
                    ' locally.
                    If Not String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                        AvailabilityMonitor_PING_NetworkAgent(DeviceConfiguration.NetworkAgentID)
                    Else
                        AvailabilityMonitor_PING()
                    End If

                    ''####################################################################
                    ''#### Check Availability using Agent (UPTIME)                   ####
                    ''####################################################################
                ElseIf DeviceConfiguration.AvailabilityType = AvailabilityMonitor.Agent Then

                    AvailabilityMonitor_Agent()

                    ''####################################################################
                    ''#### Check Availability using VMWARE                           ####
                    ''####################################################################
                ElseIf DeviceConfiguration.AvailabilityType = AvailabilityMonitor.VMWare Then

                    ' Only the exact DeviceType "VMHOST" selects the host variant; every other
                    ' VMware device uses the guest check.
                    If DeviceConfiguration.DeviceType = "VMHOST" Then
                        AvailabilityMonitor_VMwareHost()
                    Else
                        AvailabilityMonitor_VMware()
                    End If
                End If


            End If

            ''####################################################################
            ''####################################################################
            ''#### Get Availability                                           ####
            ''####################################################################
            ''####################################################################
            Dim AvailabilityN As PelbeVel.AvailabilityByDevice
            ' Each database read has its own Try, so a failure in one still lets the others run.
            ' Failures are silent and leave the previous DeviceConfiguration value in place.
            Try
                AvailabilityN = ServerDBlog.getAvailabilityByDevice(mIPAddress, PelbeVel.PredefinedReportTime.Today)

                If Not IsNothing(AvailabilityN) Then
                    ' The percentage is formatted with two decimals; for example, 99.5 becomes
                    ' "99.50". A missing result gives 0.
                    DeviceConfiguration.AvailabilityToday = AvailabilityN.AvailabilityPercent.ToString("N2")
                Else
                    DeviceConfiguration.AvailabilityToday = 0
                End If
            Catch ex As Exception

            Finally
                AvailabilityN = Nothing
            End Try

            Try
                AvailabilityN = ServerDBlog.getAvailabilityByDevice(mIPAddress, PelbeVel.PredefinedReportTime.Yesterday)
                If Not IsNothing(AvailabilityN) Then
                    DeviceConfiguration.AvailabilityYesterday = AvailabilityN.AvailabilityPercent.ToString("N2")
                Else
                    DeviceConfiguration.AvailabilityYesterday = 0
                End If
            Catch ex As Exception

            Finally
                AvailabilityN = Nothing
            End Try

            Dim Monitors_OK As Integer
            Try
                ' Status codes 1, 0 and 2 are read in turn and stored as MonitorsOk, MonitorsDown
                ' and MonitorsExceeded.
                Monitors_OK = ServerDBlog.getServicesStatusByDevice(mIPAddress, 1)
                DeviceConfiguration.MonitorsOk = Monitors_OK
            Catch ex As Exception
            Finally
                Monitors_OK = 0
            End Try

            Dim Monitors_Down As Integer
            Try
                Monitors_Down = ServerDBlog.getServicesStatusByDevice(mIPAddress, 0)
                DeviceConfiguration.MonitorsDown = Monitors_Down

            Catch ex As Exception
            Finally
                Monitors_Down = 0
            End Try

            Dim Monitors_Exceeded As Integer
            Try
                Monitors_Exceeded = ServerDBlog.getServicesStatusByDevice(mIPAddress, 2)
                DeviceConfiguration.MonitorsExceeded = Monitors_Exceeded
            Catch ex As Exception
            Finally
                Monitors_Exceeded = 0
            End Try
        Catch ex As Exception
            ' Catches anything the inner blocks do not, such as a failure in the availability
            ' checks, and logs it with the device address.
            RaiseEvent WriteToErrorLog("getSnmpUPTime End" & Me.IPAddress, ex.Message)
        End Try
    End Sub

End Class
