Imports PelbeVel.mdSyslogFunctions
Imports PelbeVel
Imports fglogging.mdFunctions
Imports MySql.Data.MySqlClient

Partial Public Class LogDB
    Implements mdInterface.LogDbClass
#Region "Networkagent"
    ''' <summary>
    ''' Reads every row of NetworkAgent. Errors never propagate: the caller gets the list built so
    ''' far, possibly empty, so an empty result alone cannot tell "no agents" from "query failed".
    ''' </summary>
    Public Function getNetworkAgentsList() As List(Of PelbeVel.NetworkAgentLocalDevice)

        ' The list is created before the outer Try so that every exit path, each catch included,
        ' returns this same instance. Rows are appended to it one at a time, which is why a
        ' failure partway through leaves the agents read before it in the list.
        Dim networkAgentList As New List(Of PelbeVel.NetworkAgentLocalDevice)


        Try
            ' Declared ahead of the engine branches so the inner catch blocks can add the query
            ' text to the logged error.
            Dim sqlQueryString As String = ""

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' There is no where clause and no lock hint, so every agent row is read under
                ' normal read locks, unlike the NOLOCK reads of snmpmonitors. Positions 0 to 9 in
                ' this select list are the indexes that row.Item uses below.
                sqlQueryString = "Select id, uniqeid, hostname,ipaddress ,active,state, Description, timeadded, lastactive, macaddress from NetworkAgent"
                Try
                    ' Each call opens its own connection and disposes it at End Using; no
                    ' connection is kept between calls.
                    Using tmpMSSQLConnection As New SqlClient.SqlConnection(mConnectionsString)
                        Dim frmTable As New DataSet
                        ' The connection is opened before Fill. When Fill gets a connection that
                        ' is already open it leaves it open, and the surrounding Using closes it.
                        tmpMSSQLConnection.Open()
                        Using sqlAdt As New SqlClient.SqlDataAdapter
                            sqlAdt.SelectCommand = New SqlClient.SqlCommand(sqlQueryString, tmpMSSQLConnection)

                            sqlAdt.SelectCommand.ExecuteNonQuery()
                            ' Fill puts the result in the first table of frmTable, which the
                            ' checks below read as Tables(0).
                            sqlAdt.Fill(frmTable)
                        End Using

                        ' frmTable is always a new DataSet at this point, so this check always
                        ' passes. The Tables and Rows checks decide whether the loop runs.
                        If Not IsNothing(frmTable) Then
                            ' Tables.Count is checked before Tables(0) is indexed, because
                            ' indexing an empty table collection would throw.
                            If frmTable.Tables.Count > 0 Then
                                If frmTable.Tables(0).Rows.Count > 0 Then
                                    ' Columns are read by position, so the select list must keep
                                    ' its order; index 4 (active) is selected but never read.
                                    For Each row As DataRow In frmTable.Tables(0).Rows
                                        ' A fresh object is made for each row, so each list entry
                                        ' is independent.
                                        Dim newNetworkAgent As New PelbeVel.NetworkAgentLocalDevice

                                        ' CStr, CLng and CInt throw on DBNull, so a NULL in id,
                                        ' uniqeid, hostname, ipaddress, state or Description stops
                                        ' the loop, and the catch returns only the agents already
                                        ' added.
                                        newNetworkAgent.NetworkAgentID = CStr(row.Item(0))
                                        newNetworkAgent.UniqeID = CStr(row.Item(1))
                                        newNetworkAgent.HostName = CStr(row.Item(2))
                                        ' The address column holds a number, which INET_NTOA turns
                                        ' back into text.
                                        newNetworkAgent.AgentIP = INET_NTOA(CLng(row.Item(3)))
                                        ' Index 4 (active) is skipped, so State comes from
                                        ' position 5, converted with CInt.
                                        newNetworkAgent.State = CInt(row.Item(5))
                                        newNetworkAgent.Description = CStr(row.Item(6))
                                        ' Only timeadded, lastactive and macaddress may be NULL; a
                                        ' missing time becomes Date.MinValue and a missing MAC an
                                        ' empty string.
                                        If Not IsDBNull(row.Item(7)) Then
                                            ' timeadded holds a number that UTCtoDateTime turns
                                            ' back into a Date. UpdateNetworkAgent writes this
                                            ' column through DateTimeToUtc, so the two conversions
                                            ' must stay paired for a read-then-update round trip
                                            ' to keep the same time.
                                            newNetworkAgent.LoginTime = UTCtoDateTime(CLng(row.Item(7)))
                                        Else
                                            ' A caller that passes this record back to
                                            ' UpdateNetworkAgent stores
                                            ' DateTimeToUtc(Date.MinValue) in timeadded instead of
                                            ' leaving it NULL, because that method always writes
                                            ' both times.
                                            newNetworkAgent.LoginTime = Date.MinValue
                                        End If
                                        If Not IsDBNull(row.Item(8)) Then
                                            ' lastactive is converted the same way as timeadded
                                            ' and becomes LastAccess. UpdateNetworkAgentLastAccess
                                            ' is the method that writes only this column.
                                            newNetworkAgent.LastAccess = UTCtoDateTime(CLng(row.Item(8)))
                                        Else
                                            newNetworkAgent.LastAccess = Date.MinValue
                                        End If
                                        If Not IsDBNull(row.Item(9)) Then
                                            newNetworkAgent.MacAddress = CStr(row.Item(9))
                                        Else
                                            ' UpdateNetworkAgent writes this empty string back as
                                            ' "", so a NULL MAC does not survive a
                                            ' read-then-update round trip.
                                            newNetworkAgent.MacAddress = ""
                                        End If
                                        ' The agent is added only after every field is set, so a
                                        ' row whose cast throws never appears half-filled in the
                                        ' list.
                                        networkAgentList.Add(newNetworkAgent)
                                    Next
                                End If

                            End If
                        End If


                    End Using
                    ' The return happens inside the Try, after the connection has been disposed.
                    ' An empty table also reaches here, with an empty list.
                    Return networkAgentList
                Catch ex As Exception
                    ' The full exception text and the query are raised together, so the failing
                    ' statement shows with the error.
                    RaiseEvent LogDBError("ExistNetworkAgent ", ex.ToString & " sqlString " & sqlQueryString)
                    ' The list may already hold the agents read before the row that failed.
                    Return networkAgentList
                End Try
            End If

            ' This is checked only when the MSSQL branch did not run, because that branch returns
            ' on every path.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                sqlQueryString = "Select id, uniqeid, hostname,ipaddress ,active,state, Description, timeadded, lastactive, macaddress from NetworkAgent"
                Try
                    Dim frmTable As New DataSet

                    ' Fill completes inside the Using, so the rows are already in frmTable after
                    ' the connection closes.
                    Using tmpMySqlDBConnection As New MySqlConnection(mConnectionsString)

                        ' The connection is opened before Fill, so Fill keeps it open until the
                        ' Using ends.
                        tmpMySqlDBConnection.Open()
                        Using sqlAdt As New MySqlDataAdapter

                            sqlAdt.SelectCommand = New MySqlCommand(sqlQueryString, tmpMySqlDBConnection)
                            ' A single Fill runs the select and loads the rows into Tables(0).
                            sqlAdt.Fill(frmTable)
                        End Using
                    End Using
                    If Not IsNothing(frmTable) Then
                        If frmTable.Tables.Count > 0 Then
                            ' An empty table skips the loop and returns an empty list, the same
                            ' result a failed query gives.
                            If frmTable.Tables(0).Rows.Count > 0 Then
                                For Each row As DataRow In frmTable.Tables(0).Rows
                                    Dim newNetworkAgent As New PelbeVel.NetworkAgentLocalDevice

                                    newNetworkAgent.NetworkAgentID = CStr(row.Item(0))
                                    newNetworkAgent.UniqeID = CStr(row.Item(1))
                                    newNetworkAgent.HostName = CStr(row.Item(2))
                                    ' INET_NTOA turns the stored number back into text. It is the
                                    ' reverse of the INET_ATON used by AddNetworkAgent and
                                    ' UpdateNetworkAgent.
                                    newNetworkAgent.AgentIP = INET_NTOA(CLng(row.Item(3)))
                                    ' Position 4 (active) is not read in this branch either.
                                    newNetworkAgent.State = CInt(row.Item(5))
                                    newNetworkAgent.Description = CStr(row.Item(6))
                                    If Not IsDBNull(row.Item(7)) Then
                                        newNetworkAgent.LoginTime = UTCtoDateTime(CLng(row.Item(7)))
                                    Else
                                        ' The same rule as the MSSQL branch applies: a NULL time
                                        ' becomes Date.MinValue.
                                        newNetworkAgent.LoginTime = Date.MinValue
                                    End If
                                    If Not IsDBNull(row.Item(8)) Then
                                        newNetworkAgent.LastAccess = UTCtoDateTime(CLng(row.Item(8)))
                                    Else
                                        newNetworkAgent.LastAccess = Date.MinValue
                                    End If
                                    If Not IsDBNull(row.Item(9)) Then
                                        newNetworkAgent.MacAddress = CStr(row.Item(9))
                                    Else
                                        newNetworkAgent.MacAddress = ""
                                    End If
                                    ' As in the MSSQL branch, a row is added only after all its
                                    ' fields are set.
                                    networkAgentList.Add(newNetworkAgent)
                                Next
                            End If

                        End If
                    End If

                    Return networkAgentList
                Catch ex As Exception
                    ' This branch logs under the label checkIfDeviceExist while the MSSQL branch
                    ' uses ExistNetworkAgent, so a log search for this method must look for both.
                    RaiseEvent LogDBError("checkIfDeviceExist ", ex.ToString & " sqlString " & sqlQueryString)
                    Return networkAgentList
                End Try
            End If

            ' Reached only when mDBDatabaseType is neither MSSQL nor MYSQL; the list is then empty
            ' and no event is raised.
            Return networkAgentList
        Catch ex As Exception
            ' This outer catch raises no event.
            Return networkAgentList
        End Try
    End Function

    ''' <summary>
    ''' Inserts one agent with active set to 1. Returns True only after the insert ran. Returns
    ''' False when NetworkAgent is Nothing, when the insert fails, or when mDBDatabaseType is
    ''' neither engine, because the function then ends without an explicit Return.
    ''' </summary>
    Public Function AddNetworkAgent(NetworkAgent As PelbeVel.NetworkAgentLocalDevice) As Boolean
        ' An exception raised outside the two inner Try blocks, such as one from INET_ATON, ends
        ' in the outer catch. That catch returns False without raising LogDBError.
        Try
            If Not IsNothing(NetworkAgent) Then
                ' Null HostName and Description are replaced with "" before they are bound.
                If String.IsNullOrEmpty(NetworkAgent.HostName) Then [NetworkAgent].HostName = ""
                ' The address is kept as a number, the form that getNetworkAgentsList turns back
                ' into text with INET_NTOA.
                Dim tmpIP As Long
                ' A null or empty AgentIP is stored as 0 and never reaches INET_ATON.
                If String.IsNullOrEmpty([NetworkAgent].AgentIP) Then
                    tmpIP = 0
                Else
                    ' INET_ATON runs before the engine is chosen, so a conversion failure happens
                    ' before any connection is opened.
                    tmpIP = INET_ATON([NetworkAgent].AgentIP)
                End If
                ' Description gets the same empty-string rule as HostName. Both checks run before
                ' the engine branch, so both branches bind the same values.
                If String.IsNullOrEmpty(NetworkAgent.Description) Then [NetworkAgent].Description = ""
                If mDBDatabaseType = DatabaseType.MSSQL Then
                    ' The insert names only seven columns and sets active to the literal 1.
                    ' timeadded, lastactive, macaddress and version get whatever defaults the
                    ' table defines, and getNetworkAgentsList reads NULL times as Date.MinValue.
                    Dim sqlQueryString As String = "INSERT INTO networkagent (id, uniqeid, hostname,ipaddress ,active,state, Description)" &
                                                  " VALUES " &
                                                  "(@id, @uniqeid, @hostname, @ipaddress, 1, @state, @description)"

                    Try


                        Using tmpMSSQLConnection As New SqlClient.SqlConnection(mConnectionsString)
                            tmpMSSQLConnection.Open()
                            Using sqlComm As New SqlClient.SqlCommand
                                ' The command gets the open connection and its text before the
                                ' parameters are added. ExecuteNonQuery needs both set.
                                sqlComm.Connection = tmpMSSQLConnection
                                sqlComm.CommandText = sqlQueryString
                                ' A null NetworkAgentID or UniqeID is bound as "", because a null
                                ' value here would give the parameter no value.
                                sqlComm.Parameters.AddWithValue("@id", If(NetworkAgent.NetworkAgentID, ""))
                                sqlComm.Parameters.AddWithValue("@uniqeid", If([NetworkAgent].UniqeID, ""))
                                sqlComm.Parameters.AddWithValue("@hostname", [NetworkAgent].HostName)
                                sqlComm.Parameters.AddWithValue("@ipaddress", tmpIP)
                                ' State is bound as its integer value, the same form
                                ' getNetworkAgentsList reads back with CInt from position 5.
                                sqlComm.Parameters.AddWithValue("@state", CInt([NetworkAgent].State))
                                sqlComm.Parameters.AddWithValue("@description", [NetworkAgent].Description)
                                ' The row count is not checked. Reaching the next line only means
                                ' the insert raised no error.
                                sqlComm.ExecuteNonQuery()
                            End Using

                        End Using

                        ' True is returned after both Using blocks have ended, so the connection
                        ' is already closed.
                        Return True
                    Catch ex As Exception
                        ' Only the exception message is logged here, not the SQL text or the bound
                        ' values.
                        RaiseEvent LogDBError("AddNetworkAgent : Writing data failed ", ex.Message)
                        Return False
                    End Try
                End If

                ' Reached only when the MSSQL branch did not run, because that branch always
                ' returns.
                If mDBDatabaseType = DatabaseType.MYSQL Then
                    ' This is the same statement as the MSSQL branch. The column list and the
                    ' parameter names must stay in step between the two.
                    Dim sqlQueryString As String = "INSERT INTO networkagent (id, uniqeid, hostname,ipaddress ,active,state,Description)" &
                                                   " VALUES " &
                                                   "(@id, @uniqeid, @hostname, @ipaddress, 1, @state, @description)"

                    Try
                        Using tmpMySqlDBConnection As New MySqlConnection(mConnectionsString)
                            tmpMySqlDBConnection.Open()
                            Using sqlComm As New MySqlCommand()
                                sqlComm.Connection = tmpMySqlDBConnection
                                sqlComm.CommandText = sqlQueryString
                                ' MySqlClient binds the same @ names, so both branches add an
                                ' identical parameter set.
                                sqlComm.Parameters.AddWithValue("@id", If(NetworkAgent.NetworkAgentID, ""))
                                sqlComm.Parameters.AddWithValue("@uniqeid", If([NetworkAgent].UniqeID, ""))
                                sqlComm.Parameters.AddWithValue("@hostname", [NetworkAgent].HostName)
                                sqlComm.Parameters.AddWithValue("@ipaddress", tmpIP)
                                sqlComm.Parameters.AddWithValue("@state", CInt([NetworkAgent].State))
                                sqlComm.Parameters.AddWithValue("@description", [NetworkAgent].Description)
                                sqlComm.ExecuteNonQuery()
                            End Using

                        End Using

                        Return True
                    Catch ex As Exception
                        RaiseEvent LogDBError("AddNetworkAgent : Writing data failed ", ex.Message)
                        ' Both engines use the same error label, so the log does not show which
                        ' engine failed.
                        Return False
                    End Try
                End If



            End If
        Catch ex As Exception
            ' This is reached when code before the engine branches throws. No event is raised, so
            ' the caller sees only False.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every listed column of the row whose ID matches, so the caller must pass the
    ''' complete record. Null strings are written as "", and both times are written from LoginTime
    ''' and LastAccess as given.
    ''' </summary>
    Public Function UpdateNetworkAgent(NetworkAgent As PelbeVel.NetworkAgentLocalDevice) As PelbeVel.ActionResult
        ' This object is created once and returned on every path that has an explicit Return.
        Dim infoResult As New PelbeVel.ActionResult
        Try
            ' Nothing is rejected with Status False before any database work, and no event is
            ' raised for this case.
            If IsNothing([NetworkAgent]) Then
                infoResult.Status = False
                infoResult.StatusText = "NetworkAgent Is Nothing"
                Return infoResult
            End If
            ' ID is the only key in the where clause; without it no row can be addressed.
            If String.IsNullOrEmpty(NetworkAgent.NetworkAgentID) Then
                infoResult.Status = False
                infoResult.StatusText = "No Service NetworkAgent is Supplied"
                Return infoResult
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' ROWLOCK asks SQL Server to lock at row level; the MySQL statement carries no
                ' such hint.
                Dim sqlQueryString As String = "Update networkagent with (ROWLOCK) set UniqeID = @uniqeid," &
                                               " hostname = @hostname," &
                                               " macaddress = @macaddress," &
                                               " Description = @description," &
                                               " timeadded = @timeadded," &
                                               " lastactive = @lastactive," &
                                               " state = @state," &
                                               " ipaddress = @ipaddress," &
                                               " version = @version" &
                                                " where ID = @id"

                Try


                    Using tmpMSSQLConnection As New SqlClient.SqlConnection(mConnectionsString)
                        tmpMSSQLConnection.Open()
                        Using sqlComm As New SqlClient.SqlCommand
                            sqlComm.Connection = tmpMSSQLConnection
                            sqlComm.CommandText = sqlQueryString
                            ' Null strings become empty strings, so this method writes "" rather
                            ' than NULL into uniqeid, hostname, macaddress, description and
                            ' version.
                            sqlComm.Parameters.AddWithValue("@uniqeid", If([NetworkAgent].UniqeID, ""))
                            sqlComm.Parameters.AddWithValue("@hostname", If([NetworkAgent].HostName, ""))
                            sqlComm.Parameters.AddWithValue("@macaddress", If([NetworkAgent].MacAddress, ""))
                            sqlComm.Parameters.AddWithValue("@description", If([NetworkAgent].Description, ""))
                            ' DateTimeToUtc gets DatabaseType.MSSQL here and in the MySQL branch,
                            ' so rows on both engines store the time in the form that conversion
                            ' produces.
                            sqlComm.Parameters.AddWithValue("@timeadded", DateTimeToUtc([NetworkAgent].LoginTime, PelbeVel.DatabaseType.MSSQL))
                            sqlComm.Parameters.AddWithValue("@lastactive", DateTimeToUtc([NetworkAgent].LastAccess, PelbeVel.DatabaseType.MSSQL))
                            sqlComm.Parameters.AddWithValue("@state", CInt([NetworkAgent].State))
                            ' Unlike AddNetworkAgent, AgentIP goes to INET_ATON without an empty
                            ' check.
                            sqlComm.Parameters.AddWithValue("@ipaddress", INET_ATON([NetworkAgent].AgentIP))
                            ' Only this method writes version. AddNetworkAgent leaves it out and
                            ' getNetworkAgentsList does not select it.
                            sqlComm.Parameters.AddWithValue("@version", If([NetworkAgent].AgentVersion, ""))
                            ' The id parameter is added last but matched by its name, so its place
                            ' among the parameters does not matter.
                            sqlComm.Parameters.AddWithValue("@id", [NetworkAgent].NetworkAgentID)
                            ' The affected-row count is ignored, so an ID that matches no row
                            ' still reports success; the same holds for every update and delete
                            ' here.
                            sqlComm.ExecuteNonQuery()
                        End Using

                    End Using
                    infoResult.Status = True
                    infoResult.StatusText = "Updated NetworkAgent " & [NetworkAgent].NetworkAgentID & " Successfully"
                    Return infoResult
                Catch ex As Exception
                    RaiseEvent LogDBError("UpdateNetworkAgent : Writing Data failed ", ex.Message)
                    ' ex.Message is joined straight after "failed" with no separator. The same
                    ' message has also been sent through LogDBError.
                    infoResult.StatusText = "UpdateNetworkAgent : Writing data failed" & ex.Message
                    infoResult.Status = False
                    Return infoResult
                End Try
            End If

            ' When mDBDatabaseType is neither engine, the Try ends without a Return and the caller
            ' gets the default value of ActionResult, not infoResult.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' The column list and parameter names are the same as in the MSSQL statement,
                ' without the ROWLOCK hint, and the two must change together.
                Dim sqlQueryString As String = "Update networkagent set UniqeID = @uniqeid," &
                                               " hostname = @hostname," &
                                               " macaddress = @macaddress," &
                                               " Description = @description," &
                                               " timeadded = @timeadded," &
                                               " lastactive = @lastactive," &
                                               " state = @state," &
                                               " ipaddress = @ipaddress," &
                                               " version = @version" &
                                                " where ID = @id"

                Try


                    Using tmpMySqlDBConnection As New MySqlConnection(mConnectionsString)
                        tmpMySqlDBConnection.Open()
                        Using sqlComm As New MySqlCommand()
                            sqlComm.Connection = tmpMySqlDBConnection
                            sqlComm.CommandText = sqlQueryString
                            sqlComm.Parameters.AddWithValue("@uniqeid", If([NetworkAgent].UniqeID, ""))
                            sqlComm.Parameters.AddWithValue("@hostname", If([NetworkAgent].HostName, ""))
                            sqlComm.Parameters.AddWithValue("@macaddress", If([NetworkAgent].MacAddress, ""))
                            sqlComm.Parameters.AddWithValue("@description", If([NetworkAgent].Description, ""))
                            ' DatabaseType.MSSQL is passed here too, so MySQL rows get the same
                            ' time form as SQL Server rows.
                            sqlComm.Parameters.AddWithValue("@timeadded", DateTimeToUtc([NetworkAgent].LoginTime, PelbeVel.DatabaseType.MSSQL))
                            sqlComm.Parameters.AddWithValue("@lastactive", DateTimeToUtc([NetworkAgent].LastAccess, PelbeVel.DatabaseType.MSSQL))
                            sqlComm.Parameters.AddWithValue("@state", CInt([NetworkAgent].State))
                            ' An empty or null AgentIP reaches INET_ATON here. If that call
                            ' throws, the inner catch reports it as a write failure.
                            sqlComm.Parameters.AddWithValue("@ipaddress", INET_ATON([NetworkAgent].AgentIP))
                            sqlComm.Parameters.AddWithValue("@version", If([NetworkAgent].AgentVersion, ""))
                            sqlComm.Parameters.AddWithValue("@id", [NetworkAgent].NetworkAgentID)
                            sqlComm.ExecuteNonQuery()
                        End Using

                    End Using
                    infoResult.Status = True
                    infoResult.StatusText = "Updated NetworkAgent " & [NetworkAgent].NetworkAgentID & " Successfully"
                    Return infoResult
                Catch ex As Exception
                    RaiseEvent LogDBError("UpdateNetworkAgent : Writing data failed ", ex.Message)
                    infoResult.StatusText = "UpdateNetworkAgent : Writing data failed" & ex.Message
                    infoResult.Status = False
                    Return infoResult
                End Try
            End If

        Catch ex As Exception
            ' Only this outer catch depends on DebugDBClass; failures inside the engine branches
            ' always raise LogDBError.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("UpdateNetworkAgent ", ex.Message)
            End If
            infoResult.StatusText = "UpdateNetworkAgent " & ex.Message
            infoResult.Status = False
            Return infoResult
        Finally
            ' Return has already taken the value of infoResult when Finally runs, so clearing the
            ' local here never changes what the caller receives.
            infoResult = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sets only lastactive for the row with the given ID; the result rules match
    ''' UpdateNetworkAgent.
    ''' </summary>
    Public Function UpdateNetworkAgentLastAccess(NetworkAgentID As String, LastAccess As Date) As PelbeVel.ActionResult
        Dim infoResult As New PelbeVel.ActionResult
        Try

            ' An empty ID is rejected before any connection is opened.
            If String.IsNullOrEmpty(NetworkAgentID) Then
                infoResult.Status = False
                infoResult.StatusText = "NetworkAgentID Is Nothing"
                Return infoResult
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Only the ID is a parameter. The converted time is placed into the SQL text with
                ' CStr, and this line runs before the inner Try, so an exception from
                ' DateTimeToUtc or CStr goes to the outer catch, which logs only when DebugDBClass
                ' is True.
                Dim sqlQueryString As String = "Update networkagent with (ROWLOCK) set lastactive = " & CStr(DateTimeToUtc(LastAccess, PelbeVel.DatabaseType.MSSQL)) &
                                               " where ID = @id"

                Try


                    Using tmpMSSQLConnection As New SqlClient.SqlConnection(mConnectionsString)
                        tmpMSSQLConnection.Open()
                        Using sqlComm As New SqlClient.SqlCommand
                            sqlComm.Connection = tmpMSSQLConnection
                            sqlComm.CommandText = sqlQueryString
                            ' The statement touches lastactive alone, so every other column of the
                            ' row keeps its value.
                            sqlComm.Parameters.AddWithValue("@id", NetworkAgentID)
                            sqlComm.ExecuteNonQuery()
                        End Using

                    End Using
                    infoResult.Status = True
                    infoResult.StatusText = "Updated NetworkAgent " & NetworkAgentID & " Successfully"
                    Return infoResult
                Catch ex As Exception
                    RaiseEvent LogDBError("UpdateNetworkAgentLastAccess : Writing Data failed ", ex.Message)
                    infoResult.StatusText = "UpdateNetworkAgentLastAccess : Writing data failed" & ex.Message
                    infoResult.Status = False
                    Return infoResult
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' This is the same text as the MSSQL statement without ROWLOCK. The time is
                ' converted with the MSSQL type here as well, and outside the inner Try.
                Dim sqlQueryString As String = "Update networkagent set lastactive = " & CStr(DateTimeToUtc(LastAccess, PelbeVel.DatabaseType.MSSQL)) &
                                               " where ID = @id"

                Try


                    Using tmpMySqlDBConnection As New MySqlConnection(mConnectionsString)
                        tmpMySqlDBConnection.Open()
                        Using sqlComm As New MySqlCommand()
                            sqlComm.Connection = tmpMySqlDBConnection
                            sqlComm.CommandText = sqlQueryString
                            sqlComm.Parameters.AddWithValue("@id", NetworkAgentID)
                            sqlComm.ExecuteNonQuery()
                        End Using

                    End Using
                    infoResult.Status = True
                    infoResult.StatusText = "Updated NetworkAgent " & NetworkAgentID & " Successfully"
                    Return infoResult
                Catch ex As Exception
                    RaiseEvent LogDBError("UpdateNetworkAgentLastAccess : Writing data failed ", ex.Message)
                    infoResult.StatusText = "UpdateNetworkAgentLastAccess : Writing data failed" & ex.Message
                    infoResult.Status = False
                    Return infoResult
                End Try
            End If

        Catch ex As Exception
            ' Failures reach this catch only from outside the inner Try blocks, for example from
            ' building the statement text above.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("UpdateNetworkAgentLastAccess ", ex.Message)
            End If
            infoResult.StatusText = "UpdateNetworkAgentLastAccess " & ex.Message
            infoResult.Status = False
            Return infoResult
        Finally
            infoResult = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sets only Description for the row with the given ID; a null Description is stored as "".
    ''' </summary>
    Public Function UpdateNetworkAgentDescription(NetworkAgentID As String, Description As String) As PelbeVel.ActionResult
        Dim infoResult As New PelbeVel.ActionResult
        Try

            ' Only the ID is checked. A null or empty Description is accepted and stored as an
            ' empty string.
            If String.IsNullOrEmpty(NetworkAgentID) Then
                infoResult.Status = False
                infoResult.StatusText = "NetworkAgentID Is Nothing"
                Return infoResult
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Description is bound as a parameter, so its text is never part of the SQL
                ' string.
                Dim sqlQueryString As String = "Update networkagent with (ROWLOCK) set Description = @description" &
                                               " where ID = @id"

                Try


                    Using tmpMSSQLConnection As New SqlClient.SqlConnection(mConnectionsString)
                        tmpMSSQLConnection.Open()
                        Using sqlComm As New SqlClient.SqlCommand
                            sqlComm.Connection = tmpMSSQLConnection
                            sqlComm.CommandText = sqlQueryString
                            sqlComm.Parameters.AddWithValue("@description", If(Description, ""))
                            sqlComm.Parameters.AddWithValue("@id", NetworkAgentID)
                            sqlComm.ExecuteNonQuery()
                        End Using

                    End Using
                    infoResult.Status = True
                    infoResult.StatusText = "Updated NetworkAgent " & NetworkAgentID & " Successfully"
                    Return infoResult
                Catch ex As Exception
                    RaiseEvent LogDBError("UpdateNetworkAgentDescription : Writing Data failed ", ex.Message)
                    infoResult.StatusText = "UpdateNetworkAgentDescription : Writing data failed" & ex.Message
                    infoResult.Status = False
                    Return infoResult
                End Try
            End If

            ' This mirrors the MSSQL statement without the ROWLOCK hint, and uses the same
            ' parameter names.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Dim sqlQueryString As String = "Update networkagent set Description = @description" &
                                               " where ID = @id"

                Try


                    Using tmpMySqlDBConnection As New MySqlConnection(mConnectionsString)
                        tmpMySqlDBConnection.Open()
                        Using sqlComm As New MySqlCommand()
                            sqlComm.Connection = tmpMySqlDBConnection
                            sqlComm.CommandText = sqlQueryString
                            sqlComm.Parameters.AddWithValue("@description", If(Description, ""))
                            sqlComm.Parameters.AddWithValue("@id", NetworkAgentID)
                            sqlComm.ExecuteNonQuery()
                        End Using

                    End Using
                    infoResult.Status = True
                    infoResult.StatusText = "Updated NetworkAgent " & NetworkAgentID & " Successfully"
                    Return infoResult
                Catch ex As Exception
                    RaiseEvent LogDBError("UpdateNetworkAgentDescription : Writing data failed ", ex.Message)
                    infoResult.StatusText = "UpdateNetworkAgentDescription : Writing data failed" & ex.Message
                    infoResult.Status = False
                    Return infoResult
                End Try
            End If

        Catch ex As Exception
            ' As in the other update methods, the outer catch logs only when DebugDBClass is True,
            ' but it still returns the message in StatusText.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("UpdateNetworkAgentDescription ", ex.Message)
            End If
            infoResult.StatusText = "UpdateNetworkAgentDescription " & ex.Message
            infoResult.Status = False
            Return infoResult
        Finally
            infoResult = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row whose id matches. True means the statement ran, even if no row matched.
    ''' False covers Nothing, an empty ID, a failed delete or an unmatched engine type, because the
    ''' function then ends without a Return.
    ''' </summary>
    Public Function DeleteNetworkAgent(NetworkAgent As PelbeVel.NetworkAgentLocalDevice) As Boolean
        ' An exception that escapes the inner Try blocks ends here and returns False, with no
        ' event raised.
        Try
            If Not IsNothing(NetworkAgent) Then
                ' Branches on the public SelectedDatabaseType, whereas every other method here
                ' reads mDBDatabaseType, so a delete runs only when SelectedDatabaseType names the
                ' engine.
                If SelectedDatabaseType = DatabaseType.MSSQL Then
                    ' The ID check sits inside each engine branch. When neither engine matches,
                    ' the function still ends without a Return and so returns False.
                    If String.IsNullOrEmpty(NetworkAgent.NetworkAgentID) Then Return False
                    Dim sqlString As String
                    ' The id is bound as a parameter, so the ID text is never joined into the
                    ' statement.
                    sqlString = "Delete from networkagent where id = @id"
                    Try
                        Using tmpMSSQLConnection As New SqlClient.SqlConnection(mConnectionsString)
                            tmpMSSQLConnection.Open()
                            Using sqlComm As New SqlClient.SqlCommand(sqlString, tmpMSSQLConnection)
                                sqlComm.Parameters.AddWithValue("@id", NetworkAgent.NetworkAgentID)
                                sqlComm.ExecuteNonQuery()
                            End Using
                            ' True is returned from inside the connection's Using, and the Using
                            ' still closes the connection as the method exits.
                            Return True
                        End Using
                    Catch ex As Exception
                        ' A failed MSSQL delete is always raised with the full exception text, but
                        ' the MySQL branch raises only when DebugDBClass is True; both then fall
                        ' through and return False.
                        RaiseEvent LogDBError("DeleteDeviceGroup : reading data failed ", ex.ToString)
                    End Try
                End If

                ' This is reached when SelectedDatabaseType is not MSSQL, or after an MSSQL delete
                ' failed. A failed MSSQL delete does not match here and falls out with False.
                If SelectedDatabaseType = DatabaseType.MYSQL Then
                    If String.IsNullOrEmpty(NetworkAgent.NetworkAgentID) Then Return False
                    Dim sqlString As String
                    sqlString = "Delete from networkagent where id = @id"
                    Try
                        Using tmpMySqlDBConnection As New MySqlConnection(mConnectionsString)
                            tmpMySqlDBConnection.Open()
                            Using cmd As New MySqlCommand(sqlString, tmpMySqlDBConnection)
                                cmd.Parameters.AddWithValue("@id", NetworkAgent.NetworkAgentID)
                                cmd.ExecuteNonQuery()
                            End Using
                            ' As in the MSSQL branch, True only means the delete statement raised
                            ' no error.
                            Return True
                        End Using
                    Catch ex As Exception
                        If DebugDBClass = True Then
                            ' The label reads DeleteDeviceGroup, not DeleteNetworkAgent, so log
                            ' searches for this method must use that name.
                            RaiseEvent LogDBError("DeleteDeviceGroup", ex.Message)
                        End If
                    End Try
                End If

            End If

        Catch ex As Exception
            ' False is returned without raising LogDBError.
            Return False
        End Try

    End Function
#End Region

End Class
