' Reads log-file records and reads and writes monitor lists in a logging database, choosing the
' SQL Server or MySQL client for every query from mDBDatabaseType and connecting with
' mConnectionsString. Each method opens its own connection inside Using blocks, runs one
' statement, and maps the rows into DataSetData, MonitorListInfo, MonitorListItem or plain string
' lists. A monitor list is a monitorgroups row, and its members are monitorlist rows keyed by
' monitorgroupid, so an id from CreateMonitorList or GetAllMonitorLists is the id that
' GetAllMonitorsFromList and GetAllDevicesFromList expect. Errors are reported through the
' LogDBError event instead of being thrown, and what a failed call returns differs from method to
' method. Both fields must be set before any call, since a database type that is neither MSSQL nor
' MYSQL skips every query.
Imports System.Data.SqlClient
Imports PelbeVel
Imports MySql.Data
Imports MySql.Data.MySqlClient


Partial Public Class LogDB
    Implements mdInterface.LogDbClass


#Region "*****************   LogFiles   *********************"
    ''' <summary>
    ''' Returns one device's log-file rows with their Unix-second timestamps converted to dates and
    ''' the columns renamed for display. On success the DataSet is wrapped in a DataSetData with
    ''' Status True. A SQL Server failure returns Nothing, while a MySQL failure returns the wrapper
    ''' with Status never set to True. An unsupported database type also returns Nothing.
    ''' </summary>
    Public Function getLogfilesByDevice(Device As Long) As DataSetData
        Dim strSQLComand As String

        Dim myDS As New DataSet
        Dim tmpDSdata As New DataSetData

        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' DATEADD adds the stored second count to the 1970 base date. A timecreated of
                ' 86400 therefore shows as 1970-01-02 00:00. The device number is written straight
                ' into the text, so Device 42 gives "where device = 42".
                strSQLComand = "select id, DATEADD([second], timecreated, '1/1/1970') AS 'Time Created', DATEADD([second], timearchivestart, '1/1/1970') AS 'Time Archive Start', DATEADD([second], timearchivestop, '1/1/1970') AS 'Time Archive Stop', filename as 'Filename', md5 as 'MD5 Checksum', archived as 'Archived', archivestatus as 'Archive Status' from logfiles where device = " & Device & " order by 'Time Created' desc, id desc, filename desc"
                Try
                    ' The nested Using blocks close and dispose the connection, command and
                    ' adapter on both the success path and the exception path, so no connection is
                    ' left open when the catch runs.
                    Using sqlConnection1 As New SqlClient.SqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using cmd As New SqlClient.SqlCommand(strSQLComand, sqlConnection1)
                            Using DB As New SqlClient.SqlDataAdapter
                                DB.SelectCommand = cmd
                                ' Fill adds the result as Tables(0), which the next line reads. A
                                ' query that matches no rows still produces that table with zero
                                ' rows.
                                DB.Fill(myDS)
                                If Not IsNothing(myDS.Tables(0).Rows.Count) Then
                                    tmpDSdata.Data = myDS
                                    tmpDSdata.Status = True
                                    tmpDSdata.StatusText = "Data Retrieved"
                                End If
                            End Using
                        End Using
                    End Using
                    ' The return value is taken before the Finally block runs, so clearing
                    ' tmpDSdata and myDS there does not affect the object the caller receives.
                    Return tmpDSdata
                Catch ex As Exception
                    ' The SQL Server branch always raises the error event, whereas the MySQL
                    ' branch below raises it only when DebugDBClass is set.
                    RaiseEvent LogDBError("getLogfilesByDevice : reading data failed ", ex.Message)
                    Return Nothing
                Finally
                    tmpDSdata = Nothing
                    myDS = Nothing
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                ' from_unixtime converts the same Unix seconds on the MySQL side. It renders them
                ' in the session time zone, so its output can differ from the DATEADD form by the
                ' zone offset. This branch sorts only by id and then filename.
                strSQLComand = "select id, from_unixtime(timecreated) AS 'Time Created', from_unixtime(timearchivestart) AS 'Time Archive Start', from_unixtime(timearchivestop) AS 'Time Archive Stop', filename as 'Filename', md5 as 'MD5 Checksum', archived as 'Archived', archivestatus as 'Archive Status' from logfiles where device = " & Device & " order by id desc, filename desc"
                Try
                    Using sqlConnection1 As New MySqlClient.MySqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using cmd As New MySqlClient.MySqlCommand(strSQLComand, sqlConnection1)
                            Using DB As New MySqlClient.MySqlDataAdapter
                                DB.SelectCommand = cmd
                                DB.Fill(myDS)
                                If Not IsNothing(myDS.Tables(0).Rows.Count) Then
                                    tmpDSdata.Data = myDS
                                    tmpDSdata.Status = True
                                    tmpDSdata.StatusText = "Data Retrieved"
                                End If
                            End Using
                        End Using
                    End Using
                    Return tmpDSdata
                Catch ex As Exception
                    If DebugDBClass Then
                        RaiseEvent LogDBError("getLogfilesByDevice", ex.Message)
                    End If
                    ' The caller still receives a DataSetData object here, so it must check Status
                    ' rather than test for Nothing to detect a MySQL failure.
                    Return tmpDSdata
                Finally
                    tmpDSdata = Nothing
                    myDS = Nothing
                End Try
            End If
            ' This line is reached only when the database type is neither MSSQL nor MYSQL, because
            ' both branches return from their own Try blocks.
            Return Nothing
        Catch ex As Exception
            ' The outer handler catches failures that happen outside the inner Try blocks. It
            ' reports them only in debug mode and returns Nothing.
            If DebugDBClass Then
                RaiseEvent LogDBError("getLogfilesByDevice", ex.Message)
            End If
            Return Nothing
        Finally
            strSQLComand = Nothing
        End Try
    End Function


