' When an SNMP poll or a ping times out, these handlers mark the device as down, apply the outcome
' of the shared "TIMEOUT_DOWN" event entry, and queue a DbQueueData record to ServerDBlog. Both
' follow the same path. First they set the down status, the monitor time, the lost-availability
' count and SNMP_Notavailable, and write an error-log line. If the entry exists and EventEnabled
' is set, CheckEvent runs. If AlertEnabled is also set, one of four branches is picked from
' CheckEvent's flags. Finally UpdateDeviceStatus writes DeviceConfiguration. Both handlers use the
' same tag, so SNMP and ping timeouts feed one event entry and its alert. The SNMP handler wraps
' each branch in its own Try. The ping handler relies only on its outer Try.
Imports System.Management.Instrumentation
Imports PelbeVel.modEventorGeneral
Imports PelbeVel.modFileGeneral
Imports PelbeVel.modStringGeneral
Imports System.IO.File
Imports FGDbLogging
Imports PelbeVel
Imports FGServerCommGeneral
Imports System.Threading
Imports RedFishApiStandard
Imports NSMSTeams
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports NSWMI
Imports NSvmware
Imports NSSWRemoteFileGenerel
Imports FGSchedule
Imports System.Management.Automation
Imports System.ServiceModel
Imports nswcf

Imports EvteLinTransfer
Imports NSslackClient

