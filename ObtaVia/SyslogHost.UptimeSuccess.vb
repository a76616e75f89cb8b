' Turns successful availability readings for one monitored device into status, downtime and alert
' bookkeeping. SNMPUptime_Success and Reachability_Success both stamp the poll time and close an
' open outage. Closing an outage adds its length to the downtime total, releases the down alert's
' mapping and raises a TIMEOUT_UP event; both handlers then save the event configuration and push
' the device status to the database. SNMPUptime_Success also compares each uptime value with the
' previous one and raises UPTIME_CHANGED when it drops, while checkSNMPUptimeSNMPDescriptionChange
' raises SNMP_DESCR_CHANGED for a text from its caller. Every event takes the same path: look up
' the named entry in LogMessageEventCollection, let CheckEvent decide between a new alert, an
' update or nothing, raise notifications, and hand a DbQueueData record to ServerDBlog. State
' shared across calls lives in DeviceConfiguration, SNMP_Notavailable, OldSNMPSysuptime and
' EventIdentity.
Imports PelbeVel
Imports System.Threading
Imports System.Xml
Imports FGAlerter
Imports NSMSTeams
Imports NSSnmpInfo
Imports System.Net
Imports System.Net.Sockets
Imports System.ComponentModel

Partial Public Class SyslogHost

