' Matches one incoming Windows event log record against the configured event actions and takes the
' first action whose checks all pass. It then asks that action whether the event qualifies, sends
' any configured notifications, fills the record's alert and event fields and queues it for the
' database. AnalyzeEventLog drives the whole flow. It compares record fields to action fields by
' check name, calls CheckWindowsEventLog on a match, and then picks one of three queueing paths: a
' new alert, an update to an existing alert, or a plain event. The record passed in is changed in
' place, and the function returns Nothing on every path, including after an exception.
Imports PelbeVel

Module WindowsEventLogHandler
    ''' <summary>
    ''' The inDate argument is overwritten from the record's own UTC time before it is used, so the
    ''' value the caller passes has no effect.
    ''' </summary>
    Public Function AnalyzeEventLog(ByVal inDate As Date, ByVal Eventlog As DbQueueData, ByVal EventActions As EventActionCollection, ByVal DeviceConfiguration As DeviceSettings) As DbQueueData
        Dim RetLogMessageEvent As New mLogMessageEventAction
        Dim UTCTime As Long = Eventlog.UTCTime
        Dim EventMessage As String = "" 'Eventtext
        ' Last carries the match result out of the action loop. It is True afterwards only when
        ' some action matched, because a match exits the loop right away and a failed check leaves
        ' it False.
        Dim Last As Boolean = False
        Try

            inDate = mdSyslogFunctions.UTCtoDateTime(UTCTime)

            ' Only actions of type EVTLOG or WINDOWSAGENT are examined, and the first one that
            ' matches wins.
            For Each Action As mLogMessageEventAction In EventActions
                If Action.LogMessageType = "EVTLOG" Or Action.LogMessageType = "WINDOWSAGENT" Then
                    ' The list holds the names of the checks to run. The loop below overwrites
                    ' each recognized name with "True" or "False". Unrecognized names stay as they
                    ' are and are ignored by the scan that follows.
                    Dim a As ArrayList = Action.getEventLogChecks
                    If Not IsNothing(a) Then
                        ''' log source,         :  Eventlog.Source
                        ''' application source, :  Eventlog.Application
                        '''Event Category,     :  Eventlog.Category
                        ''' Event Severity,     :  Eventlog.EventSeverity
                        ''' Event Code,         :  Eventlog.ID
                        Dim i As Integer = 0
                        For i = 0 To a.Count - 1
                            Select Case CStr(a(i))
                                Case "LogSource"
                                    If Eventlog.LogSource = Action.LogSource Then
                                        a(i) = "True"
                                    Else
                                        a(i) = "False"
                                    End If
                                Case "EventSource"
                                    If Eventlog.EventSource = Action.EventSource Then
                                        a(i) = "True"
                                    Else
                                        a(i) = "False"
                                    End If
                                Case "EventCategory"
                                    If Eventlog.EventCategory = Action.EventCategory Then
                                        a(i) = "True"
                                    Else
                                        a(i) = "False"
                                    End If
                                Case "EventSeverity"
                                    ' The record's severity goes through getSeverityTypes before
                                    ' it is compared with the action's severity. The other checks
                                    ' compare fields directly.
                                    If getSeverityTypes(Eventlog.Severity) = Action.EventSeverity Then
                                        a(i) = "True"
                                    Else
                                        a(i) = "False"
                                    End If
                                Case "EventCode"

                                    If Eventlog.EventCode = Action.EventCode Then
                                        a(i) = "True"
                                    Else
                                        a(i) = "False"
                                    End If
                            End Select
                        Next i

                        ' The scan starts at True, so an empty list, or one with no recognized
                        ' checks, counts as a match. Any "False" ends the scan. For example,
                        ' "True","False","True" gives False at the second entry.
                        Last = True
                        For Each Value As String In a
                            If Value = "True" Then
                                Last = True
                            ElseIf Value = "False" Then
                                Last = False
                                Exit For
                            End If
                        Next
                        ' The matching action is kept and the loop stops, so later actions are
                        ' never consulted for this record.
                        If Last Then
                            RetLogMessageEvent = Action
                            Exit For
                        End If
                    End If
                End If

            Next

            If Last Then
                Dim tmpEventCheck As LogMessageEventReturn 'OID  , DeviceThreshold ,EventMessage 
                ' The matched action decides the status, whether a new alert is created, and the
                ' alert id and counts, judged against the event's date.
                tmpEventCheck = RetLogMessageEvent.CheckWindowsEventLog(inDate)
                If tmpEventCheck.Status Then
                    tmpEventCheck.DeviceIPAddress = DeviceConfiguration.IPAddress
                    tmpEventCheck.DeviceName = DeviceConfiguration.HostName
                    EventMessage = Eventlog.EventMessage
                    ''ADD AlertEventMapping
                    Try
                        If RetLogMessageEvent.AlertEnabled Then
                            ' AlertTime is built from the current local clock (month, day, long
                            ' time string and year), not from the event's time. It serves as the
                            ' alert creation time.
                            Dim AlertTime = DateToUtc(DateAndTime.Month(DateTime.Now), DateAndTime.Day(DateTime.Now), DateTime.Now.ToLongTimeString, DateTime.Today.Year)
                            tmpEventCheck.UTCTime = AlertTime
                            If RetLogMessageEvent.EventNotificationEnabled Then
                                ' One notification is sent per configured entry, each carrying the
                                ' original event message at Alert severity.
                                For i As Integer = 0 To RetLogMessageEvent.EventNotificationArray.Count - 1
                                    Call AlertByNotification(RetLogMessageEvent.EventNotificationArray.Item(i).ToString, Eventlog.EventMessage, tmpEventCheck, SeverityTypes.Alert)
                                Next
                            End If
                            ' New-alert path. The first and last event times both take the event's
                            ' UTC time and the facility is fixed at 7. The alert-to-device mapping
                            ' is recorded before the record is queued with both CreateAlert and
                            ' CreateEvent set.
                            If tmpEventCheck.CreateAlert Then
                                Eventlog.Device = DeviceConfiguration.IPAddress
                                Eventlog.EventTag = RetLogMessageEvent.LogMessageName
                                Eventlog.Alerdescription = tmpEventCheck.EventDescription
                                Eventlog.AlertSeverity = getWindowsEventlogToAlertSeverity(Eventlog.Severity)
                                Eventlog.AlertResolution = 0
                                Eventlog.AlertTimeCreatedUtcTime = AlertTime
                                Eventlog.TimeFirstEventUtcTime = UTCTime
                                Eventlog.TimeLastEventUtcTime = UTCTime
                                Eventlog.UTCTime = UTCTime
                                Eventlog.Severity = Eventlog.Severity
                                Eventlog.Facility = 7
                                ' The message goes through CheckSQLStr before queueing, here and
                                ' on the other paths.
                                Eventlog.EventMessage = CheckSQLStr(Eventlog.EventMessage)
                                Eventlog.DeviceType = DeviceConfiguration.DeviceType
                                Eventlog.EventCount = tmpEventCheck.EventCount
                                Eventlog.AlertID = tmpEventCheck.AlertID
                                Eventlog.EventID = getAlertGuid.ToString()
                                Eventlog.EventCount = tmpEventCheck.EventCount
                                Eventlog.AlertCount = tmpEventCheck.AlertCounts
                                Call AddAlertEventMapping(tmpEventCheck.AlertID, DeviceConfiguration.IPAddress, RetLogMessageEvent.LogMessageName)
                                Eventlog.CreateAlert = True
                                Eventlog.CreateEvent = True
                                ServerDBlog.PutToDBQueue(Eventlog)
                            ElseIf tmpEventCheck.HasAlertID Then
                                ' Existing-alert path. The record is reused with a fresh event id
                                ' and flagged CreateUpdateAlert instead of creating a new alert.
                                Eventlog.Alerdescription = tmpEventCheck.EventDescription
                                Eventlog.AlertSeverity = getWindowsEventlogToAlertSeverity(Eventlog.Severity)
                                Eventlog.AlertResolution = 0
                                Eventlog.AlertTimeCreatedUtcTime = AlertTime
                                Eventlog.TimeFirstEventUtcTime = UTCTime

                                Eventlog.EventID = getAlertGuid.ToString()
                                Eventlog.Device = DeviceConfiguration.IPAddress
                                Eventlog.EventTag = RetLogMessageEvent.LogMessageName
                                Eventlog.UTCTime = UTCTime
                                Eventlog.Severity = Eventlog.Severity
                                Eventlog.Facility = 7
                                Eventlog.EventMessage = CheckSQLStr(EventMessage)
                                Eventlog.DeviceType = DeviceConfiguration.DeviceType
                                Eventlog.EventCount = tmpEventCheck.EventCount
                                Eventlog.AlertID = tmpEventCheck.AlertID
                                Eventlog.AlertCount = tmpEventCheck.AlertCounts
                                ' This overwrites the event UTC time set a few lines above, so the
                                ' queued update carries AlertTime.
                                Eventlog.UTCTime = AlertTime
                                Eventlog.CreateUpdateAlert = True
                                ServerDBlog.PutToDBQueue(Eventlog)
                            End If
                        Else
                            ' Alerts disabled. Only a plain event record is queued, with no alert
                            ' id or alert severity filled in.
                            Eventlog.TimeFirstEventUtcTime = UTCTime
                            Eventlog.EventID = getAlertGuid.ToString()
                            Eventlog.UTCTime = UTCTime
                            Eventlog.Severity = Eventlog.Severity
                            Eventlog.Facility = 7
                            Eventlog.EventTag = RetLogMessageEvent.LogMessageName
                            Eventlog.EventMessage = CheckSQLStr(EventMessage)
                            Eventlog.Device = DeviceConfiguration.IPAddress
                            Eventlog.DeviceType = DeviceConfiguration.DeviceType
                            Eventlog.EventCount = tmpEventCheck.EventCount
                            Eventlog.UTCTime = UTCTime
                            Eventlog.CreateEvent = True
                            ServerDBlog.PutToDBQueue(Eventlog)
                        End If
                    Catch ex As Exception

                    End Try
                End If
            End If
            ' Nothing is returned whether or not a match was found. The results reach the rest of
            ' the program only through the changed record and the database queue.
            Return Nothing

        Catch ex As Exception
            ' Exceptions from the matching stage are also swallowed and give the same Nothing
            ' result as a non-match.
            Return Nothing
        End Try
    End Function
End Module
