' Reads and updates the alert, event and AD audit connection rows for whichever backend
' mDBDatabaseType selects, SQL Server or MySQL. Each public method builds one SQL statement, opens
' a fresh connection from mConnectionsString inside a Using block, binds values with AddWithValue
' and runs it, so no connection or command outlives a call. Lookups return a DataSetData holding
' the filled DataSet, and updates return a Boolean or an ActionResult. Failures are caught and
' come back as a False status instead of being thrown, and they are reported through the
' LogDBError event, mostly only when DebugDBClass is set. When mDBDatabaseType matches neither
' backend, each method ends with Nothing or False.
Imports PelbeVel
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient

Partial Public Class LogDB
    Implements mdInterface.LogDbClass

    ''' <summary>
    ''' Validates the connection record and fills its empty optional fields. It then writes Name,
    ''' Description, BaseDN, Hostnames, NetworkAgentID and CredentialID onto the row whose ID
    ''' matches. Validation failures and database errors come back as Status False with a reason in
    ''' StatusText, not as an exception.
    ''' </summary>
    Public Function Update_AD_Audit_Connection(ByVal Connection As AD_Audit_Connection) As ActionResult
        Dim ActResult As New ActionResult
        Try
            ' The checks run in a fixed order and stop at the first failure, so a record missing
            ' both Name and Hostnames reports only the missing Name.
            If IsNothing(Connection) Then
                ActResult.Status = False
                ActResult.StatusText = "AD Audit Connection IsNothing"
                Return ActResult
            End If
            If String.IsNullOrEmpty(Connection.Name) Then
                ActResult.Status = False
                ActResult.StatusText = "No Name in AD Audit Connection defined"
                Return ActResult
            End If
            If String.IsNullOrEmpty(Connection.Hostnames) Then
                ActResult.Status = False
                ActResult.StatusText = "No Hostname's in AD Audit Connection defined"
                Return ActResult
            End If
            ' Description, NetworkAgentID and DeviceCredentialID are set to an empty string when
            ' they are Nothing, so neither the spliced text nor the bound parameters carry a null.
            ' This writes back into the caller's object.
            If (String.IsNullOrEmpty(Connection.Description)) Then
                Connection.Description = ""
            End If
            If (String.IsNullOrEmpty(Connection.NetworkAgentID)) Then
                Connection.NetworkAgentID = ""
            End If
            If (String.IsNullOrEmpty(Connection.DeviceCredentialID)) Then
                Connection.DeviceCredentialID = ""
            End If

            ' Each backend branch returns from inside its own Try, so at most one branch runs.
            ' With any other mDBDatabaseType both are skipped and the function ends without a
            ' Return, giving the caller Nothing.
            If (mDBDatabaseType = DatabaseType.MSSQL) Then
                ' WITH (ROWLOCK) asks SQL Server to lock only the affected row. Name, Description,
                ' BaseDN and Hostnames go through CheckSQLStr and are pasted into the text, while
                ' the agent ID, credential ID and row key are bound as parameters.
                Dim SqlStr As String = "Update AD_Audit_Connection with (ROWLOCK) set Name = '" & CheckSQLStr(Connection.Name) & "', Description = '" & CheckSQLStr(Connection.Description) & "', BaseDN = '" & CheckSQLStr(Connection.BaseDN) & "', Hostnames = '" & CheckSQLStr(Connection.Hostnames) & "', NetworkAgentID = @NetworkAgentID, CredentialID = @CredentialID where ID = @ID"
                Try
                    Using objConnection As New Data.SqlClient.SqlConnection(mConnectionsString)
                        objConnection.Open()
                        Using sqlComm As New SqlCommand
                            sqlComm.Connection = objConnection
                            sqlComm.CommandText = SqlStr
                            sqlComm.Parameters.AddWithValue("@NetworkAgentID", Connection.NetworkAgentID)
                            sqlComm.Parameters.AddWithValue("@CredentialID", Connection.DeviceCredentialID)
                            ' A Nothing ID is bound as an empty string, so the WHERE clause
                            ' compares against "" instead of a null value.
                            sqlComm.Parameters.AddWithValue("@ID", If(Connection.ID, ""))
                            sqlComm.ExecuteNonQuery()
                        End Using
                    End Using
                    ' Status becomes True as soon as the statement has run. The row count from
                    ' ExecuteNonQuery is not checked, so an ID with no matching row still yields
                    ' Status True.
                    ActResult.Status = True
                    ActResult.StatusText = "Updated ServiceContract " & Connection.ID & " Successfully"
                    Return ActResult
                Catch excep As Exception
                    ' This inner handler raises LogDBError whatever DebugDBClass is set to, unlike
                    ' the outer handler below.
                    RaiseEvent LogDBError("Update_AD_Audit_Connection : Writing Data failed ", excep.Message)
                    ActResult.StatusText = "Update_AD_Audit_Connection : Writing data failed" & excep.Message
                    ActResult.Status = False
                    Return ActResult
                End Try
            End If

            If (mDBDatabaseType = DatabaseType.MYSQL) Then
                ' This is the SQL Server statement without the ROWLOCK hint. The parameter names
                ' and the binding are the same.
                Dim SqlStr As String = "Update AD_Audit_Connection set Name = '" & CheckSQLStr(Connection.Name) & "', Description = '" & CheckSQLStr(Connection.Description) & "', BaseDN = '" & CheckSQLStr(Connection.BaseDN) & "', Hostnames = '" & CheckSQLStr(Connection.Hostnames) & "', NetworkAgentID = @NetworkAgentID, CredentialID = @CredentialID where ID = @ID"
                Try
                    Using objConnection As New MySqlConnection(mConnectionsString)
                        objConnection.Open()
                        Using sqlComm As New MySqlCommand
                            sqlComm.Connection = objConnection
                            sqlComm.CommandText = SqlStr
                            sqlComm.Parameters.AddWithValue("@NetworkAgentID", Connection.NetworkAgentID)
                            sqlComm.Parameters.AddWithValue("@CredentialID", Connection.DeviceCredentialID)
                            sqlComm.Parameters.AddWithValue("@ID", If(Connection.ID, ""))
                            sqlComm.ExecuteNonQuery()
                        End Using
                    End Using
                    ActResult.Status = True
                    ActResult.StatusText = "Updated ServiceContract " & Connection.ID & " Successfully"
                    Return ActResult
                Catch excep As Exception
                    RaiseEvent LogDBError("Update_AD_Audit_Connection : Writing data failed ", excep.Message)
                    ActResult.StatusText = "Update_AD_Audit_Connection : Writing data failed" & excep.Message
                    ActResult.Status = False
                    Return ActResult
                End Try
            End If
        Catch excep As Exception
            ' The outer handler catches anything the two inner handlers do not, and it logs only
            ' when DebugDBClass is True.
            If Me.DebugDBClass = True Then
                RaiseEvent LogDBError("Update_AD_Audit_Connection ", excep.Message)
            End If
            ActResult.StatusText = "Update_AD_Audit_Connection " & excep.Message
            ActResult.Status = False
            Return ActResult
        Finally
            ' The Return has already fixed which object the caller receives, so clearing the local
            ' here does not turn a returned result into Nothing.
            ActResult = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looks up one alert by ID and joins resolutiontypes and severitytypes, so the row carries
    ''' severity and resolution names instead of codes. On success DSData.Data holds the filled
    ''' DataSet and Status is True. No matching row, or an error, gives Status False with a message
    ''' and no Data. Because the joins are inner joins, an alert whose severity or resolution code
    ''' has no entry in those tables also reads as not found.
    ''' </summary>
    Public Function getAlertProperties(ByVal AlertID As String) As DataSetData

        Dim sqlString As String = Nothing
        ' ds and DSData are created once and used by whichever backend branch runs.
        Dim ds As New DataSet
        Dim DSData As New DataSetData

        If (Me.mDBDatabaseType = DatabaseType.MSSQL) Then
            Try
                ' The time columns hold seconds since 1/1/1970 and are turned into datetimes with
                ' dateadd; for example, a timecollected of 86400 becomes 1/2/1970 00:00. The
                ' second column is the device passed through the database function dbo.inet_ntoa.
                ' The MySQL query puts alertsource in that position instead, so callers that read
                ' by column index get different data on each backend.
                sqlString = "SELECT convert(char(36),alrt.alertid), dbo.inet_ntoa(alrt.device),alrt.alertname,alrt.description," _
                        + "severityname,resolutionname,alrt.alertcount,dateadd(second,alrt.timecollected,'1/1/1970') as 'timecreated'," _
                        + "dateadd(second,alrt.timefirstevent,'1/1/1970') as 'First Event Time',dateadd(second,alrt.timelastevent,'1/1/1970') as 'Last Event Time'," _
                        + "dateadd(second,alrt.timeresolved,'1/1/1970') as 'timeresolved',alrt.resolvedby,alrt.timemodified," _
                        + "alrt.modifiedby,alrt.historycreated FROM alerts  as alrt inner join resolutiontypes" _
                        + " on alrt.resolution = resolutiontypes.resolution inner join severitytypes" _
                        + " on alrt.severity = severitytypes.severity" _
                        + " where (alertid = @AlertID)"

                Using objConnection As New Data.SqlClient.SqlConnection(mConnectionsString)
                    objConnection.Open()
                    Using objCommand As New Data.SqlClient.SqlCommand(sqlString, objConnection)
                        ' A Nothing AlertID is bound as an empty string rather than as null.
                        objCommand.Parameters.AddWithValue("@AlertID", If(AlertID, ""))
                        Using sdapMain As New Data.SqlClient.SqlDataAdapter
                            sdapMain.SelectCommand = objCommand
                            sdapMain.Fill(ds)
                            ' For a SELECT, Fill creates the result table even when no row
                            ' matches, so Tables(0) exists and only the row count decides between
                            ' found and not found.
                            If ds.Tables(0).Rows.Count > 0 Then
                                DSData.Data = ds
                                DSData.Status = True
                            Else
                                DSData.Status = False
                                DSData.StatusText = "Could Not Find the specified Alert Record !!!"
                            End If
                        End Using
                    End Using
                End Using
                ' Because this branch returns inside its Try, the MySQL block below runs only when
                ' the type is not MSSQL.
                Return DSData
            Catch excep As Exception
                If Me.DebugDBClass = True Then
                    RaiseEvent LogDBError("GetAlertProperties", excep.ToString & " sqlString " & sqlString)
                End If
                DSData.Status = False
                DSData.StatusText = "Error in getAlertProperties " & excep.ToString
                Return DSData
            Finally
                ' The returned object was already fixed by the Return, so these assignments only
                ' drop the local references.
                DSData = Nothing
                ds = Nothing
            End Try
        End If


        ' mysql proprieties here

        If (Me.mDBDatabaseType = DatabaseType.MYSQL) Then
            ' from_unixtime converts the same seconds-since-1970 values in the MySQL session time
            ' zone, while the SQL Server query adds them to a fixed 1/1/1970 with no zone shift.
            ' timecreated is also converted to text here, so its column type differs from the SQL
            ' Server result.
            sqlString = "SELECT convert(alrt.alertid,char), alrt.alertsource,alrt.alertname,alrt.description," _
                      + "severityname,resolutionname,alrt.alertcount,convert(from_unixtime(alrt.timecollected),char) as 'timecreated'," _
                      + "from_unixtime(alrt.timefirstevent) as 'First Event Time',from_unixtime(alrt.timelastevent) as 'Last Event Time'," _
                      + "from_unixtime(alrt.timeresolved) as 'timeresolved',alrt.resolvedby,alrt.timemodified," _
                      + "alrt.modifiedby,alrt.historycreated FROM alerts  as alrt inner join resolutiontypes" _
                      + " on alrt.resolution = resolutiontypes.resolution inner join severitytypes" _
                      + " on alrt.severity = severitytypes.severity" _
                      + " where (alertid = @AlertID)"

            Try
                Using objConnection As New MySqlConnection(mConnectionsString)
                    objConnection.Open()
                    Using objCommand As New MySqlCommand(sqlString, objConnection)
                        objCommand.Parameters.AddWithValue("@AlertID", If(AlertID, ""))
                        Using sdapMain As New MySql.Data.MySqlClient.MySqlDataAdapter
                            sdapMain.SelectCommand = objCommand
                            sdapMain.Fill(ds)
                            If ds.Tables(0).Rows.Count > 0 Then
                                DSData.Data = ds
                                DSData.Status = True
                            Else
                                DSData.Status = False
                                DSData.StatusText = "Could Not Find the specified Alert Record !!!"
                            End If
                        End Using
                    End Using
                End Using
                Return DSData
            Catch excep As Exception
                If Me.DebugDBClass = True Then
                    RaiseEvent LogDBError("GetAlertProperties", excep.ToString & " sqlString " & sqlString)
                End If
                DSData.Status = False
                DSData.StatusText = "Error in getAlertProperties " & excep.ToString
                Return DSData
            Finally
                DSData = Nothing
                ds = Nothing
            End Try
        End If
        ' Reached only when mDBDatabaseType is neither MSSQL nor MYSQL, and the caller then
        ' receives Nothing instead of a DataSetData.
        Return Nothing

    End Function

    ''' <summary>
    ''' Fetches one event by ID with its severity name joined in and fills the DataSetData the same
    ''' way getAlertProperties does. Data is set and Status is True when a row exists; otherwise
    ''' Status is False with a message. Unlike the alert lookup, device comes back as stored and no
    ''' resolution table is joined. acktime and ackuser are the fields that SetEventResolution
    ''' writes.
    ''' </summary>
    Public Function getEventProperties(ByVal EventID As String) As DataSetData

        Dim sqlString As String = Nothing
        Dim ds As New DataSet
        Dim DSData As New DataSetData

        If (Me.mDBDatabaseType = DatabaseType.MSSQL) Then

            ' WITH (NOLOCK) lets SQL Server read the events row without waiting on writers' locks,
            ' which means it can see uncommitted changes. Log Time is built from timecollected the
            ' same way as the alert timestamps, by adding that many seconds to 1/1/1970.
            sqlString = "SELECT convert(char(36),evt.eventid), evt.parentid, evt.childid, " _
                  + "dateadd(second,evt.timecollected,'1/1/1970') as 'Log Time',evt.device,evt.name," _
                  + "severityname,evt.facility,evt.event,evt.logmessage,evt.devicetype," _
                  + "evt.eventcount,evt.status,evt.msgid,evt.acktime,evt.ackuser, evt.Source," _
                  + " evt.Category, evt.EventUser, Evt.EventCode" _
                  + " FROM events as evt with (NOLOCK) inner join severitytypes on" _
                  + " evt.severity = severitytypes.severity" _
                  + " WHERE (eventid = @EventID)"

            Try
                Using objConnection As New Data.SqlClient.SqlConnection(mConnectionsString)
                    objConnection.Open()
                    Using objCommand As New Data.SqlClient.SqlCommand(sqlString, objConnection)
                        objCommand.Parameters.AddWithValue("@EventID", If(EventID, ""))
                        Using sdapMain As New Data.SqlClient.SqlDataAdapter
                            sdapMain.SelectCommand = objCommand
                            sdapMain.Fill(ds)
                            If ds.Tables(0).Rows.Count > 0 Then
                                DSData.Data = ds
                                DSData.Status = True
                            Else
                                DSData.Status = False
                                DSData.StatusText = "Could Not Find the specified Event Record !!!"
                            End If
                        End Using
                    End Using
                End Using
                Return DSData
            Catch excep As Exception
                If Me.DebugDBClass = True Then
                    RaiseEvent LogDBError("GetEventProperties", excep.ToString & " sqlString " & sqlString)
                End If
                DSData.Status = False
                ' This branch puts only the exception Message in StatusText, while the MySQL
                ' branch below uses the full ToString text.
                DSData.StatusText = "Error in getEventProperties " & excep.Message
                Return DSData
            Finally
                DSData = Nothing
                ds = Nothing
            End Try
        End If

        'mysql propreties here
        If (Me.mDBDatabaseType = DatabaseType.MYSQL) Then

            ' This query selects the same columns in the same order as the SQL Server one. Only
            ' the ID conversion and the from_unixtime call for Log Time differ, so column
            ' positions match across backends.
            sqlString = "SELECT convert(evt.eventid,char), evt.parentid, evt.childid, " _
                 + "from_unixtime(evt.timecollected) as 'Log Time',evt.device,evt.name," _
                 + "severityname,evt.facility,evt.event,evt.logmessage,evt.devicetype," _
                 + "evt.eventcount,evt.status,evt.msgid,evt.acktime,evt.ackuser, evt.Source," _
                 + " evt.Category, evt.EventUser, evt.EventCode" _
                 + " FROM events as evt inner join severitytypes on" _
                 + " evt.severity = severitytypes.severity" _
                 + " WHERE (eventid = @EventID)"

            Try
                Using objConnection As New MySqlConnection(mConnectionsString)
                    objConnection.Open()
                    Using objCommand As New MySqlCommand(sqlString, objConnection)
                        objCommand.Parameters.AddWithValue("@EventID", If(EventID, ""))
                        Using sdapMain As New MySql.Data.MySqlClient.MySqlDataAdapter
                            sdapMain.SelectCommand = objCommand
                            sdapMain.Fill(ds)
                            If ds.Tables(0).Rows.Count > 0 Then
                                DSData.Data = ds
                                DSData.Status = True
                            Else
                                DSData.Status = False
                                DSData.StatusText = "Could Not Find the specified Alert Record !!!"
                            End If
                        End Using
                    End Using
                End Using
                Return DSData
            Catch excep As Exception
                If Me.DebugDBClass = True Then
                    ' The logged text here carries only the exception, without the SQL string that
                    ' the SQL Server branch appends.
                    RaiseEvent LogDBError("GetEventProperties", excep.ToString)
                End If
                DSData.Status = False
                DSData.StatusText = "Error in getAlertProperties " & excep.ToString
                Return DSData
            Finally
                DSData = Nothing
                ds = Nothing
            End Try
        End If

        ' Reached only when neither backend matched.
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns True when the alerts table has at least one row with this ID, and False otherwise. A
    ''' database error also yields False, so a caller cannot tell an absent alert from a failed
    ''' query. Each call opens its own connection and reads only the alertid column.
    ''' </summary>
    Public Function checkIfAlertExist(ByVal AlertID As String) As Boolean

        Dim sqlString As String = ""
        Dim ds As New DataSet
        Try
            ' Each backend branch returns from inside its block. With any other mDBDatabaseType
            ' the function ends without a Return and yields False, the default for Boolean.
            If (Me.mDBDatabaseType = DatabaseType.MSSQL) Then
                sqlString = "select alertid from alerts where alertid = @AlertID"
                Try
                    Using objConnection As New Data.SqlClient.SqlConnection(mConnectionsString)
                        objConnection.Open()
                        Using sdapCheck As New Data.SqlClient.SqlDataAdapter
                            ' Unlike the lookup methods, the command is built inline as the
                            ' adapter's SelectCommand, and the parameter is added through that
                            ' property.
                            sdapCheck.SelectCommand = New Data.SqlClient.SqlCommand(sqlString, objConnection)
                            sdapCheck.SelectCommand.Parameters.AddWithValue("@AlertID", If(AlertID, ""))
                            sdapCheck.Fill(ds)
                            ' The nested checks return True only when the first table holds a row,
                            ' and an empty result returns False. Leaving through Return inside the
                            ' Using blocks still disposes the adapter and closes the connection.
                            If Not (IsNothing(ds)) Then
                                If ds.Tables.Count > 0 Then
                                    If ds.Tables(0).Rows.Count > 0 Then
                                        Return True
                                    Else
                                        Return False
                                    End If
                                Else
                                    Return False
                                End If
                            End If
                        End Using
                    End Using
                    Return True
                Catch excep As Exception
                    If Me.DebugDBClass = True Then
                        RaiseEvent LogDBError("checkIfAlertExist ", excep.ToString & " sqlString " & sqlString)
                    End If
                    Return False
                End Try
            End If

            ' The MySQL branch uses the same statement and the same @AlertID parameter name, which
            ' MySqlClient accepts.
            If (Me.mDBDatabaseType = DatabaseType.MYSQL) Then
                sqlString = "select alertid from alerts where alertid = @AlertID"
                Try
                    Using objConnection As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        objConnection.Open()
                        Using sdapCheck As New MySql.Data.MySqlClient.MySqlDataAdapter
                            sdapCheck.SelectCommand = New MySql.Data.MySqlClient.MySqlCommand(sqlString, objConnection)
                            sdapCheck.SelectCommand.Parameters.AddWithValue("@AlertID", If(AlertID, ""))
                            sdapCheck.Fill(ds)
                            If Not (IsNothing(ds)) Then
                                If ds.Tables.Count > 0 Then
                                    If ds.Tables(0).Rows.Count > 0 Then
                                        Return True
                                    Else
                                        Return False
                                    End If
                                Else
                                    Return False
                                End If
                            End If
                        End Using
                    End Using

                Catch excep As Exception
                    If Me.DebugDBClass = True Then
                        RaiseEvent LogDBError("checkIfAlertExist ", excep.ToString & " sqlString " & sqlString)
                    End If
                    Return False
                End Try
                Return False
            End If
        Catch excep As Exception
            If Me.DebugDBClass = True Then
                RaiseEvent LogDBError("checkIfAlertExist ", excep.ToString)
            End If
            Return False
        Finally
            sqlString = Nothing
            ds = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sets an alert's resolution code. Only the value 255 also stamps timeresolved with the
    ''' current time and resolvedby with User. Any other value changes resolution alone and leaves
    ''' any earlier timeresolved and resolvedby in place. The function returns True once the
    ''' statement runs, and False on a database error or when neither backend is selected.
    ''' </summary>
    Public Function SetAlertResolution(ByVal AlertID As String, ByVal Resolution As Integer, ByVal User As String) As Boolean

        Dim sqlAlertUpdate As String
        Dim lngTime As Long
        If Resolution = 255 Then 'Set time only if update is resolving the Alert
            ' DateToUtc receives today's month, day, long time string and year from the local
            ' clock. Its result is stored as timeresolved, the column that getAlertProperties
            ' reads back as seconds since 1970.
            lngTime = DateToUtc(System.DateTime.Now.Month, System.DateTime.Now.Day, System.DateTime.Now.ToLongTimeString, System.DateTime.Now.Year)
            sqlAlertUpdate = "UPDATE alerts SET resolution = @Resolution ,timeresolved = @Time, resolvedby = @User WHERE (AlertID = @AlertID)"
        Else
            ' For any other value lngTime stays 0. @Time and @User are still bound below, but this
            ' statement does not reference them.
            sqlAlertUpdate = "UPDATE alerts SET resolution = @Resolution WHERE (AlertID = @AlertID)"
        End If


        If (Me.mDBDatabaseType = DatabaseType.MSSQL) Then

            Try
                Using objConnection As New Data.SqlClient.SqlConnection(mConnectionsString)
                    objConnection.Open()
                    Using sqlComm As New SqlCommand(sqlAlertUpdate, objConnection)
                        ' AddWithValue infers the parameter type from the .NET value, so
                        ' Resolution goes in as an integer and lngTime as a 64-bit value.
                        sqlComm.Parameters.AddWithValue("@Resolution", Resolution)
                        sqlComm.Parameters.AddWithValue("@Time", lngTime)
                        sqlComm.Parameters.AddWithValue("@User", If(User, ""))
                        sqlComm.Parameters.AddWithValue("@AlertID", If(AlertID, ""))
                        sqlComm.ExecuteNonQuery()
                    End Using
                End Using
                Return True
            Catch excep As Exception
                If Me.DebugDBClass = True Then
                    RaiseEvent LogDBError("SetAlertResolution", excep.ToString & " sqlString " & sqlAlertUpdate)
                End If
                Return False
            End Try
        End If

        If (Me.mDBDatabaseType = DatabaseType.MYSQL) Then

            Try
                Using objConnection As New MySqlConnection(mConnectionsString)
                    objConnection.Open()
                    ' The data adapter only holds the command in its UpdateCommand property.
                    ' ExecuteNonQuery runs the command directly, and the adapter's Update method
                    ' is not called.
                    Using sqlAdp As New MySqlDataAdapter
                        Using sqlComm As New MySqlCommand(sqlAlertUpdate, objConnection)
                            sqlComm.Parameters.AddWithValue("@Resolution", Resolution)
                            sqlComm.Parameters.AddWithValue("@Time", lngTime)
                            sqlComm.Parameters.AddWithValue("@User", If(User, ""))
                            sqlComm.Parameters.AddWithValue("@AlertID", If(AlertID, ""))
                            sqlAdp.UpdateCommand = sqlComm
                            sqlAdp.UpdateCommand.ExecuteNonQuery()
                        End Using
                    End Using
                End Using
                Return True
            Catch excep As Exception
                If Me.DebugDBClass = True Then
                    RaiseEvent LogDBError("SetAlertResolution", excep.ToString & " sqlString " & sqlAlertUpdate)
                End If
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Sets an event's status code and always records the acknowledging time and User, whatever the
    ''' code. The code lands in the events status column, which getEventProperties returns with
    ''' acktime and ackuser beside it. Success and failure are reported as in SetAlertResolution,
    ''' including False when neither backend is selected.
    ''' </summary>
    Public Function SetEventResolution(ByVal EventID As String, ByVal Resolution As Integer, ByVal User As String) As Boolean

        Dim sqlAlertUpdate As String
        Dim lngTime As Long

        ' Unlike SetAlertResolution, the timestamp is taken on every call, because acktime is
        ' written with every status change.
        lngTime = DateToUtc(System.DateTime.Now.Month, System.DateTime.Now.Day, System.DateTime.Now.ToLongTimeString, System.DateTime.Now.Year)
        sqlAlertUpdate = "UPDATE events SET status = @Resolution ,acktime = @Time, ackuser = @User WHERE (EventID = @EventID)"

        If (Me.mDBDatabaseType = DatabaseType.MSSQL) Then

            Try
                Using objConnection As New Data.SqlClient.SqlConnection(mConnectionsString)
                    objConnection.Open()
                    Using sqlComm As New SqlCommand(sqlAlertUpdate, objConnection)
                        sqlComm.Parameters.AddWithValue("@Resolution", Resolution)
                        sqlComm.Parameters.AddWithValue("@Time", lngTime)
                        sqlComm.Parameters.AddWithValue("@User", If(User, ""))
                        sqlComm.Parameters.AddWithValue("@EventID", If(EventID, ""))
                        sqlComm.ExecuteNonQuery()
                    End Using
                End Using
                Return True
            Catch excep As Exception
                If Me.DebugDBClass = True Then
                    RaiseEvent LogDBError("SetAlertResolution", excep.ToString & " sqlString " & sqlAlertUpdate)
                End If
                Return False
            End Try
        End If

        If (Me.mDBDatabaseType = DatabaseType.MYSQL) Then

            Try
                Using objConnection As New MySqlConnection(mConnectionsString)
                    objConnection.Open()
                    ' As in SetAlertResolution, the adapter only carries the command as
                    ' UpdateCommand before the command is executed directly.
                    Using sqlAdp As New MySqlDataAdapter
                        Using sqlComm As New MySqlCommand(sqlAlertUpdate, objConnection)
                            sqlComm.Parameters.AddWithValue("@Resolution", Resolution)
                            sqlComm.Parameters.AddWithValue("@Time", lngTime)
                            sqlComm.Parameters.AddWithValue("@User", If(User, ""))
                            sqlComm.Parameters.AddWithValue("@EventID", If(EventID, ""))
                            sqlAdp.UpdateCommand = sqlComm
                            sqlAdp.UpdateCommand.ExecuteNonQuery()
                        End Using
                    End Using
                End Using
                Return True
            Catch excep As Exception
                If Me.DebugDBClass = True Then
                    RaiseEvent LogDBError("SetAlertResolution", excep.ToString & " sqlString " & sqlAlertUpdate)
                End If
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Sets an alert's resolution code and stamps timemodified and modifiedby, leaving timeresolved
    ''' and resolvedby untouched. It therefore records who last changed the alert, not who resolved
    ''' it. Unlike SetAlertResolution, the time and user are written for every resolution value. It
    ''' returns True after the statement runs and False on a database error.
    ''' </summary>
    Public Function SetAlertResolutionAckKnowledge(ByVal AlertID As String, ByVal Resolution As Integer, ByVal User As String) As Boolean

        Dim sqlAlertUpdate As String
        Dim lngTime As Long

        ' The timestamp is built once, before the Try, from the local clock through DateToUtc, and
        ' the same value is bound in whichever backend branch runs.
        lngTime = DateToUtc(System.DateTime.Now.Month, System.DateTime.Now.Day, System.DateTime.Now.ToLongTimeString, System.DateTime.Now.Year)

        Try

            ' timemodified and modifiedby are columns that getAlertProperties returns raw, without
            ' the 1970 conversion it applies to the other times.
            sqlAlertUpdate = "UPDATE alerts SET resolution = @Resolution ,timemodified = @Time, modifiedby = @User WHERE (AlertID = @AlertID)"

            If (Me.mDBDatabaseType = DatabaseType.MSSQL) Then

                Try
                    Using objConnection As New Data.SqlClient.SqlConnection(mConnectionsString)
                        objConnection.Open()
                        Using sqlComm As New SqlCommand(sqlAlertUpdate, objConnection)
                            sqlComm.Parameters.AddWithValue("@Resolution", Resolution)
                            sqlComm.Parameters.AddWithValue("@Time", lngTime)
                            sqlComm.Parameters.AddWithValue("@User", If(User, ""))
                            sqlComm.Parameters.AddWithValue("@AlertID", If(AlertID, ""))
                            sqlComm.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch excep As Exception
                    If Me.DebugDBClass = True Then
                        RaiseEvent LogDBError("SetAlertResolution", excep.ToString & " sqlString " & sqlAlertUpdate)
                    End If
                    Return False
                End Try
            End If

            ' Reached only when the type is not MSSQL, since the branch above returns on every
            ' path.
            If (Me.mDBDatabaseType = DatabaseType.MYSQL) Then

                Try
                    Using objConnection As New MySqlConnection(mConnectionsString)
                        objConnection.Open()
                        Using sqlAdp As New MySqlDataAdapter
                            Using sqlComm As New MySqlCommand(sqlAlertUpdate, objConnection)
                                sqlComm.Parameters.AddWithValue("@Resolution", Resolution)
                                sqlComm.Parameters.AddWithValue("@Time", lngTime)
                                sqlComm.Parameters.AddWithValue("@User", If(User, ""))
                                sqlComm.Parameters.AddWithValue("@AlertID", If(AlertID, ""))
                                sqlAdp.UpdateCommand = sqlComm
                                sqlAdp.UpdateCommand.ExecuteNonQuery()
                            End Using
                        End Using
                    End Using
                    Return True
                Catch excep As Exception
                    If Me.DebugDBClass = True Then
                        RaiseEvent LogDBError("SetAlertResolution", excep.ToString & " sqlString " & sqlAlertUpdate)
                    End If
                    Return False
                End Try
            End If
        Catch excep As Exception
        Finally
            ' An exception that reaches the empty outer handler, or a type that matches neither
            ' backend, ends the function without a Return, so the caller gets False.
            sqlAlertUpdate = Nothing
        End Try

    End Function

End Class
