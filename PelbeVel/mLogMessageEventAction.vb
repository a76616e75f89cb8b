''' <summary>
''' What a device does when a log message (syslog tag, Windows event or monitor event) with the
''' name LogMessageName occurs: whether an event is written, after how many occurrences and how
''' repeats are collapsed, whether an alert is raised or updated, and who is notified.
''' CheckEvent counts each occurrence and returns the decision.
''' </summary>
<Serializable()> Public Class mLogMessageEventAction
    Public LogMessageName As String
    Public LogMessageType As String
    Public EventTag As String
    Public EventDescription As String

    ''' <summary>
    ''' Events: an event is written once EventBeforeEvent occurrences fell within EventTimeMinutes
    ''' of the first one. With CollapseEventsEnabled, later occurrences in that time are collapsed
    ''' into it.
    ''' </summary>
    Public EventEnabled As Boolean
    Public EventBeforeEvent As Integer
    Public EventTimeMinutes As Integer
    Public CollapseEventsEnabled As Boolean
    Public EventCounts As Integer
    Public TimeFirstEvent As DateTime
    Public TimeLastEvent As DateTime

    ''' <summary>
    ''' Alerts: an alert is created after EventBeforeAlert written events. With
    ''' CollapseAlertEnabled, events within AlertTimeMinutes of the first alert update it instead
    ''' of creating a new one.
    ''' </summary>
    Public AlertEnabled As Boolean
    Public EventBeforeAlert As Integer
    Public AlertTimeMinutes As Integer
    Public CollapseAlertEnabled As Boolean
    Public AlertID As String
    Public AlertCounts As Long
    Public TimeFirstAlert As DateTime

    Public EventNotificationEnabled As Boolean
    Public EventNotificationArray As New ArrayList

    ''' <summary>
    ''' Message prefixes that keep an alert of their own.
    ''' </summary>
    Public PrefixArray As New List(Of LogMessagePrefix)

    ''' <summary>
    ''' Windows event log match: each field that is set must equal the entry's value.
    ''' </summary>
    Public LogSource As String
    Public EventSource As String
    Public EventCategory As String
    Public EventSeverity As String
    Public EventCode As String

    ''' <summary>
    ''' Counts one occurrence at EventTime and returns whether it is filtered, and whether it
    ''' creates a new alert or updates the current one.
    ''' </summary>
    Public Function CheckEvent(ByVal EventTime As DateTime, ByVal EventText As String) As LogMessageEventReturn
        Dim Result As New LogMessageEventReturn
        Try
            Result.EventText = EventText
            Result.EventDescription = EventDescription

            If EventCounts = 0 Or (EventTimeMinutes > 0 And EventTime > TimeFirstEvent.AddMinutes(EventTimeMinutes)) Then
                TimeFirstEvent = EventTime
                EventCounts = 0
            End If
            EventCounts += 1
            TimeLastEvent = EventTime

            Dim EventsNeeded As Integer = Math.Max(EventBeforeEvent, 1)
            If EventCounts < EventsNeeded Then
                Result.FilterEventStatus = True
            ElseIf CollapseEventsEnabled And EventCounts > EventsNeeded Then
                Result.FilterEventStatus = True
            End If

            If AlertEnabled And Not Result.FilterEventStatus Then
                Dim Prefix As LogMessagePrefix = FindPrefix(EventText)
                If IsNothing(Prefix) Then
                    CheckAlert(EventTime, AlertID, AlertCounts, TimeFirstAlert, Result)
                Else
                    CheckAlert(EventTime, Prefix.AlertID, Prefix.AlertCounts, Prefix.TimeFirstAlert, Result)
                End If
            End If

            Result.CreateEvent = Not Result.FilterEventStatus
            Result.CreateEventAlertMapping = Result.CreateEvent And Not Result.CreateAlert And Not String.IsNullOrEmpty(Result.AlertID)
            Result.EventCount = EventCounts
            Result.TimeFirstEvent = TimeFirstEvent
            Result.TimeLastEvent = TimeLastEvent
            Result.Status = True
        Catch ex As Exception
            Result.Status = False
        End Try
        Return Result
    End Function

    Private Sub CheckAlert(ByVal EventTime As DateTime, ByRef CurrentAlertID As String, ByRef CurrentAlertCounts As Long, ByRef CurrentTimeFirstAlert As DateTime, ByVal Result As LogMessageEventReturn)
        If String.IsNullOrEmpty(CurrentAlertID) Then
            CurrentAlertCounts += 1
            If CurrentAlertCounts >= Math.Max(EventBeforeAlert, 1) Then
                CurrentAlertID = Guid.NewGuid.ToString
                CurrentAlertCounts = 1
                CurrentTimeFirstAlert = EventTime
                Result.CreateAlert = True
            End If
        ElseIf CollapseAlertEnabled And (AlertTimeMinutes <= 0 Or EventTime <= CurrentTimeFirstAlert.AddMinutes(AlertTimeMinutes)) Then
            CurrentAlertCounts += 1
            Result.HasAlertID = True
        Else
            CurrentAlertID = Guid.NewGuid.ToString
            CurrentAlertCounts = 1
            CurrentTimeFirstAlert = EventTime
            Result.CreateAlert = True
        End If
        Result.AlertID = CurrentAlertID
        Result.AlertCounts = CurrentAlertCounts
        Result.TimeFirstAlert = CurrentTimeFirstAlert
    End Sub

    Private Function FindPrefix(ByVal EventText As String) As LogMessagePrefix
        If String.IsNullOrEmpty(EventText) Then Return Nothing
        For Each Prefix As LogMessagePrefix In PrefixArray
            If Not String.IsNullOrEmpty(Prefix.Prefix) AndAlso EventText.StartsWith(Prefix.Prefix) Then Return Prefix
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The check for a Windows event log entry that matched this action's fields.
    ''' </summary>
    Public Function CheckWindowsEventLog(ByVal EventTime As DateTime) As LogMessageEventReturn
        Return CheckEvent(EventTime, EventDescription)
    End Function

    ''' <summary>
    ''' Names of the Windows event log fields this action matches on, a new list on every call.
    ''' </summary>
    Public Function getEventLogChecks() As ArrayList
        Dim Checks As New ArrayList
        If Not String.IsNullOrEmpty(LogSource) Then Checks.Add("LogSource")
        If Not String.IsNullOrEmpty(EventSource) Then Checks.Add("EventSource")
        If Not String.IsNullOrEmpty(EventCategory) Then Checks.Add("EventCategory")
        If Not String.IsNullOrEmpty(EventSeverity) Then Checks.Add("EventSeverity")
        If Not String.IsNullOrEmpty(EventCode) Then Checks.Add("EventCode")
        Return Checks
    End Function

    ''' <summary>
    ''' Ends the current alert, so the next alert-worthy event creates a new one.
    ''' </summary>
    Public Sub ResetAlertIDAndCounter()
        AlertID = Nothing
        AlertCounts = 0
        TimeFirstAlert = DateTime.MinValue
    End Sub

    Public Sub ResetAlertIDAndCounterPrefix(ByVal Index As Integer)
        PrefixArray(Index).AlertID = Nothing
        PrefixArray(Index).AlertCounts = 0
        PrefixArray(Index).TimeFirstAlert = DateTime.MinValue
    End Sub
End Class
