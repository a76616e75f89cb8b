' Manages Windows management (WMI) access and VMware datastore monitoring for the device this host
' represents. WMIgetInstancessFromClass creates the shared WMIAgent field on first use, attaches
' its events to the handlers in this region, and connects before querying. The reboot and shutdown
' calls rely on that agent already existing and being connected. Process events move each monitor
' through a small state machine kept in its OldCounterStrValue, then go through an optional
' threshold check and are saved. The VMware method refreshes the VM agent, writes usage
' statistics, updates five named data buckets on the monitor and saves its status.
Imports System.ComponentModel
Imports System.ServiceModel.Syndication
Imports PelbeVel
Imports FGReport
Imports FGSchedule
Imports FGServerCommGeneral
Imports Microsoft.VisualBasic.CallType
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports NeoSecTransfer
Imports NSSnmpInfo
Imports NSWMI
Imports RedFishApiStandard
Imports System.Math
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports nsvmware
Imports System.Net.Mail
Imports System.DirectoryServices
Imports FGAlerter
Imports NSMSTeams
Imports NSslackClient
Imports NSPIXActions

Partial Public Class SyslogHost

#Region "WMI"
    ''' <summary>
    ''' Returns the instance list of a WMI class, or Nothing when there is no agent, no connection
    ''' or an exception. An existing agent gets its credentials and server reloaded from
    ''' DeviceConfiguration on every call, so configuration edits apply without rebuilding it, and
    ''' it gets one reconnect attempt. A new agent is created only when both WMI username and
    ''' password are non-empty. Otherwise control falls through to the final Return Nothing.
    ''' </summary>
    Public Function WMIgetInstancessFromClass(WMIClass As String) As List(Of String)
        Try
            If Not IsNothing(WMIAgent) Then
                WMIAgent.Username = Me.DeviceConfiguration.WMIUsername
                WMIAgent.Password = Me.DeviceConfiguration.WMIPassword
                WMIAgent.Domain = Me.DeviceConfiguration.WMIDomain
                WMIAgent.Server = Me.DeviceConfiguration.IPAddress
                If Not WMIAgent.IsConnected Then
                    WMIAgent.WMIConnect(True)
                    If Not WMIAgent.IsConnected Then
                        Return Nothing
                    End If
                End If
                Return WMIAgent.WMIgetAllInstancesFromClass(WMIClass)
            Else
                If Me.DeviceConfiguration.WMIUsername.Length > 0 And Me.DeviceConfiguration.WMIPassword.Length > 0 Then
                    ' The agent is built from the credential object, the host's own IPAddress and
                    ' the agentless event log flag, and is kept in the field for later calls.
                    WMIAgent = New WMIClass(Me.DeviceConfiguration.CredentialWMI, Me.IPAddress, DeviceConfiguration.WMIAgentLessEventLog)
                    ' Handlers are attached only here, when the agent is created. Reused agents
                    ' take the other branch, so each event reaches its handler once and is not
                    ' delivered again through duplicate subscriptions.
                    AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                    AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent

                    AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                    AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                    AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                    AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                    AddHandler WMIAgent.WMIDebug, AddressOf WMIDebugHandler

                    ' WMIConnect(True) reports success directly, so a new agent that fails to
                    ' connect returns Nothing and stays in the field for the next call to retry.
                    If WMIAgent.WMIConnect(True) Then
                        Return WMIAgent.WMIgetAllInstancesFromClass(WMIClass)
                    Else
                        Return Nothing
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
        ' Reached after a swallowed exception or when credentials are missing for a first-time
        ' agent.
        Return Nothing
    End Function
    ''' <summary>
    ''' When Enhanced is False, the parameterless WMIRebootDeviceEnhanced2 runs and Comment and time
    ''' are ignored. When Enhanced is True, both are passed on. If the agent is not connected, no
    ''' Return runs and the function yields the Boolean default, False. If WMIAgent is Nothing, the
    ''' resulting exception is caught and False is returned.
    ''' </summary>
    Public Function WMIRebootDevice(Enhanced As Boolean, Optional Comment As String = "", Optional time As Integer = 0) As Boolean
        Try
            If WMIAgent.IsConnected Then
                If Not Enhanced Then
                    Return WMIAgent.WMIRebootDeviceEnhanced2()
                Else
                    Return WMIAgent.WMIRebootDeviceEnhanced(Comment, time)
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Mirrors WMIRebootDevice for shutdown: Comment and time matter only when Enhanced is True. A
    ''' disconnected agent or a missing agent yields False.
    ''' </summary>
    Public Function WMIShutdownDevice(Enhanced As Boolean, Optional Comment As String = "", Optional time As Integer = 0) As Boolean
        Try
            If WMIAgent.IsConnected Then
                If Not Enhanced Then
                    Return WMIAgent.WMIShutdownDeviceEnhanced2()

                Else
                    Return WMIAgent.WMIShutdownDeviceEnhanced(Comment, time)
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Raised by the agent for process monitors. The stored state is one of "", "Stopped",
    ''' "Running" or "Restarted". Per the console text, Status 1 means available and Status 2 means
    ''' lost. Any other stored value matches no case, so Status is left as it was. A Nothing
    ''' EventType skips the state machine but still reaches the threshold check and the save.
    ''' </summary>
    Private Sub WMIProcessHandler(Device As String, EventType As String, Monitor As PelbeVel.SNMPMonitorConfiguration, Message As String)
        Try
            If Not IsNothing(EventType) Then
                ' From Stopped, only RUNNING, RESTARTED or STARTED recover, and all three go to
                ' "Running", not "Restarted". Any other event keeps Stopped with Status 2.
                Select Case Monitor.OldCounterStrValue
                    Case "Stopped"
                        If EventType = "PROCESS_RUNNING" Or EventType = "PROCESS_RESTARTED" Or EventType = "PROCESS_STARTED" Then
                            'Process Tjeneste Started
                            Console.WriteLine("Process Started - Avail = 100 %/Loss = 0% -> Raiseevent")
                            Monitor.Status = 1
                            Monitor.OldCounterStrValue = "Running"
                        Else
                            Console.WriteLine("Process Still Stopped - Avail = 0%/Loss = 100%")
                            Monitor.Status = 2
                            Monitor.OldCounterStrValue = "Stopped"

                        End If

                    ' From Running, PROCESS_STOPPED or PROCESS_NOTRUNNING leads to Stopped. Every
                    ' other event type, known or not, keeps the process counted as running.
                    Case "Running"
                        If EventType = "PROCESS_STOPPED" Or EventType = "PROCESS_NOTRUNNING" Then
                            'Process Tjeneste Stopped
                            Console.WriteLine("Process Stopped ' Avail = 0%/Loss = 100% -> Raiseevent ")
                            Monitor.Status = 2
                            Monitor.OldCounterStrValue = "Stopped"
                        ElseIf EventType = "PROCESS_RESTARTED" Then
                            'Process Tjeneste Started
                            Console.WriteLine("Process Running - Avail = 100%/Loss = 0%")
                            Monitor.Status = 1
                            ' RESTARTED keeps a separate "Restarted" state with Status 1. The
                            ' Restarted case below applies the same rules as Running, so a later
                            ' stop is handled identically.
                            Monitor.OldCounterStrValue = "Restarted"
                        Else
                            Console.WriteLine("Process Running - Avail = 100%/Loss = 0%")
                            Monitor.Status = 1
                            Monitor.OldCounterStrValue = "Running"

                        End If


                    ' Same transitions as Running: a stop goes to Stopped/2, RESTARTED stays
                    ' Restarted/1, and anything else becomes Running/1.
                    Case "Restarted"
                        If EventType = "PROCESS_STOPPED" Or EventType = "PROCESS_NOTRUNNING" Then
                            'Process Tjeneste Stopped
                            Console.WriteLine("Process Stopped ' Avail = 0%/Loss = 100% -> Raiseevent ")
                            Monitor.Status = 2
                            Monitor.OldCounterStrValue = "Stopped"
                        ElseIf EventType = "PROCESS_RESTARTED" Then
                            'Process Tjeneste Started
                            Console.WriteLine("Process Running - Avail = 100%/Loss = 0%")
                            Monitor.Status = 1
                            Monitor.OldCounterStrValue = "Restarted"
                        Else
                            Console.WriteLine("Process Running - Avail = 100%/Loss = 0%")
                            Monitor.Status = 1
                            Monitor.OldCounterStrValue = "Running"

                        End If

                    ' First event for a monitor with no stored state. The inner Select and the If
                    ' chain after it set the same state, and only the If chain also sets Status.
                    ' An unrecognised event type leaves the state "" and Status untouched, so the
                    ' next event is again treated as the first. For example, a first
                    ' PROCESS_NOTRUNNING gives Stopped/2, and a following PROCESS_STARTED gives
                    ' Running/1.
                    Case ""
                        Select Case EventType
                            Case "PROCESS_STOPPED"
                                Monitor.OldCounterStrValue = "Stopped"
                            Case "PROCESS_STARTED"
                                Monitor.OldCounterStrValue = "Running"

                            Case "PROCESS_RUNNING"
                                Monitor.OldCounterStrValue = "Running"

                            Case "PROCESS_RESTARTED"
                                Monitor.OldCounterStrValue = "Restarted"

                            Case "PROCESS_NOTRUNNING"
                                Monitor.OldCounterStrValue = "Stopped"

                        End Select
                        If EventType = "PROCESS_STOPPED" Then
                            'Process Tjeneste Stopped
                            Console.WriteLine("First Time Process Stopped ' Avail = 0%/Loss = 100%")
                            Monitor.Status = 2
                            Monitor.OldCounterStrValue = "Stopped"
                        ElseIf EventType = "PROCESS_RUNNING" Then
                            'Process Tjeneste Started
                            Console.WriteLine("First Time Process Running - Avail = 100%/Loss = 0%")
                            Monitor.Status = 1
                            Monitor.OldCounterStrValue = "Running"

                        ElseIf EventType = "PROCESS_STARTED" Then
                            'Process Tjeneste Started
                            Console.WriteLine("First Time Process Running - Avail = 100%/Loss = 0%")
                            Monitor.Status = 1
                            Monitor.OldCounterStrValue = "Running"

                        ElseIf EventType = "PROCESS_RESTARTED" Then
                            'Process Tjeneste Started
                            Console.WriteLine("First Time Process Running - Avail = 100%/Loss = 0%")
                            Monitor.Status = 1
                            Monitor.OldCounterStrValue = "Restarted"
                        ElseIf EventType = "PROCESS_NOTRUNNING" Then
                            Console.WriteLine("First Time Process Stopped ' Avail = 0%/Loss = 100%")
                            Monitor.Status = 2
                            Monitor.OldCounterStrValue = "Stopped"
                        End If

                End Select
            Else

            End If
            ' The threshold check runs only if an event action is registered under
            ' "PROCESSMONITOR_" plus the monitor ID, e.g. "PROCESSMONITOR_42". Its returned
            ' monitor replaces the local reference that is saved next, and it is passed the string
            ' state, not Status.
            Dim index As Integer = 0
            index = LogMessageEventCollection.Find("PROCESSMONITOR_" & Monitor.MonitorID)
            If index >= 0 Then
                Dim newMessageEvent As PelbeVel.mLogMessageEventAction = New PelbeVel.mLogMessageEventAction
                newMessageEvent = LogMessageEventCollection.Item(index)
                Monitor = mdThresholdHandler.checkStringBasedMonitorThreshold(Monitor, Monitor.OldCounterStrValue, DeviceConfiguration, Monitor.MonitorUTCTime, newMessageEvent)
            End If

            ' Saved on every event, even when neither the state nor the threshold changed
            ' anything.
            ServerDBlog.SNMP_UpdateMonitorStatus(Monitor)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Forwards agent debug text into the host's error log event.
    ''' </summary>
    Private Sub WMIDebugHandler(Device As String, Message As String)
        Try
            RaiseEvent WriteToErrorLog("WMI Debug ", Device & "Message : " & Message)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only Device, EventType and Message are logged; the Monitor argument is not used here.
    ''' </summary>
    Private Sub WMIErrorHandler(Device As String, EventType As String, Monitor As PelbeVel.SNMPMonitorConfiguration, Message As String)
        Try
            RaiseEvent WriteToErrorLog("WMI Error ", Device & " Eventtype : " & EventType & "Message : " & Message)

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Queues each Windows event log entry as a "WindowsEventLog" event. Its UTC time is passed
    ''' both raw and converted to a local date, under the configured device IP address.
    ''' </summary>
    Private Sub WMIEventLogHandler(EventLog As PelbeVel.DbQueueData)
        Try
            PutEventData(EventLog.UTCTime, datimeFunctions.UTCtoDate(EventLog.UTCTime), Me.DeviceConfiguration.IPAddress, "WindowsEventLog", EventLog, 0)
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "VMWarePlugin"

    ''' <summary>
    ''' Polls the VMware datastore named by snmpconf.OID and records its usage. A disconnected agent
    ''' writes a zeroed statistics row and sets Status 0 with empty text before returning. If the
    ''' agent or the data is Nothing, nothing is written and the status is not saved.
    ''' </summary>
    Public Sub MonitorVMware_Storage(snmpconf As PelbeVel.SNMPMonitorConfiguration, StatTime As Long)
        Try
            ' Called on every poll so a missing VM agent can be set up or reattached. If VMAgent
            ' is still Nothing afterwards, the poll does nothing.
            Call InitVMAgent()
            If Not IsNothing(VMAgent) Then
                Dim data As PelbeVel.StorageData
                If VMAgent.isConnected Then
                    data = VMAgent.getDatastoreData(snmpconf.OID)
                Else
                    ' Writes the same zeroed row, with a final 100, that the no-data branch
                    ' writes, so the chart shows a gap rather than stale values.
                    Call ServerDBlog.WriteDataDeviceStorageUsageStatisticsToDB(StatTime, INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorID, 0, 0, 0, 0, 0, 100)
                    snmpconf.Status = 0
                    snmpconf.StatusText = ""
                    Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Return
                End If
                If Not IsNothing(data) Then
                    If Not IsNothing(data) > 0 Then
                        Dim freestorage As Int64 = data.freestorage
                        Dim total As Int64 = data.totalstorage
                        Dim used As Int64 = data.usedstorage
                        ' "/" is floating-point division and the assignment rounds the result to
                        ' Int64, with halves going to the even number. For example, used 300 of
                        ' 800 gives 37.5 → 38, and free 500 of 800 gives 62.5 → 62. A total of
                        ' zero makes the conversion overflow, and control goes to the outer Catch.
                        Dim usedpercent As Int64 = (used / total) * 100

                        Dim freepercent As Int64 = (freestorage / total) * 100
                        ' Statistics are written before the buckets and the threshold check, so a
                        ' later failure does not lose the row.
                        Call ServerDBlog.WriteDataDeviceStorageUsageStatisticsToDB(StatTime, INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorID, total, used, freestorage, freepercent, usedpercent, 0)
                        Try
                            ' Each bucket is updated in place when DataBucketKeyExist finds its
                            ' key, and appended otherwise. Every bucket has its own Try, so one
                            ' failure does not skip the rest.
                            Dim TotalBucket As PelbeVel.DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZESTORAGE")
                            If Not IsNothing(TotalBucket) Then
                                TotalBucket.Val = total
                                TotalBucket.DateTimeUTC = StatTime
                            Else
                                Dim newBucket As New PelbeVel.DataBucket
                                newBucket.Key = "TOTALSIZESTORAGE"
                                newBucket.Description = "Total Storage size in Bytes"
                                newBucket.MonType = MonitorType.BytesType
                                newBucket.Val = total
                                newBucket.DateTimeUTC = StatTime
                                newBucket.Legend = "Bytes"
                                snmpconf.DataBuckets.Add(newBucket)
                            End If
                        Catch ex As Exception

                        End Try
                        Try
                            ' Same update-or-add pattern as above, for free bytes.
                            Dim FreeBucket As PelbeVel.DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREESTORAGE")
                            If Not IsNothing(FreeBucket) Then
                                FreeBucket.Val = freestorage
                                FreeBucket.DateTimeUTC = StatTime
                            Else
                                Dim newBucket As New PelbeVel.DataBucket
                                newBucket.Key = "FREESTORAGE"
                                newBucket.Description = "Free Storage in Bytes"
                                newBucket.MonType = MonitorType.BytesType
                                newBucket.Val = freestorage
                                newBucket.DateTimeUTC = StatTime
                                newBucket.Legend = "Bytes"
                                snmpconf.DataBuckets.Add(newBucket)
                            End If
                        Catch ex As Exception

                        End Try
                        Try
                            ' Same pattern, for the rounded free percentage.
                            Dim FreePercentBucket As PelbeVel.DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREESTORAGEPERCENT")
                            If Not IsNothing(FreePercentBucket) Then
                                FreePercentBucket.Val = freepercent
                                FreePercentBucket.DateTimeUTC = StatTime
                            Else
                                Dim newBucket As New PelbeVel.DataBucket
                                newBucket.Key = "FREESTORAGEPERCENT"
                                newBucket.Description = "Free Storage in Percent"
                                newBucket.MonType = MonitorType.BytesType
                                newBucket.Val = freepercent
                                newBucket.DateTimeUTC = StatTime
                                newBucket.Legend = "%"
                                snmpconf.DataBuckets.Add(newBucket)
                            End If
                        Catch ex As Exception

                        End Try
                        Try
                            ' Same pattern, for used bytes.
                            Dim UsedBucket As PelbeVel.DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDSTORAGE")
                            If Not IsNothing(UsedBucket) Then
                                UsedBucket.Val = used
                                UsedBucket.DateTimeUTC = StatTime
                            Else
                                Dim newBucket As New PelbeVel.DataBucket
                                newBucket.Key = "USEDSTORAGE"
                                newBucket.Description = "Used Storage in Bytes"
                                newBucket.MonType = MonitorType.BytesType
                                newBucket.Val = used
                                newBucket.DateTimeUTC = StatTime
                                newBucket.Legend = "Bytes"
                                snmpconf.DataBuckets.Add(newBucket)
                            End If
                        Catch ex As Exception

                        End Try
                        Try
                            ' Same pattern, for the rounded used percentage.
                            Dim UsedPercentBucket As PelbeVel.DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDSTORAGEPERCENT")
                            If Not IsNothing(UsedPercentBucket) Then
                                UsedPercentBucket.Val = usedpercent
                                UsedPercentBucket.DateTimeUTC = StatTime
                            Else
                                Dim newBucket As New PelbeVel.DataBucket
                                newBucket.Key = "USEDSTORAGEPERCENT"
                                newBucket.Description = "Used Storage in Percent"
                                newBucket.MonType = MonitorType.BytesType
                                newBucket.Val = usedpercent
                                newBucket.DateTimeUTC = StatTime
                                newBucket.Legend = "%"
                                snmpconf.DataBuckets.Add(newBucket)
                            End If
                        Catch ex As Exception

                        End Try

                        ' OK is set before the threshold check so that the check can override it.
                        snmpconf.Status = 1
                        snmpconf.StatusText = "OK"
                        ' For example, "Used 38% - Free " followed by the short size text of free
                        ' and of total. LastValue carries the same rounded used percentage.
                        snmpconf.LastTextValue = "Used " & usedpercent & "% - Free " & mdSyslogFunctions.CalcBytesShortSizeDescr(freestorage) & " of " & mdSyslogFunctions.CalcBytesShortSizeDescr(total)
                        snmpconf.LastValue = usedpercent

                        Dim index As Integer = 0
                        ' The threshold under "STORAGEMONITOR_" plus the monitor ID is checked
                        ' against free bytes, not a percentage.
                        index = LogMessageEventCollection.Find("STORAGEMONITOR_" & snmpconf.MonitorID)
                        If index >= 0 Then
                            Dim newMessageEvent As PelbeVel.mLogMessageEventAction = New PelbeVel.mLogMessageEventAction
                            newMessageEvent = LogMessageEventCollection.Item(index)
                            snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, freestorage, Me.DeviceConfiguration, StatTime, newMessageEvent)
                        Else
                        End If
                        ' The monitor, possibly replaced by the threshold check, is saved with its
                        ' updated buckets.
                        Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Else
                        'Not in list remove
                        Call ServerDBlog.WriteDataDeviceStorageUsageStatisticsToDB(StatTime, INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorID, 0, 0, 0, 0, 0, 100)
                        ' Status 0 with explanatory text, after the same zeroed statistics row as
                        ' the disconnected case.
                        snmpconf.Status = 0
                        snmpconf.StatusText = "No VMware Agent Instance"
                        Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure is logged with the device address decoded from snmpconf.Device, and the
            ' monitor is saved with Status 0 and the exception text as StatusText.
            RaiseEvent WriteToErrorLog("Error in MonitorVMware_Storage on " & INET_NTOA(snmpconf.Device), ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub
#End Region

End Class
