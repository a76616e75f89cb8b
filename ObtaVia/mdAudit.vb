''' <summary>
''' Three builders each fill a PelbeVel.DbQueueData record as an event without an alert and hand it
''' to ServerDBlog.PutToDBQueue. They differ in the tag and in what fills Device and EventUser. The
''' user audit uses the local IP address and the username, and the agent audit uses the agent IP and
''' the device ID. The maintenance audit uses a given IP, an optional user that defaults to empty,
''' and Informational severity by default. Each record gets a new ID from getAlertGuid, a UTC time
''' from the current local time, facility LOCAL4, device type EVTELIN, and a message passed through
''' CheckSQLStr. Errors are swallowed, so callers never learn of a failed enqueue.
''' </summary>
Module mdAudit
    Public Sub CreateEvtelinUserAuditEvent(ByVal Username As String, ByVal Message As String, ByVal Severity As PelbeVel.SeverityTypes)

        Dim QueueData As New PelbeVel.DbQueueData

        Try
            QueueData.CreateAlert = False
            QueueData.CreateEvent = True
            QueueData.EventTag = "EVTELIN_USER_AUDIT"
            QueueData.DeviceType = "EVTELIN"
            QueueData.EventID = getAlertGuid.ToString
            QueueData.Device = getLocalIPAddress.ToString
            QueueData.UTCTime = DateTimeToUtc(Date.Now)
            QueueData.Facility = PelbeVel.Facilitys.LOCAL4
            QueueData.Severity = Severity
            QueueData.EventMessage = CheckSQLStr(Message)
            QueueData.EventUser = Username
            ServerDBlog.PutToDBQueue(QueueData)

        Catch ex As Exception
        End Try

    End Sub
    Public Sub CreateEvtelinAgentAuditEvent(ByVal AgentIP As String, ByVal DeviceID As String, ByVal Message As String, ByVal Severity As PelbeVel.SeverityTypes)

        Dim QueueData As New PelbeVel.DbQueueData

        Try
            QueueData.CreateAlert = False
            QueueData.CreateEvent = True
            QueueData.EventTag = "EVTELIN_AGENT_AUDIT"
            QueueData.DeviceType = "EVTELIN"
            QueueData.EventID = getAlertGuid.ToString
            QueueData.Device = AgentIP
            QueueData.UTCTime = DateTimeToUtc(Date.Now)
            QueueData.Facility = PelbeVel.Facilitys.LOCAL4
            QueueData.Severity = Severity
            QueueData.EventMessage = CheckSQLStr(Message)
            QueueData.EventUser = DeviceID
            ServerDBlog.PutToDBQueue(QueueData)

        Catch ex As Exception
        End Try
    End Sub
    Public Sub CreateEvtelinMaintAuditEvent(ByVal IPAddress As String, ByVal DeviceID As String, ByVal Message As String, Optional ByVal User As String = "", Optional Severity As PelbeVel.SeverityTypes = PelbeVel.SeverityTypes.Informational)

        Dim QueueData As New PelbeVel.DbQueueData

        Try
            QueueData.CreateAlert = False
            QueueData.CreateEvent = True
            QueueData.EventTag = "EVTELIN_MAINT_AUDIT"
            QueueData.DeviceType = "EVTELIN"
            QueueData.EventID = getAlertGuid.ToString
            QueueData.Device = IPAddress
            QueueData.UTCTime = DateTimeToUtc(Date.Now)
            QueueData.Facility = PelbeVel.Facilitys.LOCAL4
            QueueData.Severity = Severity
            QueueData.EventMessage = CheckSQLStr(Message)
            QueueData.EventUser = User
            ServerDBlog.PutToDBQueue(QueueData)

        Catch ex As Exception
        End Try

    End Sub
End Module