#Region "Copy of some Routines needed in this module"

    ''' <summary>
    ''' Handles one successful uptime reading, and the order of its steps matters. Poll counters are
    ''' updated first, then the drop check runs against the previous reading, then any open outage
    ''' is closed. OldSNMPSysuptime is replaced only at the very end, so the next call compares
    ''' against this value. A reading equal to or above the previous one only marks the device up.
    ''' </summary>
    Public Sub SNMPUptime_Success(ByVal inSNMPTime As Long)
        Try
            ' The downtime calculation further down subtracts from this timestamp, so it has to be
            ' set before the outage branch runs.
            DeviceConfiguration.AvailabilityLastMonitorDateTime = Date.Now
            DeviceConfiguration.AvailabilityCount = DeviceConfiguration.AvailabilityCount + 1

            ' A lower value than the stored previous reading means the counter restarted. Example:
            ' previous 500000 and new 1200 gives 1200 < 500000, so UPTIME_CHANGED is handled.
            ' Equal values fall to the Else branch and raise nothing.
            If inSNMPTime < OldSNMPSysuptime Then
                ' Status is set to up on both sides of the drop check, so a restart is not itself
                ' treated as an outage.
                DeviceConfiguration.Status = DeviceStatus.Up
                'went from uptime to uptime, means reboot

                Dim mevent As String = "UPTIME_CHANGED"
                Dim mlogmessageindex As Integer
                Dim mLogMessageEventHandlerReturn As LogMessageEventReturn
                Dim mCurrentDateTime As DateTime = DateTime.Now
                Dim alertdescription As String = "SNMP UPTIME changed - device has been restarted"

                ' The old and new values are logged before the event lookup, so the restart is
                ' recorded even when no UPTIME_CHANGED entry exists or the entry is disabled.
                RaiseEvent WriteToErrorLog("SNMPUptime_Success " & IPAddress, "Newtime " & CStr(inSNMPTime) & " Oldtime " & CStr(OldSNMPSysuptime))
                ' Find gives a negative index when no entry carries this name; the whole alert
                ' path is then skipped, and only status and uptime are updated.
                mlogmessageindex = LogMessageEventCollection.Find(mevent)
                If mlogmessageindex >= 0 Then
                    If LogMessageEventCollection(mlogmessageindex).EventEnabled = True Then
                        ' CheckEvent receives the fixed description and the current time. Its
                        ' result decides below whether a new alert is created, an existing one
                        ' updated, or nothing queued.
                        mLogMessageEventHandlerReturn = LogMessageEventCollection(mlogmessageindex).CheckEvent(mCurrentDateTime, alertdescription)
                        ' Device address and name are attached only when CheckEvent reports
                        ' success, yet the result object is used in the alert path whatever its
                        ' Status is.
                        If mLogMessageEventHandlerReturn.Status = True Then
                            mLogMessageEventHandlerReturn.DeviceIPAddress = DeviceConfiguration.IPAddress
                            mLogMessageEventHandlerReturn.DeviceName = DeviceConfiguration.HostName
                        End If
                        ' With alerts disabled, CheckEvent has still run for this entry, but
                        ' nothing is sent or queued.
                        If LogMessageEventCollection(mlogmessageindex).AlertEnabled = True Then
                            Dim mUTCTime As Long
                            ' Stamped with the long time pattern, which carries seconds, before
                            ' the result is handed to each notification below.
                            mUTCTime = datimeFunctions.DateToUtc(DateAndTime.Month(Date.Now), DateAndTime.Day(Date.Now), Date.Now.ToLongTimeString, Date.Today.Year)
                            mLogMessageEventHandlerReturn.UTCTime = mUTCTime
                            If LogMessageEventCollection(mlogmessageindex).EventNotificationEnabled = True Then
                                Dim notificationIndex As Integer
                                ' Raises one AlertByNotification event per entry, converting each
                                ' entry with CStr; an empty array raises none.
                                For notificationIndex = 0 To LogMessageEventCollection(mlogmessageindex).EventNotificationArray.Count - 1
                                    RaiseEvent AlertByNotification(CStr(LogMessageEventCollection(mlogmessageindex).EventNotificationArray.Item(notificationIndex)), alertdescription, mLogMessageEventHandlerReturn, PelbeVel.SeverityTypes.minor)
                                Next
                            End If
                            ' New-alert path. A fresh alert GUID is created, stored on the event
                            ' entry and registered by AddAlertEventMapping under this device and
                            ' event name. The queue record then asks for both an alert and an
                            ' event, each with a count of 1.
                            If mLogMessageEventHandlerReturn.CreateAlert = True Then
                                Dim mDBQueueData As New DbQueueData
                                mDBQueueData.Device = mIPAddress
                                mDBQueueData.EventTag = "UPTIME"
                                mDBQueueData.Alerdescription = "SNMP UPTIME changed - device has been restarted"
                                mDBQueueData.AlertSeverity = PelbeVel.SeverityTypes.minor
                                mDBQueueData.AlertResolution = PelbeVel.AlertStatus.active
                                ' The queued timestamps use ToShortTimeString, whose pattern in
                                ' many cultures leaves out seconds, so they can differ from the
                                ' notification timestamp above in the seconds part.
                                mDBQueueData.AlertTimeCreatedUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                mDBQueueData.TimeFirstEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                mDBQueueData.TimeLastEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                mDBQueueData.UTCTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                mDBQueueData.Severity = PelbeVel.SeverityTypes.minor
                                mDBQueueData.Facility = PelbeVel.Facilitys.local0
                                mDBQueueData.EventMessage = "SNMP UPTIME changed - device has been restarted"
                                mDBQueueData.DeviceType = "EVTELIN"
                                mDBQueueData.EventCount = 1
                                mDBQueueData.AlertCount = 1
                                Dim mAlertID As Guid
                                ' Alert ID and event ID come from two separate getAlertGuid calls,
                                ' so each queued record gets its own event ID even when the alert
                                ' ID is later reused.
                                mAlertID = getAlertGuid()
                                mDBQueueData.AlertID = mAlertID.ToString
                                mDBQueueData.EventID = getAlertGuid.ToString
                                ' EventIdentity holds only the event ID of the most recently
                                ' queued record, and every branch in this file that queues a
                                ' record overwrites it.
                                EventIdentity = mDBQueueData.EventID
                                ' Stores the alert ID on the shared event entry.
                                ' SaveEventConfiguration at the end of the method runs after this
                                ' change.
                                LogMessageEventCollection(mlogmessageindex).AlertID = mAlertID.ToString
                                AddAlertEventMapping(mAlertID.ToString, DeviceConfiguration.IPAddress, mevent)
                                mDBQueueData.CreateAlert = True
                                mDBQueueData.CreateEvent = True
                                ServerDBlog.PutToDBQueue(mDBQueueData)
                            Else
                                ' Update path: CheckEvent did not ask for a new alert but reports
                                ' an existing alert ID. The record reuses that ID and is flagged
                                ' CreateUpdateAlert. When neither flag is set, nothing is queued.
                                If mLogMessageEventHandlerReturn.HasAlertID = True Then
                                    Dim mDBQueueData As New DbQueueData
                                    mDBQueueData.Device = mIPAddress
                                    mDBQueueData.EventTag = "UPTIME"
                                    mDBQueueData.Alerdescription = "SNMP UPTIME changed - device has been restarted"
                                    mDBQueueData.AlertSeverity = PelbeVel.SeverityTypes.minor
                                    mDBQueueData.AlertResolution = PelbeVel.AlertStatus.active
                                    mDBQueueData.AlertTimeCreatedUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                    mDBQueueData.TimeFirstEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                    mDBQueueData.UTCTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                    mDBQueueData.Severity = PelbeVel.SeverityTypes.minor
                                    mDBQueueData.Facility = PelbeVel.Facilitys.local0
                                    mDBQueueData.EventMessage = "SNMP UPTIME changed - device has been restarted"
                                    mDBQueueData.DeviceType = "EVTELIN"
                                    ' Counts come from CheckEvent instead of being set to 1, so
                                    ' the stored counts follow what CheckEvent reports for the
                                    ' existing alert.
                                    mDBQueueData.EventCount = mLogMessageEventHandlerReturn.EventCount
                                    Dim mAlertID As Guid
                                    mAlertID = getAlertGuid()
                                    mDBQueueData.AlertID = mLogMessageEventHandlerReturn.AlertID
                                    mDBQueueData.AlertCount = mLogMessageEventHandlerReturn.AlertCounts
                                    mDBQueueData.EventID = getAlertGuid.ToString
                                    EventIdentity = mDBQueueData.EventID
                                    ' Re-stores the existing alert ID on the entry so it matches
                                    ' the ID written in this record.
                                    LogMessageEventCollection(mlogmessageindex).AlertID = mLogMessageEventHandlerReturn.AlertID
                                    mDBQueueData.CreateUpdateAlert = True
                                    mDBQueueData.CreateEvent = True
                                    ServerDBlog.PutToDBQueue(mDBQueueData)
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                ' No drop in uptime means the device is simply up.
                DeviceConfiguration.Status = DeviceStatus.Up
            End If

            ' SNMP_Notavailable marks an outage that is still open. This block closes it once,
            ' because the flag is cleared below.
            If SNMP_Notavailable = True Then
                Dim mDiffTime As New TimeSpan
                ' Outage length is this poll time minus the last successful poll. Example: last
                ' success at 10:00:00 and this poll at 10:05:30 give 330 seconds. CLng rounds
                ' fractional seconds, so 330.6 adds 331.
                mDiffTime = DeviceConfiguration.AvailabilityLastMonitorDateTime.Subtract(DeviceConfiguration.AvailabilityLastSuccesFullMonitorDateTime)
                DeviceConfiguration.AvailabilityDownTime = DeviceConfiguration.AvailabilityDownTime + CLng(mDiffTime.TotalSeconds)
                ' Drops the alert mapping held by the TIMEOUT_DOWN entry before the TIMEOUT_UP
                ' event is raised.
                checForTIMEOUT_DOWN_Alert()
                ' Because the flag is cleared here, the next successful poll takes the Else branch
                ' and neither adds downtime nor raises TIMEOUT_UP again.
                SNMP_Notavailable = False
                DeviceConfiguration.Status = DeviceStatus.Up

                'check alert state
                Dim mevent As String = "TIMEOUT_UP"
                Dim mlogmessageindex As Integer
                Dim mLogMessageEventHandlerReturn As LogMessageEventReturn
                Dim mCurrentDateTime As DateTime = DateTime.Now
                Dim alertdescription As String = ""
                ' The recovery text depends on how availability is monitored. For any other
                ' monitor type the description keeps its initial value and still flows into
                ' CheckEvent, the notifications and the queue record.
                If DeviceConfiguration.AvailabilityType = AvailabilityMonitor.ping Then
                    alertdescription = "Ping Timeout Up - device is responding again"
                ElseIf DeviceConfiguration.AvailabilityType = AvailabilityMonitor.snmp Then
                    alertdescription = "SNMP Timeout Up - device is responding again"
                ElseIf DeviceConfiguration.AvailabilityType = AvailabilityMonitor.windowsagent Then
                    alertdescription = "Windows Agent Timeout Up - device is responding again"
                End If
                ' Same create-or-update flow as UPTIME_CHANGED above, with information severity
                ' and the type-dependent text used as both alert description and event message.
                mlogmessageindex = LogMessageEventCollection.Find(mevent)
                If mlogmessageindex >= 0 Then
                    ' A missing or disabled TIMEOUT_UP entry skips notification and queuing, but
                    ' by this point the downtime has already been added and the flag cleared.
                    If LogMessageEventCollection(mlogmessageindex).EventEnabled = True Then
                        mLogMessageEventHandlerReturn = LogMessageEventCollection(mlogmessageindex).CheckEvent(mCurrentDateTime, alertdescription)
                        If mLogMessageEventHandlerReturn.Status = True Then
                            mLogMessageEventHandlerReturn.DeviceIPAddress = DeviceConfiguration.IPAddress
                            mLogMessageEventHandlerReturn.DeviceName = DeviceConfiguration.HostName
                        End If
                        If LogMessageEventCollection(mlogmessageindex).AlertEnabled = True Then
                            Dim mUTCTime As Long
                            mUTCTime = datimeFunctions.DateToUtc(DateAndTime.Month(Date.Now), DateAndTime.Day(Date.Now), Date.Now.ToLongTimeString, Date.Today.Year)
                            mLogMessageEventHandlerReturn.UTCTime = mUTCTime
                            If LogMessageEventCollection(mlogmessageindex).EventNotificationEnabled = True Then
                                Dim notificationIndex As Integer
                                For notificationIndex = 0 To LogMessageEventCollection(mlogmessageindex).EventNotificationArray.Count - 1
                                    RaiseEvent AlertByNotification(CStr(LogMessageEventCollection(mlogmessageindex).EventNotificationArray.Item(notificationIndex)), alertdescription, mLogMessageEventHandlerReturn, PelbeVel.SeverityTypes.information)
                                Next
                            End If
                            If mLogMessageEventHandlerReturn.CreateAlert = True Then
                                Dim mDBQueueData As New DbQueueData
                                mDBQueueData.Device = mIPAddress
                                mDBQueueData.EventTag = "TIMEOUT_UP"
                                mDBQueueData.Alerdescription = alertdescription
                                mDBQueueData.AlertSeverity = PelbeVel.SeverityTypes.information
                                mDBQueueData.AlertResolution = PelbeVel.AlertStatus.active
                                mDBQueueData.AlertTimeCreatedUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                mDBQueueData.TimeFirstEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                mDBQueueData.TimeLastEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                mDBQueueData.UTCTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                mDBQueueData.Severity = PelbeVel.SeverityTypes.information
                                mDBQueueData.Facility = PelbeVel.Facilitys.local0
                                mDBQueueData.EventMessage = alertdescription
                                mDBQueueData.DeviceType = "EVTELIN"
                                mDBQueueData.EventCount = 1
                                mDBQueueData.AlertCount = 1
                                Dim mAlertID As Guid
                                mAlertID = getAlertGuid()
                                mDBQueueData.AlertID = mAlertID.ToString
                                mDBQueueData.EventID = getAlertGuid.ToString
                                EventIdentity = mDBQueueData.EventID
                                LogMessageEventCollection(mlogmessageindex).AlertID = mAlertID.ToString
                                AddAlertEventMapping(mAlertID.ToString, DeviceConfiguration.IPAddress, mevent)
                                mDBQueueData.CreateAlert = True
                                mDBQueueData.CreateEvent = True
                                ServerDBlog.PutToDBQueue(mDBQueueData)
                            Else
                                ' When CheckEvent neither asks for a new alert nor reports an
                                ' existing ID, nothing is queued for this recovery.
                                If mLogMessageEventHandlerReturn.HasAlertID = True Then
                                    Dim mDBQueueData As New DbQueueData
                                    mDBQueueData.Device = mIPAddress
                                    mDBQueueData.EventTag = "TIMEOUT_UP"
                                    mDBQueueData.Alerdescription = alertdescription
                                    mDBQueueData.AlertSeverity = PelbeVel.SeverityTypes.information
                                    mDBQueueData.AlertResolution = PelbeVel.AlertStatus.active
                                    mDBQueueData.AlertTimeCreatedUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                    mDBQueueData.TimeFirstEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                    mDBQueueData.TimeLastEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                    mDBQueueData.UTCTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                    mDBQueueData.Severity = PelbeVel.SeverityTypes.information
                                    mDBQueueData.Facility = PelbeVel.Facilitys.local0
                                    mDBQueueData.EventMessage = alertdescription
                                    mDBQueueData.DeviceType = "EVTELIN"
                                    mDBQueueData.EventCount = mLogMessageEventHandlerReturn.EventCount
                                    Dim mAlertID As Guid
                                    mAlertID = getAlertGuid()
                                    mDBQueueData.AlertID = mLogMessageEventHandlerReturn.AlertID
                                    mDBQueueData.AlertCount = mLogMessageEventHandlerReturn.AlertCounts
                                    mDBQueueData.EventID = getAlertGuid.ToString
                                    EventIdentity = mDBQueueData.EventID
                                    LogMessageEventCollection(mlogmessageindex).AlertID = mLogMessageEventHandlerReturn.AlertID
                                    mDBQueueData.CreateUpdateAlert = True
                                    mDBQueueData.CreateEvent = True
                                    ServerDBlog.PutToDBQueue(mDBQueueData)
                                End If
                            End If
                        End If
                    End If
                End If
                ' This method moves the last successful time on recovery and on ordinary readings,
                ' so the next downtime computed here counts from the final good poll.
                DeviceConfiguration.AvailabilityLastSuccesFullMonitorDateTime = Date.Now
            Else
                DeviceConfiguration.AvailabilityLastSuccesFullMonitorDateTime = Date.Now
            End If

            ' Runs on every call, after any change the event branches made to AlertID on entries
            ' of LogMessageEventCollection.
            SaveEventConfiguration()

            ' The previous reading is replaced only after the drop check above, which lets the
            ' next reading detect a restart against this one.
            DeviceConfiguration.AvailabilitySysUptime = inSNMPTime
            ' Also keeps a text form of the raw value, produced by
            ' snmpClient.convertSysuptimeToStr.
            DeviceConfiguration.SNMP_SysUPTime = snmpClient.convertSysuptimeToStr(inSNMPTime)
            OldSNMPSysuptime = inSNMPTime
            ' A False result is only logged. The in-memory state set above has already changed and
            ' stays as it is.
            If ServerDBlog.UpdateDeviceStatus(DeviceConfiguration) = False Then
                RaiseEvent WriteToErrorLog("SNMPUptime_Success " & IPAddress, "Could not Updatestatus in DB")
            End If

        Catch ex As Exception
            ' Any exception ends the method here with a log entry, and the steps after the failing
            ' one do not run. If the failure comes before the uptime update, the next reading is
            ' compared with the older value again.
            RaiseEvent WriteToErrorLog("SNMP_Uptime_Success " & IPAddress, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Releases the alert mapping held by the TIMEOUT_DOWN entry when the device recovers. Only the
    ''' mapping is removed, through DelAlertEventMapping; the AlertID property on the entry itself
    ''' is left unchanged. A missing entry or an empty AlertID means nothing happens. Any exception
    ''' is discarded without logging, so the caller's recovery steps go on.
    ''' </summary>
    Public Sub checForTIMEOUT_DOWN_Alert()
        Try
            'check state
            Dim mevent As String = "TIMEOUT_DOWN"
            Dim mlogmessageindex As Integer
            Dim mCurrentDateTime As DateTime = DateTime.Now

            mlogmessageindex = LogMessageEventCollection.Find(mevent)
            If mlogmessageindex >= 0 Then
                Dim mEventAction As mLogMessageEventAction = LogMessageEventCollection.Item(mlogmessageindex)
                If Not mEventAction.AlertID = "" Then
                    DelAlertEventMapping(mEventAction.AlertID)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Handles a change of the SNMP system description. Inevent is the text passed to CheckEvent,
    ''' sent to recipients and stored as the event message, while the alert description stays fixed.
    ''' Exceptions are logged.
    ''' </summary>
    Public Sub checkSNMPUptimeSNMPDescriptionChange(ByVal Inevent As String)
        Try
            'check state
            Dim mevent As String = "SNMP_DESCR_CHANGED"
            Dim mlogmessageindex As Integer
            Dim mLogMessageEventHandlerReturn As LogMessageEventReturn
            Dim mCurrentDateTime As DateTime = DateTime.Now

            ' Without an SNMP_DESCR_CHANGED entry, or with that entry disabled, the call does
            ' nothing.
            mlogmessageindex = LogMessageEventCollection.Find(mevent)
            If mlogmessageindex >= 0 Then
                If LogMessageEventCollection(mlogmessageindex).EventEnabled = True Then
                    ' The caller's text is what CheckEvent evaluates, unlike the uptime and
                    ' timeout handlers, which pass descriptions chosen inside this class.
                    mLogMessageEventHandlerReturn = LogMessageEventCollection(mlogmessageindex).CheckEvent(mCurrentDateTime, Inevent)
                    If mLogMessageEventHandlerReturn.Status = True Then
                        mLogMessageEventHandlerReturn.DeviceIPAddress = DeviceConfiguration.IPAddress
                        mLogMessageEventHandlerReturn.DeviceName = DeviceConfiguration.HostName
                    End If
                    If LogMessageEventCollection(mlogmessageindex).AlertEnabled = True Then
                        Dim mUTCTime As Long
                        mUTCTime = datimeFunctions.DateToUtc(DateAndTime.Month(Date.Now), DateAndTime.Day(Date.Now), Date.Now.ToLongTimeString, Date.Today.Year)
                        mLogMessageEventHandlerReturn.UTCTime = mUTCTime
                        If LogMessageEventCollection(mlogmessageindex).EventNotificationEnabled = True Then
                            Dim notificationIndex As Integer
                            For notificationIndex = 0 To LogMessageEventCollection(mlogmessageindex).EventNotificationArray.Count - 1
                                ' Notifications carry the caller's text rather than the fixed
                                ' alert description, at information severity.
                                RaiseEvent AlertByNotification(CStr(LogMessageEventCollection(mlogmessageindex).EventNotificationArray.Item(notificationIndex)), Inevent, mLogMessageEventHandlerReturn, PelbeVel.SeverityTypes.information)
                            Next
                        End If
                        ' The create and update branches here follow those in SNMPUptime_Success
                        ' and differ only in tag, severity, description and message.
                        If mLogMessageEventHandlerReturn.CreateAlert = True Then
                            Dim mDBQueueData As New DbQueueData
                            mDBQueueData.Device = mIPAddress
                            mDBQueueData.EventTag = "SNMP_DESCR_CHANGED"
                            mDBQueueData.Alerdescription = "SNMP System Description changed, new device or new firmware installed"
                            mDBQueueData.AlertSeverity = PelbeVel.SeverityTypes.information
                            mDBQueueData.AlertResolution = PelbeVel.AlertStatus.active
                            mDBQueueData.AlertTimeCreatedUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                            mDBQueueData.TimeFirstEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                            mDBQueueData.TimeLastEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                            mDBQueueData.UTCTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                            mDBQueueData.Severity = PelbeVel.SeverityTypes.information
                            mDBQueueData.Facility = PelbeVel.Facilitys.local0
                            ' The stored event message is the caller's text, while the alert
                            ' description above stays constant across changes.
                            mDBQueueData.EventMessage = Inevent
                            mDBQueueData.DeviceType = "EVTELIN"
                            mDBQueueData.EventCount = 1
                            Dim mAlertID As Guid
                            mAlertID = getAlertGuid()
                            mDBQueueData.AlertID = mAlertID.ToString
                            mDBQueueData.AlertCount = 1
                            mDBQueueData.EventID = getAlertGuid.ToString
                            EventIdentity = mDBQueueData.EventID
                            LogMessageEventCollection(mlogmessageindex).AlertID = mAlertID.ToString
                            AddAlertEventMapping(mAlertID.ToString, DeviceConfiguration.IPAddress, mevent)
                            mDBQueueData.CreateAlert = True
                            mDBQueueData.CreateEvent = True
                            ServerDBlog.PutToDBQueue(mDBQueueData)
                        Else
                            If mLogMessageEventHandlerReturn.HasAlertID = True Then
                                Dim mDBQueueData As New DbQueueData
                                mDBQueueData.Device = mIPAddress
                                mDBQueueData.EventTag = "SNMP_DESCR_CHANGED"
                                mDBQueueData.Alerdescription = "SNMP System Description changed, new device or new firmware installed"
                                mDBQueueData.AlertSeverity = PelbeVel.SeverityTypes.information
                                mDBQueueData.AlertResolution = PelbeVel.AlertStatus.active
                                mDBQueueData.AlertTimeCreatedUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                mDBQueueData.TimeFirstEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                mDBQueueData.TimeLastEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                mDBQueueData.UTCTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                mDBQueueData.Severity = PelbeVel.SeverityTypes.information
                                mDBQueueData.Facility = PelbeVel.Facilitys.local0
                                mDBQueueData.EventMessage = Inevent
                                mDBQueueData.DeviceType = "EVTELIN"
                                mDBQueueData.EventCount = mLogMessageEventHandlerReturn.EventCount
                                Dim mAlertID As Guid
                                mAlertID = getAlertGuid()
                                mDBQueueData.AlertID = mLogMessageEventHandlerReturn.AlertID
                                mDBQueueData.AlertCount = mLogMessageEventHandlerReturn.AlertCounts
                                mDBQueueData.EventID = getAlertGuid.ToString
                                EventIdentity = mDBQueueData.EventID
                                LogMessageEventCollection(mlogmessageindex).AlertID = mLogMessageEventHandlerReturn.AlertID
                                mDBQueueData.CreateUpdateAlert = True
                                mDBQueueData.CreateEvent = True
                                ServerDBlog.PutToDBQueue(mDBQueueData)
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            RaiseEvent WriteToErrorLog("checkSNMPUptimeSNMPDescriptionChange " & IPAddress, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a successful reachability check that carries no uptime value. Like the recovery
    ''' block of SNMPUptime_Success, it adds the open outage to the downtime total, releases the
    ''' TIMEOUT_DOWN mapping and raises TIMEOUT_UP. Here the last successful time is moved right
    ''' after the downtime is computed instead of at the end of the block. It never touches
    ''' OldSNMPSysuptime, so no restart can be detected through this path.
    ''' </summary>
    Public Sub Reachability_Success()
        Try

            ' Must come before the subtraction a few steps below, which measures the outage up to
            ' this poll.
            DeviceConfiguration.AvailabilityLastMonitorDateTime = Date.Now
            DeviceConfiguration.AvailabilityCount = DeviceConfiguration.AvailabilityCount + 1

            If SNMP_Notavailable = True Then
                Dim mDiffTime As New TimeSpan
                mDiffTime = DeviceConfiguration.AvailabilityLastMonitorDateTime.Subtract(DeviceConfiguration.AvailabilityLastSuccesFullMonitorDateTime)
                DeviceConfiguration.AvailabilityDownTime = DeviceConfiguration.AvailabilityDownTime + CLng(mDiffTime.TotalSeconds)
                ' Reset right after the difference is taken. Moving it above the subtraction would
                ' make every recorded outage about zero seconds long.
                DeviceConfiguration.AvailabilityLastSuccesFullMonitorDateTime = Date.Now

                checForTIMEOUT_DOWN_Alert()
                ' SNMP_Notavailable is shared with SNMPUptime_Success, so an outage closed by
                ' either handler is not closed again by the other.
                SNMP_Notavailable = False
                DeviceConfiguration.Status = DeviceStatus.Up

                'check alert state
                Dim mevent As String = "TIMEOUT_UP"
                Dim mlogmessageindex As Integer
                Dim mLogMessageEventHandlerReturn As LogMessageEventReturn
                Dim mCurrentDateTime As DateTime = DateTime.Now
                Dim alertdescription As String = ""
                ' Same monitor-type text selection as in SNMPUptime_Success.
                If DeviceConfiguration.AvailabilityType = AvailabilityMonitor.ping Then
                    alertdescription = "Ping Timeout Up - device is responding again"
                ElseIf DeviceConfiguration.AvailabilityType = AvailabilityMonitor.snmp Then
                    alertdescription = "SNMP Timeout Up - device is responding again"
                ElseIf DeviceConfiguration.AvailabilityType = AvailabilityMonitor.windowsagent Then
                    alertdescription = "Windows Agent Timeout Up - device is responding again"
                End If
                ' TIMEOUT_UP follows the same create-or-update path as the other events; only the
                ' description and the information severity differ.
                mlogmessageindex = LogMessageEventCollection.Find(mevent)
                If mlogmessageindex >= 0 Then
                    If LogMessageEventCollection(mlogmessageindex).EventEnabled = True Then
                        mLogMessageEventHandlerReturn = LogMessageEventCollection(mlogmessageindex).CheckEvent(mCurrentDateTime, alertdescription)
                        If mLogMessageEventHandlerReturn.Status = True Then
                            mLogMessageEventHandlerReturn.DeviceIPAddress = DeviceConfiguration.IPAddress
                            mLogMessageEventHandlerReturn.DeviceName = DeviceConfiguration.HostName
                        End If
                        If LogMessageEventCollection(mlogmessageindex).AlertEnabled = True Then
                            Dim mUTCTime As Long
                            mUTCTime = datimeFunctions.DateToUtc(DateAndTime.Month(Date.Now), DateAndTime.Day(Date.Now), Date.Now.ToLongTimeString, Date.Today.Year)
                            mLogMessageEventHandlerReturn.UTCTime = mUTCTime
                            If LogMessageEventCollection(mlogmessageindex).EventNotificationEnabled = True Then
                                Dim notificationIndex As Integer
                                For notificationIndex = 0 To LogMessageEventCollection(mlogmessageindex).EventNotificationArray.Count - 1
                                    RaiseEvent AlertByNotification(CStr(LogMessageEventCollection(mlogmessageindex).EventNotificationArray.Item(notificationIndex)), alertdescription, mLogMessageEventHandlerReturn, PelbeVel.SeverityTypes.information)
                                Next
                            End If
                            If mLogMessageEventHandlerReturn.CreateAlert = True Then
                                Dim mDBQueueData As New DbQueueData
                                mDBQueueData.Device = mIPAddress
                                mDBQueueData.EventTag = "TIMEOUT_UP"
                                mDBQueueData.Alerdescription = alertdescription
                                mDBQueueData.AlertSeverity = PelbeVel.SeverityTypes.information
                                mDBQueueData.AlertResolution = PelbeVel.AlertStatus.active
                                mDBQueueData.AlertTimeCreatedUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                mDBQueueData.TimeFirstEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                mDBQueueData.TimeLastEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                mDBQueueData.UTCTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                mDBQueueData.Severity = PelbeVel.SeverityTypes.information
                                mDBQueueData.Facility = PelbeVel.Facilitys.local0
                                mDBQueueData.EventMessage = alertdescription
                                mDBQueueData.DeviceType = "EVTELIN"
                                mDBQueueData.EventCount = 1
                                mDBQueueData.AlertCount = 1
                                Dim mAlertID As Guid
                                mAlertID = getAlertGuid()
                                mDBQueueData.AlertID = mAlertID.ToString
                                mDBQueueData.EventID = getAlertGuid.ToString
                                EventIdentity = mDBQueueData.EventID
                                LogMessageEventCollection(mlogmessageindex).AlertID = mAlertID.ToString
                                AddAlertEventMapping(mAlertID.ToString, DeviceConfiguration.IPAddress, mevent)
                                mDBQueueData.CreateAlert = True
                                mDBQueueData.CreateEvent = True
                                ServerDBlog.PutToDBQueue(mDBQueueData)
                            Else
                                If mLogMessageEventHandlerReturn.HasAlertID = True Then
                                    Dim mDBQueueData As New DbQueueData
                                    mDBQueueData.Device = mIPAddress
                                    mDBQueueData.EventTag = "TIMEOUT_UP"
                                    mDBQueueData.Alerdescription = alertdescription
                                    mDBQueueData.AlertSeverity = PelbeVel.SeverityTypes.information
                                    mDBQueueData.AlertResolution = PelbeVel.AlertStatus.active
                                    mDBQueueData.AlertTimeCreatedUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                    mDBQueueData.TimeFirstEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                    mDBQueueData.TimeLastEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                    mDBQueueData.UTCTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString(), Date.Now.Year)
                                    mDBQueueData.Severity = PelbeVel.SeverityTypes.information
                                    mDBQueueData.Facility = PelbeVel.Facilitys.local0
                                    mDBQueueData.EventMessage = alertdescription
                                    mDBQueueData.DeviceType = "EVTELIN"
                                    mDBQueueData.EventCount = mLogMessageEventHandlerReturn.EventCount
                                    Dim mAlertID As Guid
                                    mAlertID = getAlertGuid()
                                    mDBQueueData.AlertID = mLogMessageEventHandlerReturn.AlertID
                                    mDBQueueData.AlertCount = mLogMessageEventHandlerReturn.AlertCounts
                                    mDBQueueData.EventID = getAlertGuid.ToString
                                    EventIdentity = mDBQueueData.EventID
                                    LogMessageEventCollection(mlogmessageindex).AlertID = mLogMessageEventHandlerReturn.AlertID
                                    mDBQueueData.CreateUpdateAlert = True
                                    mDBQueueData.CreateEvent = True
                                    ServerDBlog.PutToDBQueue(mDBQueueData)
                                End If
                            End If
                        End If
                    End If

                End If
            Else
                ' No outage was pending, so the device is marked up.
                DeviceConfiguration.Status = DeviceStatus.Up
                ' Ordinary good check: the last successful time follows this check, so a later
                ' outage is measured from it.
                DeviceConfiguration.AvailabilityLastSuccesFullMonitorDateTime = Date.Now
            End If

            ' Runs on every call, after any AlertID change the branches above made on the event
            ' entries.
            SaveEventConfiguration()
            ' A failed status update is logged, and the method returns normally.
            If ServerDBlog.UpdateDeviceStatus(DeviceConfiguration) = False Then
                RaiseEvent WriteToErrorLog("Reachability_Success " & IPAddress, "Could not Updatestatus in DB")
            End If

        Catch ex As Exception
            RaiseEvent WriteToErrorLog("SNMP_Uptime_Success " & IPAddress, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the current DeviceConfiguration to an XML file in the profile folder and then passes
    ''' it to ServerDBlog.UpdateDeviceSettings. Start and stop log lines bracket the work. An
    ''' exception from either step is logged, and the Stopped line is then not written.
    ''' </summary>
    Public Sub SaveDeviceConfiguration(ByVal Settings As DeviceSettings)
        Try
            RaiseEvent WriteToErrorLog("SaveDeviceConfiguration " & IPAddress, "Started")

            Dim configfile As String

            ' The file name is the profile path, a backslash, Settings.IPAddress and the suffix
            ' _devconf.xml. The data written below comes from DeviceConfiguration, not from
            ' Settings.
            configfile = mdConfig.ServerConfiguration.ProfilePath & "\" & Settings.IPAddress & "_devconf.xml"

            ' The disk write comes before the database update, so an exception while writing the
            ' file skips the database step.
            SaveDeviceConfigurationToDisk(configfile, DeviceConfiguration)
            ServerDBlog.UpdateDeviceSettings(DeviceConfiguration.IPAddress, DeviceConfiguration)

            RaiseEvent WriteToErrorLog("SaveDeviceConfiguration " & IPAddress, "Stopped")
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in SaveDeviceConfiguration " & IPAddress, ex.Message.ToString)
        End Try
    End Sub
#End Region
End Class
