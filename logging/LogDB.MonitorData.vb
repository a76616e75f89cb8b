' Writes monitoring samples to the database and reads network agent records. The samples are
' memory, virtual memory, storage, SNMP monitor values and process statistics. On each call,
' mDBDatabaseType selects either the SQL Server client or the MySQL client. Every write builds one
' complete INSERT string, opens a fresh connection for that single statement, and relies on Using
' blocks to close it. Exceptions are caught inside each method and reported through the LogDBError
' event; the Boolean functions also return False, and the agent lookups return Nothing.
Imports PelbeVel.mdSyslogFunctions
Imports MySql.Data

Partial Public Class LogDB
    Implements mdInterface.LogDbClass


    ''' <summary>
    ''' Inserts one row into memperf. If mDBDatabaseType is neither MSSQL nor MYSQL, nothing is
    ''' written and no event is raised. On failure only the method name and the exception message
    ''' are reported, and the caller gets no result to check.
    ''' </summary>
    Public Sub WriteDataDeviceMemUsageStatisticsToDB(DateTime As Long, Device As Long, Used As Long, Free As Long, Largest As Long)
        Dim sSQL As String = ""
        Try

            ' Only timecollected is wrapped in quotes, so it reaches the database as a string
            ' literal while the rest are bare numbers. Because every argument is a Long, each
            ' value is plain digits with an optional minus sign. For example, DateTime 1000,
            ' Device 5, Used 10, Free 20, Largest 7 give values('1000', 5,10,20,7).
            sSQL = "insert into memperf (timecollected,device, used ,free ,largest) values('" & DateTime & "', " & Device & "," & Used & "," & Free & "," & Largest & ")"
            If mDBDatabaseType = DatabaseType.MSSQL Then

                Using conn As SqlClient.SqlConnection = New SqlClient.SqlConnection(mConnectionsString)

                    conn.Open()
                    ' The data adapter only holds the InsertCommand. ExecuteNonQuery runs that
                    ' command directly, and the adapter never fills or updates anything.
                    Using Command As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter

                        Command.InsertCommand = New SqlClient.SqlCommand(sSQL, conn)
                        ' Only the SQL Server branch applies _SqlCommandTimeout. The MySQL branch
                        ' below keeps the client's default command timeout.
                        Command.InsertCommand.CommandTimeout = _SqlCommandTimeout
                        Command.InsertCommand.ExecuteNonQuery()

                    End Using
                End Using
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                'MySQL for use with MariaDB
                Using conn As MySqlClient.MySqlConnection = New MySqlClient.MySqlConnection(mConnectionsString)

                    conn.Open()
                    Using Command As MySqlClient.MySqlDataAdapter = New MySqlClient.MySqlDataAdapter

                        Command.InsertCommand = New MySqlClient.MySqlCommand(sSQL, conn)
                        Command.InsertCommand.ExecuteNonQuery()

                    End Using
                End Using
            End If

        Catch ex As Exception
            RaiseEvent LogDBError("WriteDataDeviceMemUsageStatisticsToDB", ex.Message)

        Finally
            ' Runs after both success and failure, so the statement text is cleared on every path
            ' out of the method.
            sSQL = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Follows the same pattern as the memperf writer but targets virtualmemperf. Used, Free and
    ''' Largest map to the virtualmemused, virtualmemfree and virtualmemlargest columns in that
    ''' order.
    ''' </summary>
    Public Sub WriteDataDeviceVirtualMemUsageStatisticsToDB(DateTime As Long, Device As Long, Used As Long, Free As Long, Largest As Long)
        Dim sSQL As String = ""
        Try

            ' The column list and the value list must stay in the same order. Swapping two
            ' arguments here would silently store each value under the other column.
            sSQL = "insert into virtualmemperf (timecollected,device, virtualmemused ,virtualmemfree ,virtualmemlargest) values('" & DateTime & "', " & Device & "," & Used & "," & Free & "," & Largest & ")"

            If mDBDatabaseType = DatabaseType.MSSQL Then
                Using conn As SqlClient.SqlConnection = New SqlClient.SqlConnection(mConnectionsString)

                    conn.Open()
                    Using Command As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter

                        Command.InsertCommand = New SqlClient.SqlCommand(sSQL, conn)
                        Command.InsertCommand.CommandTimeout = _SqlCommandTimeout
                        Command.InsertCommand.ExecuteNonQuery()

                    End Using
                End Using
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                'MySQL for use with MariaDB
                Using conn As MySqlClient.MySqlConnection = New MySqlClient.MySqlConnection(mConnectionsString)

                    conn.Open()
                    Using Command As MySqlClient.MySqlDataAdapter = New MySqlClient.MySqlDataAdapter

                        Command.InsertCommand = New MySqlClient.MySqlCommand(sSQL, conn)
                        Command.InsertCommand.ExecuteNonQuery()

                    End Using
                End Using
            End If

        Catch ex As Exception
            RaiseEvent LogDBError("WriteDataDeviceVirtualMemUsageStatisticsToDB", ex.Message)

        Finally
            sSQL = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Inserts one storageperf row. monID goes into the id column, after the device. The
    ''' percentages arrive as Long, so any fractional part is already gone before this method sees
    ''' them.
    ''' </summary>
    Public Sub WriteDataDeviceStorageUsageStatisticsToDB(DateTime As Long, Device As Long, monID As Integer, Total As Long, Used As Long, Free As Long, percentfree As Long, percentused As Long, loss As Integer)
        Dim sSQL As String = ""
        Try

            ' Ten columns are paired positionally with ten values, and only timecollected is
            ' quoted. Adding a column means adding it in both lists at the same position.
            sSQL = "insert into storageperf (timecollected, device, id, totalstorage,  usedstorage, freestorage, percentfree, percentused, loss) values('" & DateTime & "', " & Device & "," & monID & "," & Total & "," & Used & "," & Free & "," & percentfree & "," & percentused & "," & loss & ")"
            If mDBDatabaseType = DatabaseType.MSSQL Then

                Using conn As SqlClient.SqlConnection = New SqlClient.SqlConnection(mConnectionsString)

                    conn.Open()
                    Using Command As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter

                        Command.InsertCommand = New SqlClient.SqlCommand(sSQL, conn)
                        Command.InsertCommand.CommandTimeout = _SqlCommandTimeout
                        Command.InsertCommand.ExecuteNonQuery()

                    End Using
                End Using
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                'MySQL for use with MariaDB
                Using conn As MySqlClient.MySqlConnection = New MySqlClient.MySqlConnection(mConnectionsString)

                    conn.Open()
                    Using Command As MySqlClient.MySqlDataAdapter = New MySqlClient.MySqlDataAdapter

                        Command.InsertCommand = New MySqlClient.MySqlCommand(sSQL, conn)
                        Command.InsertCommand.ExecuteNonQuery()

                    End Using
                End Using
            End If

        Catch ex As Exception
            RaiseEvent LogDBError("WriteDataDeviceStorageUsageStatisticsToDB", ex.Message)

        Finally
            sSQL = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only after the statement has executed on one of the two supported database
    ''' types. For any other type, control leaves the Try without a Return, and the function yields
    ''' the Boolean default, False. Device is not part of the inserted row; it is used only in the
    ''' outer error message.
    ''' </summary>
    Public Function SNMP_AddMonitorData(Device As Long, Timecollected As Long, monitorid As Long, value As Double, valuestr As String, dataloss As Integer, Optional responsetime As Integer = 0) As Boolean Implements mdInterface.LogDbClass.SNMP_AddMonitorData
        Dim sSQL As String = ""
        Try

            ' Keeps valuestr within 255 characters, so a 300-character string is stored as its
            ' first 255. A null or empty value becomes an empty string, so the statement gets ''
            ' instead of failing on Nothing.
            If Not String.IsNullOrEmpty(valuestr) Then
                If valuestr.Length > 255 Then
                    valuestr = Left(valuestr, 255)
                End If
            Else
                valuestr = ""
            End If

            ' WITH (ROWLOCK) is SQL Server syntax. It is written into the base string and removed
            ' again for MySQL further down.
            sSQL = "INSERT INTO snmpdata with (ROWLOCK) (timecollected,id,valuestr,avgval,loss,response) VALUES "
            ' valuestr passes through CheckSQLStr before being quoted. The Double is turned into
            ' text in the current culture, and any comma becomes a dot, so 3,5 under a
            ' comma-decimal culture is sent as 3.5.
            sSQL &= "(" & Timecollected & "," & monitorid & ",'" & CheckSQLStr(valuestr) & "'," & Replace(value, ",", ".") & "," & dataloss & "," & responsetime & ")"
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Each branch has its own Try so that a failed connection or insert returns False
                ' with a specific message. The SQL Server message includes the full exception and
                ' the statement, while the MySQL message below carries only the exception message.
                ' The outer Catch handles failures while building the string.
                Try
                    Using conn As SqlClient.SqlConnection = New SqlClient.SqlConnection(mConnectionsString)

                        conn.Open()
                        Using Command As SqlClient.SqlCommand = New SqlClient.SqlCommand

                            Command.CommandTimeout = _SqlCommandTimeout
                            Command.Connection = conn
                            Command.CommandText = sSQL
                            Command.ExecuteNonQuery()

                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_AddMonitorData : Writing data failed ", ex.ToString & " SQLString " & sSQL)
                    Return False
                End Try

            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                'MySQL for use with MariaDB
                Try
                    Using conn As MySqlClient.MySqlConnection = New MySqlClient.MySqlConnection(mConnectionsString)

                        conn.Open()
                        Using Command As MySqlClient.MySqlCommand = New MySqlClient.MySqlCommand

                            Command.Connection = conn
                            ' The replaced text must match the hint exactly as written above,
                            ' including the leading space. Otherwise the SQL Server-only hint
                            ' would reach MySQL unchanged.
                            Command.CommandText = sSQL.Replace(" with (ROWLOCK)", "")
                            Command.ExecuteNonQuery()

                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_AddMonitorData : Writing data failed ", ex.Message)
                    Return False

                End Try
            End If

        Catch ex As Exception
            RaiseEvent LogDBError("SNMP_AddMonitorData ", INET_NTOA(Device) & " " & ex.ToString)
            Return False
        Finally
            sSQL = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes one processperf row from a monitor configuration. It returns True only after a
    ''' successful execute on MSSQL or MYSQL and False otherwise, including for an unknown database
    ''' type.
    ''' </summary>
    Public Function SNMP_AddMonitorProcessData(Monitor As PelbeVel.SNMPMonitorConfiguration) As Boolean Implements mdInterface.LogDbClass.SNMP_AddMonitorProcessData
        Dim sSQL As String = ""

        Try
            ' With DebugDBClass set, the LogDBError event is also used as a trace at entry,
            ' carrying the device and monitor ID even when nothing has failed.
            If DebugDBClass Then
                RaiseEvent LogDBError("SNMP_AddMonitorProcessData ", INET_NTOA(Monitor.Device) & " " & Monitor.MonitorID)
            End If

            ' A missing ProcessID would concatenate as an empty string and leave ",," in the
            ' VALUES list. Setting it to 0 keeps the statement valid. Note that this change is
            ' made on the caller's object.
            If Not IsNothing(Monitor.ProcessMonitorData) AndAlso IsNothing(Monitor.ProcessMonitorData.ProcessID) Then
                Monitor.ProcessMonitorData.ProcessID = 0
            End If

            If Not IsNothing(Monitor.ProcessMonitorData) Then
                ' Thirteen columns are filled from the monitor and its process data in matching
                ' order. Only numeric values are concatenated, so no quoting is applied here.
                sSQL = "INSERT INTO processperf with (ROWLOCK) (timecollected ,device ,id ,cpuusage ,processid ,memusage ,memusagepercent ,pagefileusage ,pagefileusagepercent ,virtualmemusage ,virtualmemusagepercent , responsetime , loss) VALUES (" & Monitor.MonitorUTCTime & "," & Monitor.Device & "," & Monitor.MonitorID & "," & Monitor.ProcessMonitorData.CPUPercent & "," & Monitor.ProcessMonitorData.ProcessID & "," & Monitor.ProcessMonitorData.MemUsage & "," & Monitor.ProcessMonitorData.MemUsagePercent & "," & Monitor.ProcessMonitorData.PageFileUsage & "," & Monitor.ProcessMonitorData.PageFileUsagePercent & "," & Monitor.ProcessMonitorData.VirtualMemUsage & "," & Monitor.ProcessMonitorData.VirtualMemUsagePercent & "," & Monitor.ProcessMonitorData.ResponseTime & "," & Monitor.ProcessMonitorData.Loss & ")"
            Else

                ' Without process data the row is still written. Every measurement column gets 0
                ' and the loss column gets 100, so the sample is recorded instead of being
                ' skipped.
                sSQL = "INSERT INTO processperf with (ROWLOCK) (timecollected ,device ,id ,cpuusage ,processid ,memusage ,memusagepercent ,pagefileusage ,pagefileusagepercent ,virtualmemusage ,virtualmemusagepercent , responsetime , loss) VALUES "
                sSQL &= "(" & Monitor.MonitorUTCTime & "," & Monitor.Device & "," & Monitor.MonitorID & ", 0, 0, 0 ,0 ,0,0,0,0,0,100)"

            End If
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using conn As SqlClient.SqlConnection = New SqlClient.SqlConnection(mConnectionsString)

                        conn.Open()
                        Using Command As SqlClient.SqlCommand = New SqlClient.SqlCommand

                            Command.CommandTimeout = _SqlCommandTimeout
                            Command.Connection = conn
                            Command.CommandText = sSQL
                            Command.ExecuteNonQuery()

                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_AddMonitorProcessData : Writing data failed ", ex.ToString & " SQLString " & sSQL)
                    Return False
                End Try

            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                'MySQL for use with MariaDB
                Try
                    Using conn As MySqlClient.MySqlConnection = New MySqlClient.MySqlConnection(mConnectionsString)

                        conn.Open()
                        Using Command As MySqlClient.MySqlCommand = New MySqlClient.MySqlCommand

                            Command.Connection = conn
                            ' The hint is stripped for MySQL here in the same way as in
                            ' SNMP_AddMonitorData.
                            Command.CommandText = sSQL.Replace(" with (ROWLOCK)", "")
                            Command.ExecuteNonQuery()

                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_AddMonitorProcessData : Writing data failed ", ex.ToString & " sqlString " & sSQL)
                    Return False

                End Try
            End If

        Catch ex As Exception
            RaiseEvent LogDBError("SNMP_AddMonitorProcessData ", ex.ToString)

            Return False
        Finally
            sSQL = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Finds an agent by loading the whole list from getNetworkAgentsList and scanning it for the
    ''' first entry whose NetworkAgentID matches. A null or empty ID returns Nothing without loading
    ''' anything. Exceptions also return Nothing, and no LogDBError event is raised.
    ''' </summary>
    Public Function getNetworkAgent(NetworkAgentID As String) As PelbeVel.NetworkAgentLocalDevice
        Dim agent As Generic.List(Of PelbeVel.NetworkAgentLocalDevice)
        Try
            If Not String.IsNullOrEmpty(NetworkAgentID) Then
                agent = getNetworkAgentsList()
                If Not IsNothing(agent) Then
                    For Each NA As PelbeVel.NetworkAgentLocalDevice In agent
                        If NA.NetworkAgentID = NetworkAgentID Then
                            Return NA
                        End If
                    Next
                End If
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            agent = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Queries NetworkAgent by id for the configured database type and returns an object built from
    ''' the first matching row. It returns Nothing for an empty ID, no match, an unsupported type or
    ''' any error. Only the inner per-database Catch blocks raise LogDBError.
    ''' </summary>
    Public Function getNetworkAgentByID(NetworkAgentID As String) As PelbeVel.NetworkAgentLocalDevice
        Try
            If Not String.IsNullOrEmpty(NetworkAgentID) Then
                Dim sSQL As String = ""
                If mDBDatabaseType = DatabaseType.MSSQL Then

                    ' Both branches use the same SQL text with an @id parameter, so the ID is
                    ' bound as a value instead of being concatenated into the statement.
                    sSQL = "Select id, uniqeid, hostname,ipaddress ,active,state, Description,timeadded, lastactive, macaddress from NetworkAgent where id = @id"

                    Try

                        Using conn As SqlClient.SqlConnection = New SqlClient.SqlConnection(mConnectionsString)
                            Dim ds As DataSet = New DataSet
                            conn.Open()
                            Using adapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
                                adapter.SelectCommand = New SqlClient.SqlCommand(sSQL, conn)
                                adapter.SelectCommand.Parameters.AddWithValue("@id", NetworkAgentID)
                                adapter.SelectCommand.ExecuteNonQuery()
                                adapter.Fill(ds)

                                ' These nested checks handle an empty result. With no table or no
                                ' rows, execution falls through to Return Nothing after the Using
                                ' blocks.
                                If Not IsNothing(ds) Then
                                    If ds.Tables.Count > 0 Then
                                        If ds.Tables(0).Rows.Count > 0 Then

                                            For Each dr As DataRow In ds.Tables(0).Rows
                                                Dim device As New PelbeVel.NetworkAgentLocalDevice
                                                ' Columns are read by position, so the SELECT list
                                                ' order is binding: 0 id, 1 uniqeid, 2 hostname, 3
                                                ' ipaddress, 5 state, 6 Description, 7 timeadded, 8
                                                ' lastactive, 9 macaddress. Inserting or reordering
                                                ' a selected column means updating every index
                                                ' below, in both branches.
                                                device.NetworkAgentID = dr.Item(0)
                                                device.UniqeID = dr.Item(1)
                                                device.HostName = dr.Item(2)
                                                device.AgentIP = INET_NTOA(dr.Item(3))
                                                ' The state value is converted to String and then to
                                                ' the AgentState enum. A String-to-enum CType in VB
                                                ' parses a number, so a non-numeric state value
                                                ' throws and is reported through LogDBError.
                                                device.State = CType(CType(dr.Item(5), String), PelbeVel.AgentState)

                                                device.Description = dr.Item(6)
                                                ' Nullable columns are checked with IsDBNull before
                                                ' conversion. A missing timeadded or lastactive
                                                ' becomes Date.MinValue, and a missing macaddress
                                                ' becomes an empty string.
                                                If Not IsDBNull(dr.Item(7)) Then
                                                    device.LoginTime = UTCtoDateTime(dr.Item(7))
                                                Else
                                                    device.LoginTime = Date.MinValue
                                                End If
                                                If Not IsDBNull(dr.Item(8)) Then
                                                    device.LastAccess = UTCtoDateTime(dr.Item(8))
                                                Else
                                                    device.LastAccess = Date.MinValue
                                                End If
                                                If Not IsDBNull(dr.Item(9)) Then
                                                    device.MacAddress = dr.Item(9)
                                                Else
                                                    device.MacAddress = ""
                                                End If

                                                ' Returns from inside the loop, so only the first
                                                ' row is ever used, even if several rows share the
                                                ' id.
                                                Return device
                                            Next
                                        End If
                                    End If
                                End If

                            End Using

                        End Using
                        ' Reached when the query succeeded but produced no rows.
                        Return Nothing
                    Catch ex As Exception
                        RaiseEvent LogDBError("getNetworkAgentByID ", ex.ToString & " sqlString " & sSQL)
                        Return Nothing
                    End Try
                End If

                ' This is a separate If rather than an ElseIf. It still works because the SQL
                ' Server branch always returns, so the two branches never both run.
                If mDBDatabaseType = DatabaseType.MYSQL Then

                    sSQL = "Select id, uniqeid, hostname,ipaddress ,active,state, Description,timeadded, lastactive, macaddress from NetworkAgent where id = @id"

                    Try
                        Dim ds As DataSet = New DataSet

                        Using conn As MySqlClient.MySqlConnection = New MySqlClient.MySqlConnection(mConnectionsString)
                            conn.Open()
                            Using adapter As MySqlClient.MySqlDataAdapter = New MySqlClient.MySqlDataAdapter
                                adapter.SelectCommand = New MySqlClient.MySqlCommand(sSQL, conn)
                                adapter.SelectCommand.Parameters.AddWithValue("@id", NetworkAgentID)
                                ' The MySQL branch fills the DataSet directly from the select
                                ' command. It then builds the agent with the same column mapping
                                ' as the SQL Server branch.
                                adapter.Fill(ds)

                                If Not IsNothing(ds) Then
                                    If ds.Tables.Count > 0 Then
                                        If ds.Tables(0).Rows.Count > 0 Then

                                            For Each dr As DataRow In ds.Tables(0).Rows
                                                Dim device As New PelbeVel.NetworkAgentLocalDevice
                                                device.NetworkAgentID = dr.Item(0)
                                                device.UniqeID = dr.Item(1)
                                                device.HostName = dr.Item(2)
                                                device.AgentIP = INET_NTOA(dr.Item(3))
                                                device.State = CType(CType(dr.Item(5), String), PelbeVel.AgentState)

                                                device.Description = dr.Item(6)
                                                If Not IsDBNull(dr.Item(7)) Then
                                                    device.LoginTime = UTCtoDateTime(dr.Item(7))
                                                Else
                                                    device.LoginTime = Date.MinValue
                                                End If
                                                If Not IsDBNull(dr.Item(8)) Then
                                                    device.LastAccess = UTCtoDateTime(dr.Item(8))
                                                Else
                                                    device.LastAccess = Date.MinValue
                                                End If
                                                If Not IsDBNull(dr.Item(9)) Then
                                                    device.MacAddress = dr.Item(9)
                                                Else
                                                    device.MacAddress = ""
                                                End If

                                                ' The first MySQL row ends the method here, exactly
                                                ' as in the SQL Server branch.
                                                Return device
                                            Next
                                        End If
                                    End If
                                End If

                            End Using

                        End Using
                        Return Nothing
                    Catch ex As Exception
                        RaiseEvent LogDBError("getNetworkAgentByID ", ex.ToString & " sqlString " & sSQL)
                        Return Nothing
                    End Try
                End If


            End If
            ' Reached for a null or empty ID, or when mDBDatabaseType matches neither supported
            ' type.
            Return Nothing
        Catch ex As Exception
            ' Failures outside the per-database blocks are swallowed and return Nothing, and no
            ' event is raised for them.
            Return Nothing
        End Try
    End Function


End Class