#End Region


#Region "MonitorLists"
    ''' <summary>
    ''' Returns the ID and description of one list. If no row has this ID, the caller gets an info
    ''' object with default values. An unsupported database type returns Nothing.
    ''' </summary>
    Public Function GetMonitorListInfo(ByVal MonitorListID As Integer) As MonitorListInfo
        Dim strSQLComand As String = ""
        Dim myDS As New DataSet
        Dim tmpListInfo As New MonitorListInfo
        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The list id is concatenated as text, so an id of 7 gives "where id = 7". The id
                ' column is the key, so at most one row is read.
                strSQLComand = "select id, description from monitorgroups where id = " & CStr(MonitorListID)
                Try
                    Using sqlConnection1 As New SqlClient.SqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using cmd As New SqlClient.SqlCommand(strSQLComand, sqlConnection1)
                            Using DB As New SqlClient.SqlDataAdapter
                                DB.SelectCommand = cmd
                                DB.Fill(myDS)
                                ' Only the first row is used. With zero rows, the info object
                                ' keeps whatever values it had when it was constructed.
                                If myDS.Tables(0).Rows.Count > 0 Then
                                    Dim tmpDR As DataRow = myDS.Tables(0).Rows(0)
                                    ' The column values are assigned through implicit conversion.
                                    ' A NULL description would throw here and lead to the catch,
                                    ' which returns the object with only the ID set.
                                    tmpListInfo.ID = tmpDR.Item(0)
                                    tmpListInfo.Description = tmpDR.Item(1)
                                End If
                            End Using
                        End Using
                    End Using
                    Return tmpListInfo
                Catch ex As Exception
                    ' A failed read still returns the info object rather than Nothing, so callers
                    ' cannot tell a database error from a missing row by the return value alone.
                    RaiseEvent LogDBError("GetMonitorListInfo : reading data failed ", ex.ToString)
                    Return tmpListInfo
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                strSQLComand = "select id, description from monitorgroups where id = " & CStr(MonitorListID)
                Try
                    Using sqlConnection1 As New MySqlClient.MySqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using cmd As New MySqlClient.MySqlCommand(strSQLComand, sqlConnection1)
                            Using DB As New MySqlClient.MySqlDataAdapter
                                DB.SelectCommand = cmd
                                DB.Fill(myDS)
                                If myDS.Tables(0).Rows.Count > 0 Then
                                    Dim tmpDR As DataRow = myDS.Tables(0).Rows(0)
                                    tmpListInfo.ID = tmpDR.Item(0)
                                    tmpListInfo.Description = tmpDR.Item(1)
                                End If
                            End Using
                        End Using
                    End Using
                    Return tmpListInfo
                Catch ex As Exception
                    RaiseEvent LogDBError("GetMonitorListInfo", ex.Message)
                    Return tmpListInfo
                End Try
            End If
            ' Only an unsupported database type returns Nothing, because both branches return the
            ' info object from their own Try blocks.
            Return Nothing
        Catch ex As Exception
            RaiseEvent LogDBError("GetMonitorListInfo", ex.Message)
            Return Nothing
        Finally
            strSQLComand = Nothing
            ' The DataSet is disposed in every path, including the early returns above, because
            ' Finally runs after each Return has captured its value.
            myDS.Dispose()
            myDS = Nothing
            tmpListInfo = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every monitor list as an id and description pair, in the order the database gives
    ''' them, because the query has no ORDER BY clause. On failure, the list returned holds whatever
    ''' rows were converted before the error, which is an empty list if Fill itself failed. An
    ''' unsupported database type returns Nothing.
    ''' </summary>
    Public Function GetAllMonitorLists() As Collections.Generic.List(Of MonitorListInfo)
        Dim strSQLComand As String = ""
        Dim myDS As New DataSet
        Dim tmpListInfo As New Collections.Generic.List(Of MonitorListInfo)
        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' No filter is applied, so every monitorgroups row is returned.
                strSQLComand = "select id, description from monitorgroups"
                Try
                    Using sqlConnection1 As New SqlClient.SqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using cmd As New SqlClient.SqlCommand(strSQLComand, sqlConnection1)
                            Using DB As New SqlClient.SqlDataAdapter
                                DB.SelectCommand = cmd
                                DB.Fill(myDS)
                                If Not IsNothing(myDS.Tables(0).Rows.Count) Then
                                    ' A new MonitorListInfo is created for each row so that every
                                    ' entry in the list is a separate object. A NULL description
                                    ' throws, and the catch below then returns the rows added so
                                    ' far.
                                    For Each tmpDR As DataRow In myDS.Tables(0).Rows
                                        Dim tmpML As New MonitorListInfo
                                        tmpML.ID = tmpDR.Item(0)
                                        tmpML.Description = tmpDR.Item(1)
                                        tmpListInfo.Add(tmpML)
                                    Next

                                End If
                            End Using
                        End Using
                    End Using
                    Return tmpListInfo
                Catch ex As Exception
                    ' A partial list is returned here. For example, if the third row fails to
                    ' convert, the caller receives the first two entries and no other sign of the
                    ' failure apart from the event.
                    RaiseEvent LogDBError("GetAllMonitorLists : reading data failed ", ex.ToString)
                    Return tmpListInfo
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                strSQLComand = "select id, description from monitorgroups"
                Try
                    Using sqlConnection1 As New MySqlClient.MySqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using cmd As New MySqlClient.MySqlCommand(strSQLComand, sqlConnection1)
                            Using DB As New MySqlClient.MySqlDataAdapter
                                DB.SelectCommand = cmd
                                DB.Fill(myDS)
                                If Not IsNothing(myDS.Tables(0).Rows.Count) Then
                                    For Each tmpDR As DataRow In myDS.Tables(0).Rows
                                        Dim tmpML As New MonitorListInfo
                                        tmpML.ID = tmpDR.Item(0)
                                        tmpML.Description = tmpDR.Item(1)
                                        tmpListInfo.Add(tmpML)
                                    Next

                                End If
                            End Using
                        End Using
                    End Using
                    Return tmpListInfo
                Catch ex As Exception
                    RaiseEvent LogDBError("GetAllMonitorLists", ex.Message)
                    Return tmpListInfo
                End Try
            End If
            Return Nothing
        Catch ex As Exception
            RaiseEvent LogDBError("GetAllMonitorLists", ex.Message)
            Return Nothing
        Finally
            strSQLComand = Nothing
            ' Clearing the local after the Return has captured its value leaves the caller's list
            ' untouched.
            tmpListInfo = Nothing
            myDS = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts a monitor list with the given description and returns the new id. It returns 0 when
    ''' the insert or the id lookup fails, and also returns 0 for an unsupported database type,
    ''' because the function then ends without a Return and yields the Integer default.
    ''' </summary>
    Public Function CreateMonitorList(Description As String) As Integer
        Dim strSQLComand As String = ""
        Try
            ' This text is built before the type check but is used only by the SQL Server branch,
            ' because SCOPE_IDENTITY is T-SQL. It runs as one batch, so the SELECT reads the
            ' identity created by the INSERT in the same scope.
            strSQLComand = "INSERT INTO MONITORGROUPS (description) VALUES (@description); SELECT ID from monitorgroups where (ID = SCOPE_IDENTITY())"
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using Sqlconnection1 As New SqlClient.SqlConnection(mConnectionsString)
                        Sqlconnection1.Open()
                        Using cmd As New SqlClient.SqlCommand
                            cmd.Connection = Sqlconnection1
                            cmd.CommandText = strSQLComand
                            ' A Nothing description is stored as an empty string instead of
                            ' failing the parameter binding. The value is passed as a parameter
                            ' rather than spliced into the SQL text.
                            cmd.Parameters.AddWithValue("@description", If(Description, ""))
                            ' ExecuteScalar returns the first column of the first row, which is
                            ' the new id. If no row comes back, it yields Nothing, and
                            ' CInt(Nothing) gives 0, the same value used for failure.
                            Return CInt(cmd.ExecuteScalar())
                        End Using
                    End Using
                Catch ex As Exception
                    RaiseEvent LogDBError("CreateMonitorList : Writing data failed ", ex.ToString() & "SQLString " & strSQLComand)
                    Return 0
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                ' The MySQL branch replaces the text with the INSERT alone and reads the id from
                ' the command afterwards instead of from a second statement.
                strSQLComand = "INSERT INTO MONITORGROUPS (description) VALUES (@description)"
                Try
                    Using Sqlconnection1 As New MySqlClient.MySqlConnection(mConnectionsString)
                        Sqlconnection1.Open()
                        Using cmd As New MySqlClient.MySqlCommand
                            cmd.Connection = Sqlconnection1
                            cmd.CommandText = strSQLComand
                            cmd.Parameters.AddWithValue("@description", If(Description, ""))
                            cmd.ExecuteNonQuery()
                            ' LastInsertedId is a Long. An id above the Integer range makes CInt
                            ' throw, and the catch then returns 0 even though the row was
                            ' inserted.
                            Return CInt(cmd.LastInsertedId)
                        End Using
                    End Using
                Catch ex As Exception
                    RaiseEvent LogDBError("CreateMonitorList : Writing data failed ", ex.Message)
                    Return 0

                End Try
            End If
        Catch ex As Exception
            ' This handler covers failures outside the inner Try blocks and keeps the 0-on-failure
            ' result.
            RaiseEvent LogDBError("CreateMonitorList ", ex.ToString)
            Return 0
        Finally
            strSQLComand = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Rewrites the description of the list whose id matches MonitorList.ID. True means the UPDATE
    ''' ran without error, not that a row matched, so an id with no row still returns True. A
    ''' Nothing argument throws when the text is built and ends in the outer catch, which returns
    ''' False. An unsupported database type falls through to the Boolean default, False.
    ''' </summary>
    Public Function UpdateMonitorListInfo(MonitorList As MonitorListInfo) As Boolean
        Dim strSQLComand As String = ""
        Try
            ' The id is concatenated while the description is bound as a parameter, so only the
            ' description is passed separately from the SQL text.
            strSQLComand = "update MONITORGROUPS set description = @description where id = " & MonitorList.ID
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using Sqlconnection1 As New SqlClient.SqlConnection(mConnectionsString)
                        Sqlconnection1.Open()
                        Using cmd As New SqlClient.SqlCommand
                            cmd.Connection = Sqlconnection1
                            cmd.CommandText = strSQLComand
                            cmd.Parameters.AddWithValue("@description", If(MonitorList.Description, ""))
                            cmd.ExecuteNonQuery()
                        End Using
                        ' This Return is inside the connection's Using block, so the connection is
                        ' disposed after the result is set and before the caller resumes.
                        Return True
                    End Using
                Catch ex As Exception
                    ' On SQL Server, the error text includes the full exception and the statement,
                    ' while the MySQL branch passes only the exception message.
                    RaiseEvent LogDBError("UpdateMonitorListInfo : Writing data failed ", ex.ToString() & "SQLString " & strSQLComand)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                strSQLComand = "update MONITORGROUPS set description = @description where id = " & MonitorList.ID
                Try
                    Using Sqlconnection1 As New MySqlClient.MySqlConnection(mConnectionsString)
                        Sqlconnection1.Open()
                        Using cmd As New MySqlClient.MySqlCommand
                            cmd.Connection = Sqlconnection1
                            cmd.CommandText = strSQLComand
                            cmd.Parameters.AddWithValue("@description", If(MonitorList.Description, ""))
                            cmd.ExecuteNonQuery()
                        End Using
                        Return True
                    End Using
                Catch ex As Exception
                    RaiseEvent LogDBError("UpdateMonitorListInfo : Writing data failed ", ex.Message)
                    Return False

                End Try
            End If
        Catch ex As Exception
            RaiseEvent LogDBError("UpdateMonitorListInfo ", ex.ToString)
            Return False
        Finally
            strSQLComand = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the members of one monitor list as MonitorListItem objects, with a NULL description
    ''' turned into an empty string. Any failure, including a NULL in the first three columns,
    ''' returns Nothing rather than a partial list. An unsupported database type also returns
    ''' Nothing.
    ''' </summary>
    Public Function GetAllMonitorsFromList(ListID As Integer) As Collections.Generic.List(Of MonitorListItem)
        Dim tmpListofMonitors As New Collections.Generic.List(Of MonitorListItem)
        Dim strSQLComand As String
        Dim myDS As New DataSet
        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The columns are read by position below, so their order in this SELECT must stay
                ' monitorid, monitortype, device, description.
                strSQLComand = "select monitorid,monitortype,device,description from monitorlist where monitorgroupid = " & ListID
                Try
                    Using sqlConnection1 As New SqlClient.SqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using cmd As New SqlClient.SqlCommand(strSQLComand, sqlConnection1)
                            Using DB As New SqlClient.SqlDataAdapter
                                DB.SelectCommand = cmd
                                DB.Fill(myDS)
                                If Not IsNothing(myDS.Tables(0).Rows.Count) Then
                                    For Each tmprow As DataRow In myDS.Tables(0).Rows
                                        Dim tmpMonitor As New MonitorListItem
                                        tmpMonitor.MonitorID = tmprow.Item(0)
                                        tmpMonitor.MonitorType = tmprow.Item(1)
                                        tmpMonitor.Device = tmprow.Item(2)
                                        ' Only the description is checked for DBNull. The other
                                        ' three columns are assigned directly, so a NULL in any of
                                        ' them throws and the whole call returns Nothing.
                                        If Not IsDBNull(tmprow.Item(3)) Then
                                            tmpMonitor.MonitorDescription = tmprow.Item(3)
                                        Else
                                            tmpMonitor.MonitorDescription = ""
                                        End If
                                        tmpListofMonitors.Add(tmpMonitor)
                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                    Return tmpListofMonitors
                Catch ex As Exception
                    RaiseEvent LogDBError("GetAllMonitorsFromList : reading data failed ", ex.ToString)
                    ' Unlike GetAllMonitorLists, this method discards the rows gathered so far and
                    ' returns Nothing on failure.
                    Return Nothing
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                strSQLComand = "select monitorid,monitortype,device,description from monitorlist where monitorgroupid = " & ListID
                Try
                    Using sqlConnection1 As New MySqlClient.MySqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using cmd As New MySqlClient.MySqlCommand(strSQLComand, sqlConnection1)
                            Using DB As New MySqlClient.MySqlDataAdapter
                                DB.SelectCommand = cmd
                                DB.Fill(myDS)
                                If Not IsNothing(myDS.Tables(0).Rows.Count) Then
                                    For Each tmprow As DataRow In myDS.Tables(0).Rows
                                        Dim tmpMonitor As New MonitorListItem
                                        tmpMonitor.MonitorID = tmprow.Item(0)
                                        tmpMonitor.MonitorType = tmprow.Item(1)
                                        tmpMonitor.Device = tmprow.Item(2)
                                        If Not IsDBNull(tmprow.Item(3)) Then
                                            tmpMonitor.MonitorDescription = tmprow.Item(3)
                                        Else
                                            tmpMonitor.MonitorDescription = ""
                                        End If
                                        tmpListofMonitors.Add(tmpMonitor)
                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                    Return tmpListofMonitors
                Catch ex As Exception
                    RaiseEvent LogDBError("GetAllMonitorsFromList", ex.Message)
                    Return Nothing
                End Try

            End If
            Return Nothing
        Catch ex As Exception
            RaiseEvent LogDBError("GetAllMonitorsFromList", ex.Message)
            Return Nothing
        Finally
            myDS = Nothing
            strSQLComand = Nothing
            ' Clearing the local list here does not affect a list already returned, because its
            ' reference was taken before the Finally block ran.
            tmpListofMonitors = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns each distinct device named in one list's members as a string. Duplicate devices
    ''' across several monitors collapse to one entry, so a list with three monitors on two devices
    ''' yields two strings. Failures and an unsupported database type return Nothing.
    ''' </summary>
    Public Function GetAllDevicesFromList(ListID As Integer) As Collections.Generic.List(Of String)
        Dim TmpListofDevices As New Collections.Generic.List(Of String)
        Dim strSQLComand As String
        Dim myDS As New DataSet
        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' DISTINCT removes repeated devices on the server, so the loop below never has to
                ' check for duplicates.
                strSQLComand = "select distinct(device) from monitorlist where monitorgroupid = " & ListID
                Try
                    Using sqlConnection1 As New SqlClient.SqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using cmd As New SqlClient.SqlCommand(strSQLComand, sqlConnection1)
                            Using DB As New SqlClient.SqlDataAdapter
                                DB.SelectCommand = cmd
                                DB.Fill(myDS)
                                If Not IsNothing(myDS.Tables(0).Rows.Count) Then
                                    For Each tmprow As DataRow In myDS.Tables(0).Rows
                                        ' ToString turns each device value into text, and a NULL
                                        ' device becomes an empty string instead of throwing.
                                        TmpListofDevices.Add(tmprow.Item(0).ToString)
                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                    Return TmpListofDevices
                Catch ex As Exception
                    RaiseEvent LogDBError("GetAllDevicesFromList : reading data failed ", ex.ToString)
                    ' A read failure returns Nothing, which callers must tell apart from an empty
                    ' list, meaning a list with no members.
                    Return Nothing
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                strSQLComand = "select distinct(device) from monitorlist where monitorgroupid = " & ListID
                Try
                    Using sqlConnection1 As New MySqlClient.MySqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using cmd As New MySqlClient.MySqlCommand(strSQLComand, sqlConnection1)
                            Using DB As New MySqlClient.MySqlDataAdapter
                                DB.SelectCommand = cmd
                                DB.Fill(myDS)
                                If Not IsNothing(myDS.Tables(0).Rows.Count) Then
                                    For Each tmprow As DataRow In myDS.Tables(0).Rows
                                        TmpListofDevices.Add(tmprow.Item(0).ToString)
                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                    Return TmpListofDevices
                Catch ex As Exception
                    RaiseEvent LogDBError("GetAllDevicesFromList", ex.Message)
                    Return Nothing
                End Try

            End If
            Return Nothing
        Catch ex As Exception
            RaiseEvent LogDBError("GetAllDevicesFromList", ex.Message)
            Return Nothing
        Finally
            myDS = Nothing
            strSQLComand = Nothing
            ' The list reference has already been captured by the Return, so setting the local to
            ' Nothing here leaves the caller's result intact.
            TmpListofDevices = Nothing
        End Try

    End Function
#End Region

End Class
