' Reads the newest memory and interface-traffic samples and counts events by severity, and
' inserts, updates and deletes rows in vmInfrastructureConfiguration, against either SQL Server or
' MySQL. Each public method picks one of two parallel branches by database type, opens its own
' connection from mConnectionsString, runs one statement and disposes everything through nested
' Using blocks. Read methods fill a DataSet and copy the first row into a PelbeVel object, while
' write methods bind text fields as parameters and splice in only integers computed locally.
' Failures never propagate: they raise LogDBError, sometimes only when DebugDBClass is True, and
' return Nothing, 0 or False.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient

Imports logging.modULID
Imports logging.DBFunctionReply
Imports logging.data

Imports MySql.Data.MySqlClient

Partial Public Class LogDB
    Implements mdInterface.LogDbClass

    ''' <summary>
    ''' Returns the newest memperf row for the device as a PelbeVel.MemoryData, or Nothing when
    ''' there is no row, the query fails, or the database type is neither MSSQL nor MYSQL.
    ''' </summary>
    Public Function getLatestMemoryData(device As String) As PelbeVel.MemoryData
        Dim SQLString As String

        ' Stays Nothing unless a row is found, so an empty result reaches the caller as Nothing
        ' rather than as an object with zeroed fields.
        Dim myDBData As PelbeVel.MemoryData = Nothing

        Dim DBData As DataSet = New DataSet


        Try
            ' The read methods choose their branch by mDBDatabaseType, while the delete and update
            ' methods choose by SelectedDatabaseType.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' TOP 1 with ORDER BY timecollected DESC keeps only the newest sample. NOLOCK
                ' reads without waiting for row locks, so an uncommitted row can be returned. The
                ' column order here fixes the indexes read below: 0 is timecollected, 2 is used
                ' and 3 is free.
                SQLString = "SELECT top 1 timecollected, device, used, free FROM memperf with (NOLOCK) where device = " & INET_ATON(device) & " order by timecollected desc"


                Try
                    ' The nested Using blocks dispose the adapter, the command and the connection
                    ' even when Fill throws or a Return leaves early.
                    Using thisConnection As New SqlConnection(mConnectionsString)
                        thisConnection.Open()

                        ' Create a DataAdapter based on the DB Query
                        Using cmdSql As New SqlCommand(SQLString, thisConnection)
                            ' Create a DataAdapter based on the DB Query
                            Using sqlDa As New SqlDataAdapter
                                sqlDa.SelectCommand = cmdSql
                                ' Fill adds a result table even when no row matches, which is why
                                ' Tables(0) can be read without a check.
                                sqlDa.Fill(DBData)


                                ' With zero rows the method skips object creation and returns the
                                ' Nothing set above.
                                If DBData.Tables(0).Rows.Count > 0 Then

                                    ' Load the entry
                                    Dim DBRow As DataRow = DBData.Tables(0).Rows(0)

                                    myDBData = New PelbeVel.MemoryData

                                    ' A NULL column becomes 0, so a caller cannot tell a NULL
                                    ' value from a stored zero.
                                    If Not IsDBNull(DBRow.Item(2)) Then
                                        myDBData.usedmemory = CDbl(DBRow.Item(2))
                                    Else
                                        myDBData.usedmemory = 0
                                    End If

                                    If Not IsDBNull(DBRow.Item(3)) Then
                                        myDBData.freememory = CDbl(DBRow.Item(3))
                                    Else
                                        myDBData.freememory = 0
                                    End If

                                    ' timecollected is converted with CLng but not NULL-checked; a
                                    ' NULL here throws, which the catch below turns into a Nothing
                                    ' result.
                                    myDBData.LastCheck = CLng(DBRow.Item(0))

                                End If

                            End Using

                        End Using


                    End Using

                    Return myDBData

                Catch ex As Exception
                    ' Logs the full exception text together with the SQL string that was run,
                    ' which makes the failing statement visible in the log.
                    RaiseEvent LogDBError("getLatestMemoryData : reading data failed ", ex.ToString & " SQLString " & SQLString)
                    Return Nothing
                End Try

            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then

                ' The MySQL form uses LIMIT 1 where SQL Server uses TOP 1, and it has no lock
                ' hint. The column order and indexes match the SQL Server query.
                SQLString = "SELECT timecollected, device, used, free FROM memperf where device = " & INET_ATON(device) & " order by timecollected desc LIMIT 1"


                Try
                    Using thisConnection As New MySqlConnection(mConnectionsString)
                        thisConnection.Open()

                        ' Create a DataAdapter based on the DB Query
                        Using cmdSql As New MySqlCommand(SQLString, thisConnection)
                            ' Create a DataAdapter based on the DB Query
                            Using sqlDa As New MySqlDataAdapter
                                sqlDa.SelectCommand = cmdSql
                                sqlDa.Fill(DBData)

                                If DBData.Tables(0).Rows.Count > 0 Then

                                    ' Load the entry
                                    Dim DBRow As DataRow = DBData.Tables(0).Rows(0)

                                    myDBData = New PelbeVel.MemoryData

                                    If Not IsDBNull(DBRow.Item(2)) Then
                                        myDBData.usedmemory = CDbl(DBRow.Item(2))
                                    Else
                                        myDBData.usedmemory = 0
                                    End If

                                    If Not IsDBNull(DBRow.Item(3)) Then
                                        myDBData.freememory = CDbl(DBRow.Item(3))
                                    Else
                                        myDBData.freememory = 0
                                    End If

                                    ' Here the value is assigned without CLng, so the conversion
                                    ' depends on the type of LastCheck.
                                    myDBData.LastCheck = DBRow.Item(0)

                                End If

                            End Using
                        End Using
                    End Using

                    Return myDBData

                Catch ex As Exception
                    ' Only the exception message is logged. The returned myDBData is Nothing
                    ' unless the exception came after the object was created, in which case the
                    ' partly filled object is returned.
                    RaiseEvent LogDBError("getLatestMemoryData", ex.Message)
                    Return myDBData
                End Try

            End If

            ' Reached only when the database type is neither MSSQL nor MYSQL.
            Return Nothing

        Catch ex As Exception
            ' Catches exceptions raised outside the inner handlers, such as while building the SQL
            ' string from INET_ATON(device).
            RaiseEvent LogDBError("getLatestMemoryData", ex.ToString)
            Return Nothing
        Finally
            ' Finally runs after the Return value has already been chosen, so clearing these
            ' locals does not affect the object handed to the caller.
            DBData = Nothing
            myDBData = Nothing
            SQLString = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the newest snmpinterfacetraffic sample for one interface on the device as a
    ''' PelbeVel.NetworkInterfaceData, or Nothing when there is no row, the query fails, or the
    ''' database type is not handled.
    ''' </summary>
    Public Function getLatestNetworkInterfaceTraffic(device As String, InterfaceID As Long) As PelbeVel.NetworkInterfaceData
        Dim SQLString As String

        Dim myDBData As PelbeVel.NetworkInterfaceData = Nothing

        Dim DBData As DataSet = New DataSet


        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' InterfaceID is a Long, so concatenating it can only insert digits. For example,
                ' InterfaceID 3 gives "and interfaceid = 3". Columns 3 and 4 are ifinbps and
                ' ifoutbps, and columns 1 and 2 are selected but not read.
                SQLString = "SELECT top 1 timecollected, interfaceid, device, ifinbps, ifoutbps FROM snmpinterfacetraffic with (NOLOCK) where device = " & INET_ATON(device) & " and interfaceid = " & InterfaceID & " order by timecollected desc"


                Try
                    Using thisConnection As New SqlConnection(mConnectionsString)
                        thisConnection.Open()

                        ' Create a DataAdapter based on the DB Query
                        Using cmdSql As New SqlCommand(SQLString, thisConnection)
                            ' Create a DataAdapter based on the DB Query
                            Using sqlDa As New SqlDataAdapter
                                sqlDa.SelectCommand = cmdSql
                                sqlDa.Fill(DBData)


                                ' A second guard on top of the row count. Fill has already created
                                ' Tables(0) by this point.
                                If Not IsNothing(DBData.Tables(0)) Then
                                    If DBData.Tables(0).Rows.Count > 0 Then

                                        ' Load the entry
                                        Dim DBRow As DataRow = DBData.Tables(0).Rows(0)

                                        myDBData = New PelbeVel.NetworkInterfaceData

                                        ' NULL inbound or outbound rates are stored as 0, the same
                                        ' rule the memory reader uses.
                                        If Not IsDBNull(DBRow.Item(3)) Then
                                            myDBData.inbps = CDbl(DBRow.Item(3))
                                        Else
                                            myDBData.inbps = 0
                                        End If

                                        If Not IsDBNull(DBRow.Item(4)) Then
                                            myDBData.outbps = CDbl(DBRow.Item(4))
                                        Else
                                            myDBData.outbps = 0
                                        End If

                                        ' timecollected is not NULL-checked, so a NULL throws and
                                        ' the result becomes Nothing through the catch below.
                                        myDBData.LastCheck = CLng(DBRow.Item(0))

                                    End If
                                End If

                            End Using

                        End Using


                    End Using

                    Return myDBData

                Catch ex As Exception
                    RaiseEvent LogDBError("getLatestNetworkInterfaceTraffic : reading data failed ", ex.ToString & " SQLString " & SQLString)
                    ' SQL Server failures log the full exception and the SQL text, and then return
                    ' Nothing.
                    Return Nothing
                End Try

            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then

                ' The MySQL version filters on the same two columns and uses LIMIT 1 to keep the
                ' newest row.
                SQLString = "SELECT timecollected, interfaceid, device, ifinbps, ifoutbps FROM snmpinterfacetraffic where device = " & INET_ATON(device) & " and interfaceid = " & InterfaceID & " order by timecollected desc LIMIT 1"


                Try
                    Using thisConnection As New MySqlConnection(mConnectionsString)
                        thisConnection.Open()

                        ' Create a DataAdapter based on the DB Query
                        Using cmdSql As New MySqlCommand(SQLString, thisConnection)
                            ' Create a DataAdapter based on the DB Query
                            Using sqlDa As New MySqlDataAdapter
                                sqlDa.SelectCommand = cmdSql
                                sqlDa.Fill(DBData)

                                If Not IsNothing(DBData.Tables(0)) Then
                                    If DBData.Tables(0).Rows.Count > 0 Then

                                        ' Load the entry
                                        Dim DBRow As DataRow = DBData.Tables(0).Rows(0)

                                        myDBData = New PelbeVel.NetworkInterfaceData

                                        If Not IsDBNull(DBRow.Item(3)) Then
                                            myDBData.inbps = CDbl(DBRow.Item(3))
                                        Else
                                            myDBData.inbps = 0
                                        End If

                                        If Not IsDBNull(DBRow.Item(4)) Then
                                            myDBData.outbps = CDbl(DBRow.Item(4))
                                        Else
                                            myDBData.outbps = 0
                                        End If

                                        ' The value is assigned without CLng, as in the MySQL
                                        ' memory reader.
                                        myDBData.LastCheck = DBRow.Item(0)

                                    End If
                                End If

                            End Using
                        End Using
                    End Using

                    Return myDBData

                Catch ex As Exception
                    RaiseEvent LogDBError("getLatestNetworkInterfaceTraffic", ex.Message)
                    ' Returns whatever myDBData holds when the exception happened, which is
                    ' Nothing unless the object had already been created.
                    Return myDBData
                End Try

            Else

                ' Database types other than the two handled ones return Nothing without running a
                ' query.
                Return Nothing

            End If

            Return Nothing

        Catch ex As Exception
            RaiseEvent LogDBError("getLatestNetworkInterfaceTraffic", ex.ToString)
            Return Nothing
        Finally
            DBData = Nothing
            myDBData = Nothing
            SQLString = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the number of events rows for the device with the given severity whose timecollected
    ''' lies within TimeRange, and 0 when anything fails.
    ''' </summary>
    Public Function getEventSeverityCount(device As String, Severity As Integer, TimeRange As PelbeVel.ReportTime) As Long
        ' count number of events at given severity for the time range
        Dim SQLString As String

        Dim DBData As DataSet = New DataSet


        ' Starts at 0 and is returned on every failure path, so a failed query and a real count of
        ' zero look the same to the caller.
        Dim eventcount As Long = 0
        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' BETWEEN includes both ends. With TimeFrom 100 and TimeTo 200, rows stamped
                ' exactly 100 or 200 are counted. The time bounds and Severity are concatenated as
                ' numbers, while the device is bound as @device and converted on the server by
                ' dbo.inet_aton.
                SQLString = "select COUNT(severity) from events with (NOLOCK) where timecollected between " & TimeRange.TimeFrom & " and " & TimeRange.TimeTo & " and device = dbo.inet_aton(@device) and severity = " & Severity

                Try
                    Using thisConnection As New SqlConnection(mConnectionsString)
                        thisConnection.Open()

                        ' Create a DataAdapter based on the DB Query
                        Using cmdSql As New SqlCommand(SQLString, thisConnection)
                            ' A Nothing device is sent as an empty string, because a null value
                            ' would leave the parameter without a usable value.
                            cmdSql.Parameters.AddWithValue("@device", If(device, String.Empty))
                            ' Create a DataAdapter based on the DB Query
                            Using sqlDa As New SqlDataAdapter
                                sqlDa.SelectCommand = cmdSql
                                ' The command timeout comes from _SqlCommandTimeout, and only this
                                ' SQL Server branch sets it.
                                sqlDa.SelectCommand.CommandTimeout = _SqlCommandTimeout
                                ' A COUNT query with no GROUP BY returns exactly one row, so
                                ' Rows(0) exists and holds 0 when nothing matches.
                                sqlDa.Fill(DBData)

                                If Not IsNothing(DBData.Tables(0).Rows.Count) Then

                                    ' Load the entry
                                    Dim DBRow As DataRow = DBData.Tables(0).Rows(0)

                                    If Not IsDBNull(DBRow) Then
                                        ' Column 0 is the COUNT result, assigned to the Long
                                        ' through implicit conversion.
                                        eventcount = DBRow.Item(0)
                                    Else
                                        eventcount = 0
                                    End If

                                End If

                            End Using

                        End Using

                    End Using

                    Return eventcount

                Catch ex As Exception
                    ' Logs the full exception with the SQL text. The count returned is still 0.
                    RaiseEvent LogDBError("getEventSeverityCount : reading data failed ", ex.ToString & " SQLString " & SQLString)
                    Return eventcount
                End Try

            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then

                SQLString = "SELECT timecollected, device, used, free FROM memperf where device = " & INET_ATON(device) & " order by timecollected desc limit 1"


                Try
                    Using thisConnection As New MySqlConnection(mConnectionsString)
                        thisConnection.Open()

                        ' Create a DataAdapter based on the DB Query
                        Using cmdSql As New MySqlCommand(SQLString, thisConnection)
                            ' Create a DataAdapter based on the DB Query
                            Using sqlDa As New MySqlDataAdapter
                                sqlDa.SelectCommand = cmdSql
                                sqlDa.Fill(DBData)

                                If Not IsNothing(DBData.Tables(0).Rows.Count) Then

                                    ' Load the entry
                                    Dim DBRow As DataRow = DBData.Tables(0).Rows(0)

                                End If

                            End Using

                        End Using

                    End Using

                    Return eventcount

                Catch ex As Exception
                    RaiseEvent LogDBError("getEventSeverityCount", ex.Message)
                    Return eventcount
                End Try

            Else

                ' Other database types return 0 without running a query.
                Return eventcount

            End If

            Return eventcount

        Catch ex As Exception
            ' Unexpected errors outside the inner handlers are logged with the full exception
            ' text, and the count returned is 0.
            RaiseEvent LogDBError("getEventSeverityCount", ex.ToString)
            Return eventcount
        Finally
            DBData = Nothing
            SQLString = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Inserts one vmInfrastructureConfiguration row built from vmConfiguration. It returns True
    ''' once the INSERT runs without an exception, and False when the insert fails or the database
    ''' type is not handled.
    ''' </summary>
    Public Function vmAddInfrastructureConfiguration(vmConfiguration As PelbeVel.vmInfrastructureConfiguration) As Boolean
        Dim vmInfrastructureType As Integer
        Dim vmEnabled As Integer


        Try

            ' Maps the enum to the stored code: vmWareESXi is 1, vmWareVcenter 2, MicrosoftHyperV
            ' 3 and ProxmoxVE 4. For example, a vCenter entry with Enabled True produces "..., 2,
            ' @Description, 1)" in the VALUES list.
            Select Case vmConfiguration.vmInfrastructureType
                Case PelbeVel.vmInfrastructureType.vmWareESXi
                    vmInfrastructureType = 1
                Case PelbeVel.vmInfrastructureType.vmWareVcenter
                    vmInfrastructureType = 2
                Case PelbeVel.vmInfrastructureType.MicrosoftAzure
                Case PelbeVel.vmInfrastructureType.MicrosoftHyperV
                    vmInfrastructureType = 3
                Case PelbeVel.vmInfrastructureType.ProxmoxVE
                    vmInfrastructureType = 4
            End Select

            ' The Boolean is stored as 1 or 0 and spliced into the SQL as a digit.
            Select Case vmConfiguration.Enabled
                Case True
                    vmEnabled = 1
                Case False
                    vmEnabled = 0
            End Select

            ' If mDBDatabaseType is neither MSSQL nor MYSQL, neither branch runs and the function
            ' ends without a Return, which yields the Boolean default False.
            If mDBDatabaseType = DatabaseType.MSSQL Then

                ' Only the two locally computed integers are concatenated. All text fields go
                ' through parameters, so hostnames or descriptions containing quotes are stored
                ' unchanged.
                Dim sqlstring As String = "INSERT INTO vmInfrastructureConfiguration (vmInfrastructureID,Hostname,CredentialID,vmInfrastructureType,Description,Enabled) VALUES (@vmInfrastructureID,@Hostname,@CredentialID," & vmInfrastructureType & ",@Description," & vmEnabled & ")"

                Try
                    Using thisConnection As New SqlConnection(mConnectionsString)
                        thisConnection.Open()
                        Using cmsSQL As New SqlCommand
                            cmsSQL.Connection = thisConnection
                            cmsSQL.CommandText = sqlstring
                            ' Nothing values for the ID, hostname and description are stored as
                            ' empty strings. The credential ID is stored as the text form of
                            ' vmCredentialID.
                            cmsSQL.Parameters.AddWithValue("@vmInfrastructureID", If(vmConfiguration.vmInfrastructureID, String.Empty))
                            cmsSQL.Parameters.AddWithValue("@Hostname", If(vmConfiguration.Hostname, String.Empty))
                            cmsSQL.Parameters.AddWithValue("@CredentialID", vmConfiguration.vmCredentialID.ToString())
                            cmsSQL.Parameters.AddWithValue("@Description", If(vmConfiguration.Description, String.Empty))

                            ' The affected-row count is ignored, so success means only that no
                            ' exception was thrown, for example no key or constraint error.
                            cmsSQL.ExecuteNonQuery()

                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("AddvmInfrastructureConfiguration : Writing data failed ", ex.Message)
                    ' Insert errors are always logged with the message only, and the method
                    ' returns False.
                    Return False
                End Try

            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then

                ' The same statement is used for MySQL, whose provider also binds @-prefixed
                ' parameter names.
                Dim sqlstring As String = "INSERT INTO vmInfrastructureConfiguration (vmInfrastructureID,Hostname,CredentialID,vmInfrastructureType,Description,Enabled) VALUES (@vmInfrastructureID,@Hostname,@CredentialID," & vmInfrastructureType & ",@Description," & vmEnabled & ")"

                Try
                    Using thisConnection As New MySqlConnection(mConnectionsString)
                        thisConnection.Open()
                        Using cmsSQL As New MySqlCommand
                            cmsSQL.Connection = thisConnection
                            cmsSQL.CommandText = sqlstring
                            cmsSQL.Parameters.AddWithValue("@vmInfrastructureID", If(vmConfiguration.vmInfrastructureID, String.Empty))
                            cmsSQL.Parameters.AddWithValue("@Hostname", If(vmConfiguration.Hostname, String.Empty))
                            cmsSQL.Parameters.AddWithValue("@CredentialID", vmConfiguration.vmCredentialID.ToString())
                            cmsSQL.Parameters.AddWithValue("@Description", If(vmConfiguration.Description, String.Empty))
                            cmsSQL.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("AddvmInfrastructureConfiguration : Writing data failed ", ex.Message)
                    Return False
                End Try

            End If

        Catch ex As Exception
            ' Errors caught out here are reported only when DebugDBClass is True; otherwise the
            ' method returns False silently.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("CreateDevice ", ex.Message)
            End If
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the vmInfrastructureConfiguration rows whose vmInfrastructureID matches. It returns
    ''' False for a null or empty ID, on error, or for an unhandled database type.
    ''' </summary>
    Public Function vmDeleteInfrastructureConfiguration(vmInfrastructureID As String) As Boolean

        Try

            ' This method chooses its branch by SelectedDatabaseType, not by the mDBDatabaseType
            ' used in the read and insert methods.
            If SelectedDatabaseType = DatabaseType.MSSQL Then

                Dim sqlstring As String = "Delete from vmInfrastructureConfiguration where vmInfrastructureID = @vmInfrastructureID"

                Try
                    Using thisConnection As New SqlConnection(mConnectionsString)
                        thisConnection.Open()

                        ' The ID is checked only after the connection has been opened. A null or
                        ' empty ID returns False without running any statement, and the Using
                        ' block still closes the connection.
                        If String.IsNullOrEmpty(vmInfrastructureID) = False Then
                            ' Create a DataAdapter based on the DB Query
                            Using cmdSql As New SqlCommand(sqlstring, thisConnection)
                                ' The ID is bound as a parameter, so the delete matches it as
                                ' literal text.
                                cmdSql.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                                ' Create a DataAdapter based on the DB Query
                                cmdSql.ExecuteNonQuery()
                            End Using
                        Else
                            Return False
                        End If


                    End Using

                    ' Returns True even when no row matched, because the affected-row count from
                    ' ExecuteNonQuery is not checked.
                    Return True

                Catch ex As Exception
                    ' SQL Server delete failures are always logged, with the message only.
                    RaiseEvent LogDBError("DeletevmInfrastructureConfiguration : reading data failed ", ex.Message)
                    Return False
                End Try

            ElseIf SelectedDatabaseType = DatabaseType.MYSQL Then

                Dim sqlstring As String = "Delete from vmInfrastructureConfiguration where vmInfrastructureID = @vmInfrastructureID"

                Try
                    Using thisConnection As New MySqlConnection(mConnectionsString)
                        thisConnection.Open()

                        ' Create a DataAdapter based on the DB Query
                        If String.IsNullOrEmpty(vmInfrastructureID) = False Then
                            Using cmdSql As New MySqlCommand(sqlstring, thisConnection)
                                cmdSql.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                                cmdSql.ExecuteNonQuery()
                            End Using
                        Else
                            Return False
                        End If


                    End Using

                    Return True

                Catch ex As Exception
                    ' MySQL delete failures are logged only when DebugDBClass is True.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("DeletevmInfrastructureConfiguration", ex.Message)
                    End If
                    Return False
                End Try

            End If

            ' Reached only for database types other than the two handled ones.
            Return False

        Catch ex As Exception
            ' Unexpected errors here return False without raising LogDBError.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Rewrites the hostname, credential, type code, description and enabled flag of the row
    ''' matching vmConfiguration.vmInfrastructureID. The ID itself is not changed.
    ''' </summary>
    Public Function vmUpdateInfrastructureConfiguration(vmConfiguration As PelbeVel.vmInfrastructureConfiguration) As Boolean
        Dim vmInfrastructureType As Integer
        Dim vmEnabled As Integer

        Try

            ' Uses the same type codes as the insert, 1 to 4. A type without a Case here leaves
            ' the code at 0.
            Select Case vmConfiguration.vmInfrastructureType
                Case PelbeVel.vmInfrastructureType.vmWareESXi
                    vmInfrastructureType = 1
                Case PelbeVel.vmInfrastructureType.vmWareVcenter
                    vmInfrastructureType = 2
                Case PelbeVel.vmInfrastructureType.MicrosoftHyperV
                    vmInfrastructureType = 3
                Case PelbeVel.vmInfrastructureType.ProxmoxVE
                    vmInfrastructureType = 4
            End Select

            ' Enabled True is stored as 1 and False as 0, the same encoding the insert uses.
            If vmConfiguration.Enabled = True Then
                vmEnabled = 1
            Else
                vmEnabled = 0
            End If


            If SelectedDatabaseType = DatabaseType.MSSQL Then

                ' The ROWLOCK hint asks SQL Server to lock individual rows rather than pages or
                ' the table. As in the insert, only the two integers are concatenated.
                Dim sqlstring As String = "update vmInfrastructureConfiguration with (ROWLOCK) set hostname = @Hostname, CredentialID = @CredentialID, vmInfrastructureType = " & vmInfrastructureType & ", Description = @Description, Enabled = " & vmEnabled & " where vmInfrastructureID = @vmInfrastructureID"

                Try
                    Using thisConnection As New SqlConnection(mConnectionsString)
                        thisConnection.Open()

                        ' Create a DataAdapter based on the DB Query
                        If String.IsNullOrEmpty(vmConfiguration.vmInfrastructureID) = False Then
                            ' Runs only for a non-empty ID. Otherwise the Else branch returns
                            ' False before any statement is sent.
                            Using cmdSql As New SqlCommand(sqlstring, thisConnection)
                                cmdSql.Parameters.AddWithValue("@Hostname", If(vmConfiguration.Hostname, String.Empty))
                                ' Here a Nothing credential ID becomes an empty string, where the
                                ' insert calls ToString on it instead.
                                cmdSql.Parameters.AddWithValue("@CredentialID", If(vmConfiguration.vmCredentialID, String.Empty))
                                cmdSql.Parameters.AddWithValue("@Description", If(vmConfiguration.Description, String.Empty))
                                cmdSql.Parameters.AddWithValue("@vmInfrastructureID", vmConfiguration.vmInfrastructureID)
                                ' Create a DataAdapter based on the DB Query
                                cmdSql.ExecuteNonQuery()
                            End Using
                        Else
                            Return False
                        End If


                    End Using

                    ' True means the statement ran without error; an ID that matches no row still
                    ' returns True.
                    Return True

                Catch ex As Exception
                    ' SQL Server update failures are always logged with the full exception text.
                    RaiseEvent LogDBError("vmUpdateInfrastructureConfiguration : Writing data failed ", ex.ToString)
                    Return False
                End Try

            ElseIf SelectedDatabaseType = DatabaseType.MYSQL Then

                ' The MySQL statement is identical except that it has no lock hint.
                Dim sqlstring As String = "update vmInfrastructureConfiguration set hostname = @Hostname, CredentialID = @CredentialID, vmInfrastructureType = " & vmInfrastructureType & ", Description = @Description, Enabled = " & vmEnabled & " where vmInfrastructureID = @vmInfrastructureID"

                Try
                    Using thisConnection As New MySqlConnection(mConnectionsString)
                        thisConnection.Open()

                        ' Create a DataAdapter based on the DB Query
                        If String.IsNullOrEmpty(vmConfiguration.vmInfrastructureID) = False Then
                            Using cmdSql As New MySqlCommand(sqlstring, thisConnection)
                                cmdSql.Parameters.AddWithValue("@Hostname", If(vmConfiguration.Hostname, String.Empty))
                                cmdSql.Parameters.AddWithValue("@CredentialID", If(vmConfiguration.vmCredentialID, String.Empty))
                                cmdSql.Parameters.AddWithValue("@Description", If(vmConfiguration.Description, String.Empty))
                                cmdSql.Parameters.AddWithValue("@vmInfrastructureID", vmConfiguration.vmInfrastructureID)
                                cmdSql.ExecuteNonQuery()
                            End Using
                        Else
                            Return False
                        End If


                    End Using

                    Return True

                Catch ex As Exception
                    If DebugDBClass = True Then
                        ' MySQL update failures are logged, with the SQL text, only when
                        ' DebugDBClass is True.
                        RaiseEvent LogDBError("vmUpdateInfrastructureConfiguration", ex.ToString & " sqlString " & sqlstring)
                    End If
                    Return False
                End Try

            Else
                ' Unhandled database types return False without touching the database.
                Return False
            End If

            Return False

        Catch ex As Exception
            ' Unexpected errors outside the inner handlers return False without being logged.
            Return False
        End Try

    End Function


End Class