Partial Public Class SyslogHost
    ' for check on SNMP 

    Public Sub SNMPUptime_Error()
        ' The outer Try is the last guard. Each alerting branch below has its own Try, so a
        ' failure while building or queuing a record is logged there and control still reaches the
        ' device-status update at the end.
        Try

            Dim iEventCall As Integer
            Dim sLogMessage As String
            Dim dTimeReceived As Date
            Dim Description As String


            ' Status and monitor time are set first, in memory, so the UpdateDeviceStatus call at
            ' the end writes Down with the time of this failed check. This happens even when no
            ' event entry is found or the entry is disabled.
            DeviceConfiguration.Status = DeviceStatus.Down
            DeviceConfiguration.AvailabilityLastMonitorDateTime = Date.Now
            ' The downtime of the outage is added once, on recovery, from the last successful poll.
            ' This is incremented once per call, so repeated timeouts during one outage each add
            ' to the count.
            DeviceConfiguration.LostAvailabilityCount = DeviceConfiguration.LostAvailabilityCount + 1
            'its not available
            Dim objReturn As New LogMessageEventReturn
            ' This tag is both the lookup key into LogMessageEventCollection and the EventTag of
            ' every queued record. Changing it here alone would split SNMP timeouts from ping
            ' timeouts, which use the same string.
            sLogMessage = "TIMEOUT_DOWN"
            dTimeReceived = Date.Now
            ' One fixed text serves three purposes: it is the description handed to CheckEvent,
            ' the notification text, and both Alerdescription and EventMessage of the queued
            ' record.
            Description = "SNMP Timeout - device has stopped responding (Request Timeout)"


            ' These handlers only ever raise the flag. The test is equivalent to a plain
            ' assignment of True, and repeated timeouts leave the flag set.
            If SNMP_Notavailable = False Then
                SNMP_Notavailable = True
            End If

            ' The previous sysUpTime value is logged with the device address, so the error log
            ' shows the last uptime seen before the timeout.
            RaiseEvent WriteToErrorLog("SNMPUptime_Error " + IPAddress, " Oldtime " + CStr(OldSNMPSysuptime))

            ' Find returns an index into the collection. A negative value means no "TIMEOUT_DOWN"
            ' entry is configured. In that case nothing is notified or queued, but the device
            ' status is still updated below.
            iEventCall = LogMessageEventCollection.Find(sLogMessage)

            If iEventCall >= 0 Then
                ' With the event disabled, CheckEvent is not called and objReturn stays the
                ' freshly constructed default, which is then not used.
                If LogMessageEventCollection(iEventCall).EventEnabled = True Then
                    ' CheckEvent takes the receive time and description and returns a
                    ' LogMessageEventReturn. Its CreateAlert, HasAlertID, CreateEvent and
                    ' CreateEventAlertMapping flags decide which single branch below runs. It also
                    ' supplies the alert ID, the counts and the first and last times.
                    objReturn = LogMessageEventCollection(iEventCall).CheckEvent(dTimeReceived, Description)
                    ' The device address and host name are attached only when CheckEvent reports
                    ' success. Otherwise notifications receive objReturn without them.
                    If objReturn.Status = True Then
                        objReturn.DeviceIPAddress = DeviceConfiguration.IPAddress
                        objReturn.DeviceName = DeviceConfiguration.HostName
                    Else
                    End If

                    ' are we alerting for this event
                    If LogMessageEventCollection(iEventCall).AlertEnabled = True Then
                        Dim EventTime As Long
                        ' The current time is split into month, day, long time string and year,
                        ' then passed to DateToUtc as a Long. It is stored on objReturn before
                        ' branching, so every notification raised below carries it.
                        EventTime = DateToUtc(Microsoft.VisualBasic.DateAndTime.Month(Date.Now), Microsoft.VisualBasic.DateAndTime.Day(Date.Now), Date.Now.ToLongTimeString, Date.Today.Year)
                        objReturn.UTCTime = EventTime


                        ' The branches form one ElseIf chain, so at most one record is queued per
                        ' call, in this priority: a new alert, an update to an existing alert, an
                        ' event with an alert mapping, then an event alone. If none of the flags
                        ' is set, nothing is queued.
                        If objReturn.CreateAlert = True Then
                            Try
                                If LogMessageEventCollection(iEventCall).EventNotificationEnabled = True Then
                                    ' One AlertByNotification is raised per entry in
                                    ' EventNotificationArray, all at Critical severity. An empty
                                    ' array raises none.
                                    For i = 0 To LogMessageEventCollection(iEventCall).EventNotificationArray.Count - 1
                                        RaiseEvent AlertByNotification(LogMessageEventCollection(iEventCall).EventNotificationArray(i), Description, objReturn, SeverityTypes.Critical)
                                    Next
                                End If

                                ' This is the record for a new alert. Its created, first-event and
                                ' last-event times come from objReturn, and AlertCount is taken
                                ' from EventCount rather than AlertCounts.
                                Dim objAlert As New PelbeVel.DbQueueData
                                objAlert.Device = mIPAddress
                                objAlert.EventTag = sLogMessage
                                objAlert.Alerdescription = Description
                                objAlert.AlertSeverity = 1
                                objAlert.AlertResolution = 0
                                ' Each timestamp is rebuilt from its parts and converted by
                                ' DateToUtc. The long time string keeps the seconds, unlike the
                                ' short form used for UTCTime just below.
                                objAlert.AlertTimeCreatedUtcTime = DateToUtc(objReturn.TimeFirstAlert.Month, objReturn.TimeFirstAlert.Day, objReturn.TimeFirstAlert.ToLongTimeString, objReturn.TimeFirstAlert.Year)
                                objAlert.TimeFirstEventUtcTime = DateToUtc(objReturn.TimeFirstEvent.Month, objReturn.TimeFirstEvent.Day, objReturn.TimeFirstEvent.ToLongTimeString, objReturn.TimeFirstEvent.Year)
                                objAlert.TimeLastEventUtcTime = DateToUtc(objReturn.TimeLastEvent.Month, objReturn.TimeLastEvent.Day, objReturn.TimeLastEvent.ToLongTimeString, objReturn.TimeLastEvent.Year)
                                objAlert.UTCTime = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
                                objAlert.Severity = 1
                                objAlert.Facility = 16
                                objAlert.EventMessage = Description
                                objAlert.DeviceType = "EVTELIN"
                                objAlert.EventCount = objReturn.EventCount
                                objAlert.AlertCount = objReturn.EventCount
                                objAlert.AlertID = objReturn.AlertID
                                ' Every queued record gets a fresh GUID as its EventID.
                                ' EventIdentity keeps the ID of the most recent event queued by
                                ' this instance.
                                objAlert.EventID = getAlertGuid.ToString
                                EventIdentity = objAlert.EventID
                                ' The alert ID is copied onto the event entry, and the
                                ' alert-to-event mapping is recorded before the record is queued.
                                ' A queue failure therefore still leaves both in place.
                                LogMessageEventCollection(iEventCall).AlertID = objAlert.AlertID
                                AddAlertEventMapping(objAlert.AlertID, DeviceConfiguration.IPAddress, sLogMessage)

                                ' Only this branch sets CreateAlert. The others set
                                ' CreateUpdateAlert, CreateAlertEventMapping, or CreateEvent
                                ' alone.
                                objAlert.CreateAlert = True
                                objAlert.CreateEvent = True


                                ' The record is handed to the database queue rather than written
                                ' directly. An exception is logged with the "CreateAlert" tag, and
                                ' execution continues to the status update.
                                ServerDBlog.PutToDBQueue(objAlert)
                            Catch ex As Exception
                                RaiseEvent WriteToErrorLog("SNMPUptime_Error - CreateAlert " + IPAddress, ex.Message)
                            End Try


                        ElseIf objReturn.HasAlertID = True Then
                            Try
                                If objReturn.CreateAlert = True Then
                                    If LogMessageEventCollection(iEventCall).EventNotificationEnabled = True Then
                                        For i = 0 To LogMessageEventCollection(iEventCall).EventNotificationArray.Count - 1
                                            RaiseEvent AlertByNotification(LogMessageEventCollection(iEventCall).EventNotificationArray(i), Description, objReturn, SeverityTypes.Critical)
                                        Next
                                    End If
                                End If


                                ' This record updates an alert CheckEvent already holds an ID for.
                                ' The created and first-event times are taken from now, the
                                ' last-event time from objReturn, and AlertCount from AlertCounts.
                                Dim objAlert As New PelbeVel.DbQueueData
                                objAlert.Device = mIPAddress
                                objAlert.EventTag = sLogMessage
                                objAlert.Alerdescription = Description
                                objAlert.AlertSeverity = 1
                                objAlert.AlertResolution = 0
                                ' ToShortTimeString normally omits seconds. At 14:05:37 in a
                                ' 24-hour culture it yields "14:05", while the long form used for
                                ' UTCTime below yields "14:05:37".
                                objAlert.AlertTimeCreatedUtcTime = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
                                objAlert.TimeFirstEventUtcTime = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
                                objAlert.TimeLastEventUtcTime = DateToUtc(objReturn.TimeLastEvent.Month, objReturn.TimeLastEvent.Day, objReturn.TimeLastEvent.ToLongTimeString, objReturn.TimeLastEvent.Year)
                                objAlert.UTCTime = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToLongTimeString, Date.Now.Year)
                                objAlert.Severity = 1
                                objAlert.Facility = 16

                                objAlert.EventMessage = Description
                                objAlert.DeviceType = "EVTELIN"
                                objAlert.EventCount = objReturn.EventCount
                                Dim SNMPUpTimeAlertID As Guid
                                SNMPUpTimeAlertID = getAlertGuid()
                                ' The alert ID is reused from objReturn, so the queued event
                                ' refers to the existing alert instead of starting a new one.
                                objAlert.AlertID = objReturn.AlertID
                                objAlert.AlertCount = objReturn.AlertCounts
                                objAlert.EventID = getAlertGuid.ToString
                                EventIdentity = objAlert.EventID


                                ' CreateUpdateAlert, together with CreateEvent, marks this record
                                ' as an update to an existing alert plus a new event.
                                objAlert.CreateUpdateAlert = True
                                objAlert.CreateEvent = True

                                ServerDBlog.PutToDBQueue(objAlert)
                            Catch ex As Exception
                                RaiseEvent WriteToErrorLog("Error in SNMPUptime_Error - HasAlertID " + IPAddress, ex.Message)

                            End Try

                        ElseIf objReturn.CreateEvent And objReturn.CreateEventAlertMapping Then
                            ' This branch is reached when no alert is created or already held, but
                            ' CheckEvent asks for an event and a mapping. Both flags are combined
                            ' with And, so both are evaluated. The record carries no alert
                            ' description or alert times.
                            Try


                                Dim objAlert As New PelbeVel.DbQueueData
                                objAlert.Device = mIPAddress
                                objAlert.EventTag = sLogMessage

                                objAlert.UTCTime = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
                                objAlert.Severity = 1
                                objAlert.Facility = 16
                                objAlert.EventMessage = Description
                                objAlert.DeviceType = "EVTELIN"
                                objAlert.EventCount = objReturn.EventCount
                                Dim SNMPUpTimeAlertID As Guid
                                SNMPUpTimeAlertID = getAlertGuid()
                                ' The alert ID and AlertCounts are passed through from objReturn
                                ' so the mapping can link this event to that alert.
                                objAlert.AlertID = objReturn.AlertID
                                objAlert.AlertCount = objReturn.AlertCounts
                                objAlert.EventID = getAlertGuid.ToString
                                EventIdentity = objAlert.EventID

                                objAlert.CreateEvent = True
                                ' CreateAlertEventMapping is set together with CreateEvent,
                                ' marking this record as an event that also needs an
                                ' alert-to-event mapping.
                                objAlert.CreateAlertEventMapping = True

                                ServerDBlog.PutToDBQueue(objAlert)
                            Catch ex As Exception
                                RaiseEvent WriteToErrorLog("SNMPUptime_Error - CreateEvent And Update AlertMapping " + IPAddress, ex.Message)
                            End Try
                        ElseIf objReturn.CreateEvent Then
                            ' This is the event-only branch. It queues the same fields as the
                            ' mapping branch but without CreateAlertEventMapping.
                            Try


                                Dim objAlert As New PelbeVel.DbQueueData
                                objAlert.Device = mIPAddress
                                objAlert.EventTag = sLogMessage


                                objAlert.UTCTime = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
                                objAlert.Severity = 1
                                objAlert.Facility = 16
                                objAlert.EventMessage = Description
                                objAlert.DeviceType = "EVTELIN"
                                objAlert.EventCount = objReturn.EventCount
                                Dim SNMPUpTimeAlertID As Guid
                                SNMPUpTimeAlertID = getAlertGuid()
                                objAlert.AlertID = objReturn.AlertID
                                objAlert.AlertCount = objReturn.AlertCounts
                                objAlert.EventID = getAlertGuid.ToString
                                EventIdentity = objAlert.EventID
                                objAlert.CreateEvent = True


                                ServerDBlog.PutToDBQueue(objAlert)
                            Catch ex As Exception
                                RaiseEvent WriteToErrorLog("SNMPUptime_Error - CreateEvent " + IPAddress, ex.Message)
                            End Try
                        End If
                    Else
                        ' no updating allowed
                    End If
                End If
            End If


            ' The status write runs on every path that did not throw, whether or not an event was
            ' found, enabled or alerting. A False result is logged and not retried.
            If ServerDBlog.UpdateDeviceStatus(DeviceConfiguration) = False Then
                RaiseEvent WriteToErrorLog("SNMPUptime_Error " + IPAddress, "Could not Updatestatus in DB")
            End If
        Catch ex As Exception
            ' An exception from the setup, the lookup, CheckEvent or UpdateDeviceStatus ends up
            ' here. If it is thrown before the status write, that write is skipped.
            RaiseEvent WriteToErrorLog("SNMPUptime_Error End" + IPAddress, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The ping counterpart of the SNMP handler. inEvent is the raw text passed to CheckEvent and
    ''' the error log, and it is prefixed with "Ping Timeout - " for notifications and EventMessage.
    ''' The branches have no Try of their own, so a failure in any of them skips UpdateDeviceStatus.
    ''' </summary>
    Public Sub PingUptime_Error(inEvent As String)
        Try

            Dim iEventCall As Integer
            Dim sLogMessage As String
            Dim dTimeReceived As Date


            ' The device is marked down in memory before any event handling, as in the SNMP
            ' handler.
            DeviceConfiguration.Status = DeviceStatus.Down
            DeviceConfiguration.AvailabilityLastMonitorDateTime = Date.Now
            ' The downtime of the outage is added once, on recovery, from the last successful poll.
            DeviceConfiguration.LostAvailabilityCount = DeviceConfiguration.LostAvailabilityCount + 1
            'its not available
            Dim objReturn As New LogMessageEventReturn
            ' This is the same tag as in the SNMP handler, so ping and SNMP timeouts share one
            ' event entry, one alert ID and one set of counts.
            sLogMessage = "TIMEOUT_DOWN"
            dTimeReceived = Date.Now
            ' A ping timeout also raises the SNMP availability flag, so after either kind of
            ' timeout the flag reads True.
            If SNMP_Notavailable = False Then
                SNMP_Notavailable = True
            End If

            ' inEvent is logged as is, without the prefix added for alert text.
            RaiseEvent WriteToErrorLog("PingUptime_Error " + IPAddress, inEvent)

            iEventCall = LogMessageEventCollection.Find(sLogMessage)

            If iEventCall >= 0 Then
                If LogMessageEventCollection(iEventCall).EventEnabled = True Then
                    ' Unlike the notifications and EventMessage, CheckEvent receives the
                    ' unprefixed inEvent.
                    objReturn = LogMessageEventCollection(iEventCall).CheckEvent(dTimeReceived, inEvent)
                    If objReturn.Status = True Then
                        objReturn.DeviceIPAddress = DeviceConfiguration.IPAddress
                        objReturn.DeviceName = DeviceConfiguration.HostName
                    Else
                    End If

                    ' are we alerting for this event
                    If LogMessageEventCollection(iEventCall).AlertEnabled = True Then
                        Dim EventTime As Long

                        ' This stamps objReturn with the current time before branching, so
                        ' notifications carry it.
                        EventTime = DateToUtc(Microsoft.VisualBasic.DateAndTime.Month(Date.Now), Microsoft.VisualBasic.DateAndTime.Day(Date.Now), Date.Now.ToLongTimeString, Date.Today.Year)
                        objReturn.UTCTime = EventTime
                        ' This branch order has the same priority as in the SNMP handler, and at
                        ' most one branch queues a record.
                        If objReturn.CreateAlert = True Then
                            If LogMessageEventCollection(iEventCall).EventNotificationEnabled = True Then
                                For i = 0 To LogMessageEventCollection(iEventCall).EventNotificationArray.Count - 1
                                    ' The notification text here carries the "Ping Timeout - "
                                    ' prefix, while the update branch below passes inEvent without
                                    ' it.
                                    RaiseEvent AlertByNotification(LogMessageEventCollection(iEventCall).EventNotificationArray(i), "Ping Timeout - " + inEvent, objReturn, SeverityTypes.Critical)
                                Next
                            End If

                            Dim objAlert As New PelbeVel.DbQueueData
                            objAlert.Device = mIPAddress
                            objAlert.EventTag = sLogMessage
                            ' Alerdescription is fixed text whatever inEvent says. The variable
                            ' detail appears only in EventMessage.
                            objAlert.Alerdescription = "Ping Timeout - device has stopped responding (Request Timeout)"
                            objAlert.AlertSeverity = 1
                            objAlert.AlertResolution = 0
                            objAlert.AlertTimeCreatedUtcTime = DateToUtc(objReturn.TimeFirstAlert.Month, objReturn.TimeFirstAlert.Day, objReturn.TimeFirstAlert.ToLongTimeString, objReturn.TimeFirstAlert.Year)
                            objAlert.TimeFirstEventUtcTime = DateToUtc(objReturn.TimeFirstEvent.Month, objReturn.TimeFirstEvent.Day, objReturn.TimeFirstEvent.ToLongTimeString, objReturn.TimeFirstEvent.Year)
                            objAlert.TimeLastEventUtcTime = DateToUtc(objReturn.TimeLastEvent.Month, objReturn.TimeLastEvent.Day, objReturn.TimeLastEvent.ToLongTimeString, objReturn.TimeLastEvent.Year)
                            objAlert.UTCTime = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
                            objAlert.Severity = 1
                            objAlert.Facility = 16
                            objAlert.EventMessage = "Ping Timeout - " + inEvent
                            objAlert.DeviceType = "EVTELIN"
                            objAlert.EventCount = objReturn.EventCount
                            objAlert.AlertCount = objReturn.EventCount
                            objAlert.AlertID = objReturn.AlertID
                            objAlert.EventID = getAlertGuid.ToString
                            EventIdentity = objAlert.EventID
                            ' The alert ID is stored on the event entry and the mapping is
                            ' recorded before queuing, mirroring the SNMP new-alert branch.
                            LogMessageEventCollection(iEventCall).AlertID = objAlert.AlertID
                            AddAlertEventMapping(objAlert.AlertID, DeviceConfiguration.IPAddress, sLogMessage)

                            objAlert.CreateAlert = True
                            objAlert.CreateEvent = True


                            ' There is no inner Try, so an exception here jumps to the outer catch
                            ' and the device-status update is skipped.
                            ServerDBlog.PutToDBQueue(objAlert)

                        ElseIf objReturn.HasAlertID = True Then
                            If objReturn.CreateAlert = True Then
                                If LogMessageEventCollection(iEventCall).EventNotificationEnabled = True Then
                                    For i = 0 To LogMessageEventCollection(iEventCall).EventNotificationArray.Count - 1
                                        ' The raw inEvent is sent here, not the prefixed text used
                                        ' by the new-alert branch.
                                        RaiseEvent AlertByNotification(LogMessageEventCollection(iEventCall).EventNotificationArray(i), inEvent, objReturn, SeverityTypes.Critical)
                                    Next
                                End If
                            End If


                            ' This is the update record for an alert that already has an ID. The
                            ' created and first-event times are now (short time form), and the
                            ' last-event time comes from objReturn.
                            Dim objAlert As New PelbeVel.DbQueueData
                            objAlert.Device = mIPAddress
                            objAlert.EventTag = sLogMessage
                            objAlert.Alerdescription = "Ping Timeout - device has stopped responding (Request Timeout)"
                            objAlert.AlertSeverity = 1
                            objAlert.AlertResolution = 0
                            objAlert.AlertTimeCreatedUtcTime = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
                            objAlert.TimeFirstEventUtcTime = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
                            objAlert.TimeLastEventUtcTime = DateToUtc(objReturn.TimeLastEvent.Month, objReturn.TimeLastEvent.Day, objReturn.TimeLastEvent.ToLongTimeString, objReturn.TimeLastEvent.Year)
                            objAlert.UTCTime = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToLongTimeString, Date.Now.Year)
                            objAlert.Severity = 1
                            objAlert.Facility = 16
                            objAlert.EventMessage = "Ping Timeout - " + inEvent
                            objAlert.DeviceType = "EVTELIN"
                            objAlert.EventCount = objReturn.EventCount
                            Dim SNMPUpTimeAlertID As Guid
                            SNMPUpTimeAlertID = getAlertGuid()
                            ' The existing alert ID and AlertCounts are carried over so the event
                            ' attaches to the alert CheckEvent already tracks.
                            objAlert.AlertID = objReturn.AlertID
                            objAlert.AlertCount = objReturn.AlertCounts
                            objAlert.EventID = getAlertGuid.ToString
                            EventIdentity = objAlert.EventID

                            ' CreateUpdateAlert with CreateEvent marks this as an alert update
                            ' plus a new event.
                            objAlert.CreateUpdateAlert = True
                            objAlert.CreateEvent = True

                            ServerDBlog.PutToDBQueue(objAlert)


                        ElseIf objReturn.CreateEvent And objReturn.CreateEventAlertMapping Then

                            ' This is the event-plus-mapping record. It has no alert description
                            ' or alert times, only event fields, the alert ID and the counts from
                            ' objReturn.
                            Dim objAlert As New PelbeVel.DbQueueData
                            objAlert.Device = mIPAddress
                            objAlert.EventTag = sLogMessage

                            objAlert.UTCTime = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
                            objAlert.Severity = 1
                            objAlert.Facility = 16
                            objAlert.EventMessage = "Ping Timeout - " + inEvent
                            objAlert.DeviceType = "EVTELIN"
                            objAlert.EventCount = objReturn.EventCount
                            Dim SNMPUpTimeAlertID As Guid
                            SNMPUpTimeAlertID = getAlertGuid()
                            objAlert.AlertID = objReturn.AlertID
                            objAlert.AlertCount = objReturn.AlertCounts
                            objAlert.EventID = getAlertGuid.ToString
                            EventIdentity = objAlert.EventID

                            objAlert.CreateEvent = True
                            ' CreateAlertEventMapping asks for the link between this event and the
                            ' alert ID to be recorded along with the event.
                            objAlert.CreateAlertEventMapping = True

                            ServerDBlog.PutToDBQueue(objAlert)
                        ElseIf objReturn.CreateEvent Then

                            ' This is the event-only record, reached when CheckEvent asks for an
                            ' event without a mapping.
                            Dim objAlert As New PelbeVel.DbQueueData
                            objAlert.Device = mIPAddress
                            objAlert.EventTag = sLogMessage

                            objAlert.UTCTime = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
                            objAlert.Severity = 1
                            objAlert.Facility = 16
                            objAlert.EventMessage = "Ping Timeout - " + inEvent
                            objAlert.DeviceType = "EVTELIN"
                            objAlert.EventCount = objReturn.EventCount
                            Dim SNMPUpTimeAlertID As Guid
                            SNMPUpTimeAlertID = getAlertGuid()
                            objAlert.AlertID = objReturn.AlertID
                            objAlert.AlertCount = objReturn.AlertCounts
                            objAlert.EventID = getAlertGuid.ToString
                            EventIdentity = objAlert.EventID
                            objAlert.CreateEvent = True

                            ServerDBlog.PutToDBQueue(objAlert)

                        End If
                    Else
                        ' no updating allowed
                    End If
                End If
            End If


            ' The device status is written only if no branch above threw. A False return is logged
            ' and not retried.
            If ServerDBlog.UpdateDeviceStatus(DeviceConfiguration) = False Then
                RaiseEvent WriteToErrorLog("PingUptime_Error " + IPAddress, "Could not Updatestatus in DB")
            End If
        Catch ex As Exception
            ' Any exception from event handling lands here. Because the ping branches have no Try
            ' of their own, the status update is lost in that case.
            RaiseEvent WriteToErrorLog("PingUptime_Error End" + IPAddress, ex.Message)
        End Try
    End Sub

End Class
