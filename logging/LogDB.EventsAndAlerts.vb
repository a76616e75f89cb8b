' Stores events and the alerts built from them in either SQL Server or MySQL, choosing the client
' library and SQL dialect on each call from mDBDatabaseType. Most methods open their own
' connection from mConnectionsString and dispose it. WriteAlert, WriteAlertEventCol and
' UpdateAlert instead run on the shared ConnEvents connection, which must already be open. Alerts
' and events are linked through alerteventcol rows: the batch writers insert the mapping together
' with the event, and deletion must remove events before their mapping rows. Errors are caught and
' reported through the LogDBError event, many only when DebugDBClass is True, and callers get 0 or
' False rather than an exception.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports PelbeVel
Imports PelbeVel.PelbeVel
Imports fgLogging.Log

Partial Public Class LogDB
    Implements mdInterface.LogDbClass

#Region "Variables"

#End Region

#Region "Events and Alerts"

    ''' <summary>
    ''' Writes a event to the database
    ''' </summary>
    ''' <returns>The eventid on success, Nothing on failure.</returns>
    Public Function WriteEventLog(ByVal inUtcTime As Long, ByVal Device As String, ByVal severity As String, ByVal Facility As String, ByVal LogMessageType As String, ByVal EventData As String, ByVal DeviceType As String, ByVal EventCount As Long, ByVal EventCategory As String, ByVal EventSource As String) As Integer

        ' returns event ID, or Nothing if it fails
        Dim EventID As Integer

        ' used to get the eventID of the last added event
        Dim selectSQL As String = ""
        Dim insertSQL As String = ""

        ' The outer Try mainly catches errors raised while the SQL text is built, such as CInt
        ' failing on a non-numeric severity or Facility. Its Finally clears both strings. When no
        ' branch reaches a Return, the function ends without one and yields 0, the Integer
        ' default. That happens on any failure, and also when mDBDatabaseType is neither MSSQL nor
        ' MYSQL.
        Try
            ' SQL string to get EVENTID of last added event
            selectSQL = "SELECT EventID from events WHERE EventID = @@identity"

            ' SQL string to insert a new event row
            insertSQL = "insert into events with (ROWLOCK) (timecollected,device,logmessage,severity,facility,event, devicetype, eventcount, Source, Category) values('" & inUtcTime & "'," & INET_ATON(Device) & ", @LogMessageType, '" & CInt(severity) & "', '" & CInt(Facility) & "', @EventData, @DeviceType, '" & EventCount & "', @EventSource, @EventCategory)"

            ' The MSSQL insert embeds the device value from the client-side INET_ATON helper as an
            ' unquoted literal. inUtcTime, severity, Facility and EventCount go in as quoted
            ' literals. Only the text fields are parameters.
            If mDBDatabaseType = DatabaseType.MSSQL Then

                Try

                    ' Open DB connection
                    Using c As New SqlClient.SqlConnection(mConnectionsString)
                        ' The insert and the identity lookup share this one connection because
                        ' @@identity is scoped to the session; a SELECT on another connection
                        ' would not see this insert's identity.
                        c.Open()
                        ' Prepare dataset
                        Using da As New SqlClient.SqlDataAdapter
                            ' Initialize and execute command
                            da.InsertCommand = New SqlClient.SqlCommand(insertSQL, c)
                            ' Null strings are bound as "" so every parameter has a value;
                            ' AddWithValue infers the SQL type from the .NET value.
                            da.InsertCommand.Parameters.AddWithValue("@LogMessageType", If(LogMessageType, ""))
                            da.InsertCommand.Parameters.AddWithValue("@EventData", If(EventData, ""))
                            da.InsertCommand.Parameters.AddWithValue("@DeviceType", If(DeviceType, ""))
                            da.InsertCommand.Parameters.AddWithValue("@EventSource", If(EventSource, ""))
                            da.InsertCommand.Parameters.AddWithValue("@EventCategory", If(EventCategory, ""))
                            da.InsertCommand.ExecuteNonQuery()

                            ' Now get the event ID of the last added event.
                            da.SelectCommand = New SqlClient.SqlCommand(selectSQL, c)
                            ' ExecuteScalar returns an Object that is converted implicitly to
                            ' Integer. If no row matches, it returns Nothing, which converts to 0.
                            EventID = da.SelectCommand.ExecuteScalar()

                        End Using
                    End Using

                    ' success, set function value to the return value
                    Return EventID

                Catch ex As Exception

                    ' After a failed MSSQL write control falls through; the MYSQL test below is
                    ' False, so the caller gets 0.
                    If DebugDBClass = True Then RaiseEvent LogDBError("WriteEventLog", ex.Message)

                End Try
            End If

            ' Only this branch binds @Device, because the MSSQL text already contains the
            ' converted device value.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' MySQL uses its own column names and INET_ATON
                insertSQL = "insert into events (datetime,device,logmessage,severity,facility,event, devicetype, eventcount, source, category) values('" & inUtcTime & "', INET_ATON(@Device), @LogMessageType, '" & CInt(severity) & "', '" & CInt(Facility) & "', @EventData, @DeviceType, '" & EventCount & "', @EventSource, @EventCategory)"

                ' SQL string to get EVENTID of last added event
                selectSQL = "SELECT EventID from events WHERE EventID = @@identity"

                Try

                    'Open DB connection
                    Using db As New MySqlConnection(mConnectionsString)
                        ' In MySQL @@identity is a synonym for LAST_INSERT_ID(), which is per
                        ' connection, so the lookup must run on this same db connection.
                        db.Open()

                        Using da As New MySqlDataAdapter

                            da.InsertCommand = New MySqlCommand(insertSQL, db)
                            da.InsertCommand.Parameters.AddWithValue("@Device", If(Device, ""))
                            da.InsertCommand.Parameters.AddWithValue("@LogMessageType", If(LogMessageType, ""))
                            da.InsertCommand.Parameters.AddWithValue("@EventData", If(EventData, ""))
                            da.InsertCommand.Parameters.AddWithValue("@DeviceType", If(DeviceType, ""))
                            da.InsertCommand.Parameters.AddWithValue("@EventSource", If(EventSource, ""))
                            da.InsertCommand.Parameters.AddWithValue("@EventCategory", If(EventCategory, ""))
                            da.InsertCommand.ExecuteNonQuery()

                            da.SelectCommand = New MySqlCommand(selectSQL, db)
                            EventID = da.SelectCommand.ExecuteScalar()
                        End Using
                    End Using

                    ' success, set function value to the return value
                    Return EventID

                Catch ex As Exception

                    If DebugDBClass = True Then RaiseEvent LogDBError("WriteEventLog", ex.Message)

                End Try
            End If

        Catch ex As Exception

            ' Reached mainly when building insertSQL throws; the inner Catch blocks handle
            ' database errors.
            If DebugDBClass = True Then RaiseEvent LogDBError("WriteEventLog", ex.Message)

        Finally

            selectSQL = Nothing
            insertSQL = Nothing

        End Try

    End Function


    ''' <summary>
    ''' Write a new alert to the database and returns the alertid
    ''' </summary>
    ''' <param name="TimeCreated">Created time in UTC Unix Time</param>
    Public Function WriteAlert(ByVal Device As String, ByVal Alertname As String, ByVal Message As String, ByVal Severity As Integer, ByVal AlertResolution As Integer, ByVal TimeCreated As Integer, ByVal TimeFirstEvent As Integer) As Integer

        ' used to get the alertID of the last added alert
        Dim selectSQL As String

        ' sql string to insert a new alert
        ' By default we set alertcount to 1
        Dim insertSQL As String = "INSERT INTO ALERTS (device,alertname,description,severity,resolution,timecollected,timefirstevent,alertcount) VALUES (" & _
            INET_ATON(Device) & ",@Alertname,@Message," & _
            Severity & "," & AlertResolution & "," & TimeCreated & "," & _
            TimeFirstEvent & ",1)"


        ' WriteAlert uses the SQL Server client whatever mDBDatabaseType is, on ConnEvents, which
        ' nothing here opens. The insert text always starts alertcount at 1. It embeds the numeric
        ' fields unquoted, so Severity 3 and AlertResolution 0 appear as ",3,0,".
        selectSQL = "SELECT AlertID from ALERTS WHERE AlertID = @@identity"

        ' Stays 0 if the insert or lookup throws, and 0 is then returned because the Catch has no
        ' Return.
        Dim AlertID As Integer

        ' Insert new alert, and returns the alertid

        ' Prepare dataset
        Try

            Using da As New SqlClient.SqlDataAdapter
                ' Initialize and execute command
                da.InsertCommand = New SqlClient.SqlCommand(insertSQL, ConnEvents)
                da.InsertCommand.Parameters.AddWithValue("@Alertname", If(Alertname, ""))
                da.InsertCommand.Parameters.AddWithValue("@Message", If(Message, ""))
                da.InsertCommand.ExecuteNonQuery()

                ' The lookup runs on ConnEvents, the same session as the insert, so @@identity
                ' refers to the alert just written.
                da.SelectCommand = New SqlClient.SqlCommand(selectSQL, ConnEvents)

                ' Grab the new AlertID
                AlertID = da.SelectCommand.ExecuteScalar()

            End Using

            ' success, set function value to the return value
            Return AlertID

        Catch ex As Exception

            If DebugDBClass = True Then RaiseEvent LogDBError("WriteAlert", ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Writes one alerteventcol row linking an existing alert and event, with both IDs as integer
    ''' literals, on the shared ConnEvents connection using the SQL Server client only. Errors are
    ''' reported under the name "SaveAlertEventCol" and swallowed, so the caller cannot tell whether
    ''' the row was written.
    ''' </summary>
    Public Sub WriteAlertEventCol(ByVal AlertID As Integer, ByVal EventID As Integer)

        ' Sql for Inserting Data into the AlertEventCol Table
        Dim insertSQL As String

        insertSQL = "INSERT into alerteventcol (AlertID, EventID) VALUES (" & AlertID & "," & EventID & ")"
        Try

            Using c As New SqlClient.SqlCommand(insertSQL, ConnEvents)
                c.ExecuteNonQuery()
            End Using

        Catch ex As Exception

            If DebugDBClass = True Then RaiseEvent LogDBError("SaveAlertEventCol", ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Removes an alert row and its alerteventcol links but not the events. On SQL Server, call
    ''' DeleteEventsByAlertID first, because its query finds events through the mapping rows deleted
    ''' here. A null or empty AlertID returns True without touching the database. An unmatched
    ''' mDBDatabaseType ends with no Return and yields False.
    ''' </summary>
    Public Function DeleteAlert(ByVal AlertID As String) As Boolean
        ' Delete alert and its AlertEventCol
        Dim deleteSQL As String
        Dim deleteAlertEventColSQL As String

        Try

            ' T-SQL accepts DELETE without FROM; the MySQL branch below needs "Delete from".
            If mDBDatabaseType = DatabaseType.MSSQL Then
                deleteSQL = "Delete alerts where alertid = @AlertID"
                deleteAlertEventColSQL = "Delete AlertEventCol where alertid = @AlertID"

                If Not String.IsNullOrEmpty(AlertID) Then
                    Try
                        Using db As New SqlConnection(mConnectionsString)
                            ' Both deletes run in sequence on one connection. If the second
                            ' throws, the first has already taken effect and False is returned.
                            db.Open()
                            Using cmd As New SqlCommand(deleteSQL, db)
                                cmd.Parameters.AddWithValue("@AlertID", AlertID)
                                cmd.ExecuteNonQuery()
                            End Using
                            Using cmd As New SqlCommand(deleteAlertEventColSQL, db)
                                cmd.Parameters.AddWithValue("@AlertID", AlertID)
                                cmd.ExecuteNonQuery()
                            End Using
                        End Using
                        Return True
                    Catch ex As Exception
                        If DebugDBClass = True Then RaiseEvent LogDBError("DeleteAlert - DeleteAlertEventCol", ex.ToString)
                        Return False
                    End Try
                Else
                    Return True
                End If
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                deleteSQL = "Delete from alerts where alertid = @AlertID"
                deleteAlertEventColSQL = "Delete from AlertEventCol where alertid = @AlertID"

                If Not String.IsNullOrEmpty(AlertID) Then
                    Try
                        Using db As New MySqlConnection(mConnectionsString)
                            db.Open()

                            ' The adapter only holds the command; calling
                            ' DeleteCommand.ExecuteNonQuery is the same as calling it on cmd.
                            Using da As New MySqlDataAdapter()
                                Using cmd As New MySqlCommand(deleteSQL, db)
                                    cmd.Parameters.AddWithValue("@AlertID", AlertID)
                                    da.DeleteCommand = cmd
                                    da.DeleteCommand.ExecuteNonQuery()
                                End Using
                            End Using


                            Using cmd As New MySqlCommand(deleteAlertEventColSQL, db)
                                cmd.Parameters.AddWithValue("@AlertID", AlertID)
                                Using da As New MySqlDataAdapter()
                                    da.DeleteCommand = cmd
                                    da.DeleteCommand.ExecuteNonQuery()
                                End Using

                            End Using

                        End Using
                        Return True
                    Catch ex As Exception
                        ' Unlike the MSSQL branch, the message appends deleteSQL, even when the
                        ' failing statement was the AlertEventCol delete.
                        If DebugDBClass = True Then RaiseEvent LogDBError("DeleteAlert - DeleteAlertEventCol", ex.ToString & " sqlString " & deleteSQL)
                        Return False
                    End Try
                Else
                    Return True
                End If
            End If

        Catch ex As Exception

        End Try

    End Function


    ''' <summary>
    ''' Deletes the events linked to an alert and returns True on success and False on a database
    ''' error. An unmatched mDBDatabaseType yields the Boolean default, False. A null AlertID is
    ''' bound as "".
    ''' </summary>
    Public Function DeleteEventsByAlertID(ByVal AlertID As String) As Boolean

        ' Delete the events of an alert
        Dim deleteEventsSQL As String

        Try

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The subquery reads alerteventcol, so this must run before DeleteAlert removes
                ' those mapping rows; otherwise no events would match. The mapping rows themselves
                ' are left for DeleteAlert.
                deleteEventsSQL = "DELETE FROM events WHERE eventid IN (SELECT eventid FROM alerteventcol WHERE alertid = @AlertID)"

                Try
                    Using db As New SqlConnection(mConnectionsString)
                        db.Open()
                        Using cmd As New SqlCommand(deleteEventsSQL, db)
                            cmd.Parameters.AddWithValue("@AlertID", If(AlertID, ""))
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    If DebugDBClass = True Then RaiseEvent LogDBError("DeleteEventsByAlertID", ex.ToString & " sqlString " & deleteEventsSQL)
                    Return False
                End Try

            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' Naming both tables after DELETE removes matched rows from each, so this one
                ' statement also clears the mapping rows. The WHERE on alerteventcol.alertid
                ' rejects the null-padded rows of the LEFT JOIN, so the join acts as an inner join
                ' and unlinked events are kept.
                deleteEventsSQL = "DELETE events, alerteventcol FROM events LEFT JOIN alerteventcol ON alerteventcol.eventid = events.eventid WHERE alerteventcol.alertid = @AlertID"

                Try
                    Using db As New MySqlConnection(mConnectionsString)
                        db.Open()

                        Using da As New MySqlDataAdapter()
                            Using cmd As New MySqlCommand(deleteEventsSQL, db)
                                cmd.Parameters.AddWithValue("@AlertID", If(AlertID, ""))
                                da.DeleteCommand = cmd
                                da.DeleteCommand.ExecuteNonQuery()
                            End Using
                        End Using

                    End Using
                    Return True
                Catch ex As Exception
                    If DebugDBClass = True Then RaiseEvent LogDBError("DeleteEventsByAlertID", ex.ToString & " sqlString " & deleteEventsSQL)
                    Return False
                End Try

            End If

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Sets an alert's alertcount and timelastevent with the SQL Server client on the shared,
    ''' already open ConnEvents, whatever mDBDatabaseType is. AlertCount is embedded as a literal,
    ''' while TimeLastEvent is bound as a string, so the server converts it to the column type. True
    ''' means the command ran, even if no row matched AlertID.
    ''' </summary>
    Public Function UpdateAlert(ByVal AlertID As String, ByVal AlertCount As Integer, ByVal TimeLastEvent As String) As Boolean
        Dim sqlString As String = ""

        Try
            sqlString = "UPDATE alerts SET alertcount = " & AlertCount & ", timelastevent = @TimeLastEvent WHERE (AlertID = @AlertID)"

            Using db As New SqlCommand(sqlString, ConnEvents)
                db.Parameters.AddWithValue("@TimeLastEvent", TimeLastEvent)
                db.Parameters.AddWithValue("@AlertID", If(AlertID, ""))
                db.ExecuteNonQuery()
            End Using
            Return True
        Catch ex As Exception
            If DebugDBClass = True Then RaiseEvent LogDBError("UpdateAlert", ex.ToString & " sqlString " & sqlString)
            Return False
        Finally
            sqlString = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes a new event created by an alert
    ''' </summary>
    ''' <returns>True on success, False on failure.</returns>
    Public Function CreateAlertCreateEvent(ByVal inData As DbQueueData) As Boolean

        ' sqlString collects the three statements of the batch and is appended to the error
        ' message, so a failure report shows the whole batch.
        Dim sqlString As String = ""
        Dim EventsString As String = ""
        Dim alerteventcolString As String = ""
        Dim AlertsString As String = ""

        Try
            ' A null inData is reported but the method does not return here. The next line's
            ' access to inData.EventMessage then throws, and the outer Catch returns False.
            If IsNothing(inData) Then

                ' No event data to put in an alert
                RaiseEvent LogDBError("CreateAlertCreateEvent", "inData = nothing")
            End If


            ' Null becomes "" so the Length test cannot throw. This default and the cut below
            ' modify inData itself, so the caller sees the changed message. For example, a
            ' 4500-character message keeps its first 4000 characters, and one of exactly 4000 is
            ' left as is.
            If String.IsNullOrEmpty(inData.EventMessage) Then inData.EventMessage = ""

            ' Sometimes the event log message can be large and we can't store it in the database
            ' In that case the event is broken and in the future we should split the event into several ones
            If inData.EventMessage.Length > 4000 Then
                ' Kill the long part of the message
                inData.EventMessage = Left(inData.EventMessage, 4000)
            End If

            ' Alert and event IDs come from inData, not identity columns. That lets the alert, the
            ' mapping and the event be written in one batch with no read-back of generated keys.
            If mDBDatabaseType = DatabaseType.MSSQL Then

                ' Numeric alert fields and the INET_ATON helper's device value are embedded as
                ' literals, and the text fields are parameters. @AlertID appears in both this
                ' insert and the mapping insert, so one parameter serves both.
                AlertsString = "INSERT INTO ALERTS with (ROWLOCK) (alertid,device,alertname,description,severity,resolution,timecollected,timefirstevent,timelastevent,alertcount) VALUES (@AlertID," & INET_ATON(inData.Device) & ",@EventTag,@Description," & inData.AlertSeverity & "," & inData.AlertResolution & "," & inData.AlertTimeCreatedUtcTime & "," & inData.TimeFirstEventUtcTime & "," & inData.TimeLastEventUtcTime & "," & inData.AlertCount & ")"
                alerteventcolString = "INSERT into alerteventcol with (ROWLOCK) (AlertID, EventID) VALUES (@AlertID,@EventID)"

                ' timecollected takes TimeFirstEventUtcTime, not UTCTime. CInt(inData.EventCode)
                ' throws for a non-numeric code while this string is built. The outer Catch then
                ' returns False, and reports it only when DebugDBClass is True.
                EventsString = "insert into events with (ROWLOCK) (eventid,timecollected,device,logmessage,severity,facility,event, devicetype, eventcount, childid,Source,Category,EventUser,eventcode) values(@EventID," & inData.TimeFirstEventUtcTime & ", " & INET_ATON(inData.Device) & ", @EventTag, @Severity, @Facility, @EventMessage, @DeviceType, '" & inData.EventCount & "'," & inData.EventChildID & ",@EventSource,@EventCategory,@EventUser," & CInt(inData.EventCode) & ")"

                Try

                    Using c As New SqlClient.SqlConnection(mConnectionsString)
                        c.Open()
                        Using com As New SqlClient.SqlCommand

                            ' Break up the SQLString into the three parts to get
                            ' an idea of which part of the code has trouble

                            sqlString &= AlertsString & ";" & vbCrLf
                            ' The batch runs alert, mapping, event, in that order, and goes to the
                            ' server in the single ExecuteNonQuery below.
                            sqlString &= alerteventcolString & ";" & vbCrLf
                            sqlString &= EventsString & ";" & vbCrLf

                            com.Connection = c


                            com.CommandText = sqlString
                            ' Both IDs are bound as strings through ToString, and the server
                            ' converts them to the column types on insert.
                            com.Parameters.AddWithValue("@AlertID", inData.AlertID.ToString)
                            com.Parameters.AddWithValue("@EventID", inData.EventID.ToString)
                            com.Parameters.AddWithValue("@EventTag", If(inData.EventTag, ""))
                            com.Parameters.AddWithValue("@Description", If(inData.Alerdescription, ""))
                            com.Parameters.AddWithValue("@EventMessage", If(inData.EventMessage, ""))
                            com.Parameters.AddWithValue("@DeviceType", If(inData.DeviceType, ""))
                            ' Severity and Facility are bound with their own .NET types, from
                            ' which AddWithValue picks the SQL type. WriteEventLog instead embeds
                            ' them through CInt.
                            com.Parameters.AddWithValue("@Severity", inData.Severity)
                            com.Parameters.AddWithValue("@Facility", inData.Facility)
                            com.Parameters.AddWithValue("@EventSource", If(inData.EventSource, ""))
                            com.Parameters.AddWithValue("@EventCategory", If(inData.EventCategory, ""))
                            com.Parameters.AddWithValue("@EventUser", If(inData.EventUser, ""))
                            com.ExecuteNonQuery()
                        End Using
                    End Using

                    Return True

                Catch ex As Exception

                    ' This is raised whether or not DebugDBClass is set, unlike the outer Catch of
                    ' this method.
                    RaiseEvent LogDBError("CreateAlertCreateEvent : Writing data failed ", ex.ToString & " SQLString " & sqlString)

                    Return False

                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then

                ' The MySQL alert uses the alertsource and timecreated columns.
                ' It writes inData.TimeLastEventUtcTime and inData.AlertCount as given.
                ' Its event insert also leaves out childid, Source, Category, EventUser and
                ' eventcode.
                AlertsString = "INSERT INTO ALERTS (alertid,alertsource,alertname,description,severity,resolution,timecreated,timefirstevent,timelastevent,alertcount) VALUES (@AlertID,INET_ATON(@Device),@EventTag,@Description," & inData.AlertSeverity & "," & inData.AlertResolution & "," & inData.AlertTimeCreatedUtcTime & "," & inData.TimeFirstEventUtcTime & "," & inData.TimeLastEventUtcTime & "," & inData.AlertCount & ")"
                alerteventcolString = "INSERT into alerteventcol (AlertID, EventID) VALUES (@AlertID,@EventID)"
                ' Here the event's datetime comes from @UTCTime, while the MSSQL branch embeds
                ' TimeFirstEventUtcTime.
                EventsString = "insert into events (eventid,datetime,device,logmessage,severity,facility,event, devicetype, eventcount) values(@EventID, @UTCTime, INET_ATON(@Device), @EventTag, @Severity, @Facility, @EventMessage, @DeviceType, '" & inData.EventCount & "')"

                Try

                    ' Open DB connection
                    Using c As New MySqlConnection(mConnectionsString)
                        c.Open()
                        ' The semicolon-separated batch runs in one command call, again in alert,
                        ' mapping, event order.
                        Using com As New MySqlCommand

                            ' Break up the SQLString into the three parts to get
                            ' an idea of which part of the code has trouble
                            sqlString &= AlertsString & ";" & vbCrLf
                            sqlString &= alerteventcolString & ";" & vbCrLf
                            sqlString &= EventsString & ";" & vbCrLf

                            com.Connection = c

                            com.CommandText = sqlString
                            com.Parameters.AddWithValue("@AlertID", inData.AlertID.ToString)
                            com.Parameters.AddWithValue("@EventID", inData.EventID.ToString)
                            com.Parameters.AddWithValue("@Device", If(inData.Device, ""))
                            com.Parameters.AddWithValue("@EventTag", If(inData.EventTag, ""))
                            com.Parameters.AddWithValue("@Description", If(inData.Alerdescription, ""))
                            com.Parameters.AddWithValue("@EventMessage", If(inData.EventMessage, ""))
                            com.Parameters.AddWithValue("@DeviceType", If(inData.DeviceType, ""))
                            ' @UTCTime and @Device are bound only in this branch, because the
                            ' MSSQL text embeds the time and device directly.
                            com.Parameters.AddWithValue("@UTCTime", inData.UTCTime)
                            com.Parameters.AddWithValue("@Severity", inData.Severity)
                            com.Parameters.AddWithValue("@Facility", inData.Facility)
                            com.ExecuteNonQuery()
                        End Using
                    End Using

                    Return True

                Catch ex As Exception

                    RaiseEvent LogDBError("CreateAlertCreateEvent : Writing data failed ", ex.ToString & " sqlString " & sqlString)

                    Return False

                End Try

            End If

        Catch ex As Exception

            ' Reached mainly through a null inData or a failing CInt while the SQL text is built.
            If DebugDBClass = True Then RaiseEvent LogDBError("CreateAlertCreateEvent", ex.ToString)
            Return False

        Finally
            sqlString = Nothing
            EventsString = Nothing
            alerteventcolString = Nothing
            AlertsString = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes a new event created by an alert
    ''' </summary>
    ''' <returns>True on success, False on failure.</returns>
    Public Function CreateEventAndAlertEventMapping(ByVal inData As DbQueueData) As Boolean

        ' Adds an event under an alert that must already exist. Unlike CreateAlertCreateEvent it
        ' writes no alerts row, only the alerteventcol link and the event, both with IDs taken
        ' from inData. inData is not checked for Nothing, so a null argument throws at its first
        ' access and the outer Catch returns False.
        Dim sqlString As String = ""
        Dim alerteventcolString As String = ""
        Dim EventsString As String = ""

        ' EventMessage is defaulted here as it is in CreateAlertCreateEvent, so a null message
        ' is written as an empty string.
        Try

            ' Like the truncation below, this default writes back into inData, so the caller's
            ' object is changed.
            If String.IsNullOrEmpty(inData.EventMessage) Then inData.EventMessage = ""

            ' Sometimes the event log message can be large and we can't store it in the database
            ' In that case the event is broken and in the future we should split the event into several ones
            If inData.EventMessage.Length > 4000 Then
                ' Kill the long part of the message
                inData.EventMessage = Left(inData.EventMessage, 4000)
            End If

            ' Both branches write the event with UTCTime as its time, and leave out childid,
            ' Source, Category, EventUser and eventcode.
            If mDBDatabaseType = DatabaseType.MSSQL Then

                alerteventcolString = "INSERT into alerteventcol with (ROWLOCK) (AlertID, EventID) VALUES (@AlertID,@EventID)"
                ' Only the device value from the INET_ATON helper is embedded; within the batch
                ' the mapping row is inserted before the event row.
                EventsString = "insert into events with (ROWLOCK) (eventid,timecollected,device,logmessage,severity,facility,event, devicetype, eventcount) values(@EventID, @UTCTime, " & INET_ATON(inData.Device) & ", @EventTag, @Severity, @Facility, @EventMessage, @DeviceType, '" & inData.EventCount & "')"
                Try

                    Using c As New SqlClient.SqlConnection(mConnectionsString)
                        c.Open()
                        Using com As New SqlClient.SqlCommand
                            com.Connection = c
                            sqlString &= alerteventcolString & ";" & vbCrLf
                            sqlString &= EventsString & ";" & vbCrLf

                            ' This is the only command in the file given an explicit timeout, from
                            ' _SqlCommandTimeout; all the others use the provider default.
                            com.CommandTimeout = _SqlCommandTimeout
                            com.CommandText = sqlString
                            com.Parameters.AddWithValue("@AlertID", inData.AlertID.ToString)
                            com.Parameters.AddWithValue("@EventID", inData.EventID.ToString)
                            com.Parameters.AddWithValue("@EventTag", If(inData.EventTag, ""))
                            com.Parameters.AddWithValue("@EventMessage", If(inData.EventMessage, ""))
                            com.Parameters.AddWithValue("@UTCTime", inData.UTCTime)
                            com.Parameters.AddWithValue("@Severity", inData.Severity)
                            com.Parameters.AddWithValue("@Facility", inData.Facility)
                            com.Parameters.AddWithValue("@DeviceType", If(inData.DeviceType, ""))
                            com.ExecuteNonQuery()
                        End Using
                    End Using

                    Return True

                Catch ex As Exception

                    ' This is raised regardless of DebugDBClass and includes the full batch text.
                    RaiseEvent LogDBError("CreateEventAndAlertEventMapping : Writing data failed ", ex.ToString & " SQLString " & sqlString)

                    Return False

                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then

                alerteventcolString = "INSERT into alerteventcol (AlertID, EventID) VALUES (@AlertID,@EventID)"
                EventsString = "insert into events (eventid,datetime,device,logmessage,severity,facility,event, devicetype, eventcount) values(@EventID, @UTCTime, INET_ATON(@Device), @EventTag, @Severity, @Facility, @EventMessage, @DeviceType, '" & inData.EventCount & "')"

                Try

                    'Open DB connection
                    Using c As New MySqlConnection(mConnectionsString)
                        c.Open()
                        Using com As New MySqlCommand
                            sqlString &= alerteventcolString & ";" & vbCrLf
                            sqlString &= EventsString & ";" & vbCrLf
                            com.Connection = c
                            com.CommandText = sqlString
                            com.Parameters.AddWithValue("@AlertID", inData.AlertID.ToString)
                            com.Parameters.AddWithValue("@EventID", inData.EventID.ToString)
                            ' @Device is bound only for MySQL, where the server-side INET_ATON in
                            ' the SQL converts it.
                            com.Parameters.AddWithValue("@Device", If(inData.Device, ""))
                            com.Parameters.AddWithValue("@EventTag", If(inData.EventTag, ""))
                            com.Parameters.AddWithValue("@EventMessage", If(inData.EventMessage, ""))
                            com.Parameters.AddWithValue("@UTCTime", inData.UTCTime)
                            com.Parameters.AddWithValue("@Severity", inData.Severity)
                            com.Parameters.AddWithValue("@Facility", inData.Facility)
                            com.Parameters.AddWithValue("@DeviceType", If(inData.DeviceType, ""))
                            com.ExecuteNonQuery()
                        End Using
                    End Using

                    Return True

                Catch ex As Exception

                    ' Unlike the MSSQL branch, the batch text is not appended to this message.
                    RaiseEvent LogDBError("CreateEventAndAlertEventMapping : Writing data failed ", ex.ToString)

                    Return False

                End Try

            End If

        Catch ex As Exception

            ' Reached mainly when inData is Nothing, since its first member access throws before
            ' any branch runs.
            If DebugDBClass = True Then RaiseEvent LogDBError("CreateEventAndAlertEventMapping", ex.ToString)

            Return False

        Finally
            sqlString = Nothing
            EventsString = Nothing
            alerteventcolString = Nothing
        End Try

    End Function

#End Region

End Class
