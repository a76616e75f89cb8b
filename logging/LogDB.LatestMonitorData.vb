' Reads the newest performance sample for a monitor or device, and checks whether a user name
' exists, from a logging database that may be SQL Server or MySQL. Every function tests
' mDBDatabaseType, runs a query in that database's dialect over a new connection built from
' mConnectionsString, fills a DataSet and copies the first row into a result object. Using blocks
' dispose each connection, command and adapter before the function returns, so no connection
' outlives a call. Errors are not thrown to the caller: they raise LogDBError, and the function
' returns a fallback such as False or Nothing.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.Common
Imports System.Data.SqlClient
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports PelbeVel
Imports mdInterface

Partial Public Class LogDB
    Implements LogDbClass


    ''' <summary>
    ''' Answers whether a users row carries the given name, and returns False on any error after
    ''' raising LogDBError. The Integer literals 1 and 0 returned below convert to True and False.
    ''' When mDBDatabaseType is neither MSSQL nor MYSQL, no branch runs and the function ends
    ''' without a Return, so it yields the Boolean default False.
    ''' </summary>
    Public Function UsrMgmt_checkUserNameExist(ByVal UserID As String) As Boolean

        Dim sSQL As String = ""
        Dim oDS As Data.DataSet = New Data.DataSet
        Try

            ' Every path through this branch returns, either from the row checks or from the
            ' Catch, so the MYSQL test below is reached only when the type is not MSSQL.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                sSQL = "select username from users where username = @username"
                Try
                    Using sqlConnection1 As SqlClient.SqlConnection = New System.Data.SqlClient.SqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using RetentionCommand As SqlClient.SqlDataAdapter = New System.Data.SqlClient.SqlDataAdapter()
                            RetentionCommand.SelectCommand = New SqlClient.SqlCommand(sSQL, sqlConnection1)
                            RetentionCommand.SelectCommand.Parameters.AddWithValue("@username", If(UserID, ""))
                            RetentionCommand.SelectCommand.ExecuteNonQuery()
                            Using ClearHistoricalDataCMD As SqlClient.SqlCommand = New SqlClient.SqlCommand(sSQL, sqlConnection1)
                                ' A Nothing UserID is sent as an empty string, so the lookup then
                                ' searches for a blank user name rather than passing a null
                                ' parameter value.
                                ClearHistoricalDataCMD.Parameters.AddWithValue("@username", If(UserID, ""))
                                Using myDA As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
                                    myDA.SelectCommand = ClearHistoricalDataCMD
                                    myDA.Fill(oDS)
                                    ' On SQL Server the answer is True only when exactly one
                                    ' row comes back and its first column equals UserID when
                                    ' compared again in VB, ignoring letter case and trailing
                                    ' spaces. Two matching rows give False.
                                    If oDS.Tables.Count = 1 Then
                                        If oDS.Tables(0).Rows.Count = 1 Then
                                            ' A NULL username in the single row makes CStr throw,
                                            ' which lands in the Catch and gives False. As an
                                            ' example, a stored "Admin   " and an argument "admin"
                                            ' compare equal here after TrimEnd with
                                            ' OrdinalIgnoreCase.
                                            If String.Compare(CStr(oDS.Tables(0).Rows(0)(0)).TrimEnd(), If(UserID, "").TrimEnd(), StringComparison.OrdinalIgnoreCase) = 0 Then
                                                Return 1
                                            Else
                                                Return 0
                                            End If
                                        Else
                                            Return 0
                                        End If
                                    Else
                                        Return 0
                                    End If
                                End Using
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' Any error while opening, querying or reading on SQL Server is logged with
                    ' the full exception text and reported as False, the same value a missing name
                    ' produces.
                    RaiseEvent LogDBError("UsrMgmt_checkUserNameExist ", ex.ToString)
                    Return 0
                End Try
            End If


            If mDBDatabaseType = DatabaseType.MYSQL Then

                ' This is the same parameterised query as on SQL Server, but the match is decided
                ' only by the database's own comparison, with no second check in VB.
                sSQL = "select username from users where username = @username"


                Dim MyDs3 As New Data.DataSet
                Try
                    Using MySQLConnection As MySqlConnection = New MySqlConnection(mConnectionsString)
                        MySQLConnection.Open()
                        Using da As New MySqlClient.MySqlDataAdapter
                            da.SelectCommand = New MySqlClient.MySqlCommand(sSQL, MySQLConnection)
                            da.SelectCommand.Parameters.AddWithValue("@username", If(UserID, ""))
                            da.Fill(MyDs3)
                            If Not IsNothing(MyDs3) Then
                                If MyDs3.Tables.Count > 0 Then
                                    ' Any number of matching rows counts as a hit, so duplicate
                                    ' names give True on MySQL, while the SQL Server branch needs
                                    ' exactly one row. Whether letter case or trailing spaces
                                    ' matter depends on the column's collation.
                                    If MyDs3.Tables(0).Rows.Count > 0 Then

                                        Return 1
                                    Else
                                        Return 0
                                    End If
                                Else
                                    Return 0
                                End If


                            End If
                        End Using
                    End Using
                Catch ex As Exception
                    RaiseEvent LogDBError("UsrMgmt_checkUserNameExist ", ex.ToString)
                    Return 0
                End Try
            End If

        Catch ex As Exception
            RaiseEvent LogDBError("UsrMgmt_checkUserNameExist ", ex.ToString)
            ' Reached only for errors outside the two inner Try blocks. It logs them and reports
            ' False, just as those blocks do.
            Return 0
        Finally
            ' The Finally runs after the return value is fixed, so clearing oDS and sSQL here does
            ' not change what the caller receives.
            oDS = Nothing
            sSQL = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the newest ProcessPerf sample for MonitorID as a WMI_ProcessData. It returns Nothing
    ''' when no row exists, when the database type is unknown, or when the SQL Server query fails.
    ''' On a MySQL failure it returns whatever res holds: Nothing, or an object filled only up to
    ''' the column that threw.
    ''' </summary>
    Public Function getLatestProcessMonitorData(ByVal MonitorID As Integer) As WMI_ProcessData

        Dim sSql As String

        Dim res As WMI_ProcessData = Nothing

        Dim rcdset As New DataSet


        Try

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' MonitorID is an Integer, so the concatenated text can only be an optionally
                ' signed number. TOP 1 with ORDER BY timecollected DESC picks the newest row, and
                ' NOLOCK reads without shared locks, so rows not yet committed can be returned.
                sSql = "SELECT top 1 timecollected, device, id, CPUUsage, ProcessID, MemUsage, MemUsagePercent, PageFileUsage, PageFileUsagePercent, VirtualMemUsage, VirtualMemUsagePercent, ResponseTime, loss FROM ProcessPerf with (NOLOCK) where id = " & MonitorID & " order by timecollected desc"
                Try
                    Using MySQLConnection As New SqlConnection(mConnectionsString)
                        MySQLConnection.Open()
                        Using MyCommand As New SqlCommand(sSql, MySQLConnection)
                            Using MyDA As New SqlClient.SqlDataAdapter
                                MyDA.SelectCommand = MyCommand
                                MyDA.Fill(rcdset)
                                ' Fill creates a table from the result's schema even when no rows
                                ' come back, so Tables(0) exists and an empty result simply leaves
                                ' res as Nothing.
                                If rcdset.Tables(0).Rows.Count > 0 Then
                                    Dim rcdData As DataRow = rcdset.Tables(0).Rows(0)

                                    res = New WMI_ProcessData
                                    ' Columns are read by their position in the SELECT list: 0 is
                                    ' timecollected, 3 CPUUsage, 4 ProcessID, 5 to 10 the memory,
                                    ' page file and virtual memory figures, and 12 loss.
                                    ' Reordering or inserting a column in the query shifts these
                                    ' indexes. No DBNull check is made here, so a NULL reaches the
                                    ' assignment as DBNull.Value.
                                    res.CPUPercent = rcdData(3)
                                    res.ProcessID = rcdData(4)
                                    res.timelast = rcdData(0)
                                    res.MemUsage = rcdData(5)
                                    res.MemUsagePercent = rcdData(6)
                                    res.PageFileUsage = rcdData(7)
                                    res.PageFileUsagePercent = rcdData(8)
                                    res.VirtualMemUsage = rcdData(9)
                                    res.VirtualMemUsagePercent = rcdData(10)
                                    res.Loss = rcdData(12)
                                End If
                            End Using
                        End Using
                    End Using
                    ' Returning from inside the SQL Server branch means the MYSQL test below never
                    ' runs for SQL Server.
                    Return res

                Catch ex As Exception
                    ' The SQL Server failure log carries the full exception text and the query
                    ' string. The MySQL branch below logs only ex.Message.
                    RaiseEvent LogDBError("getLatestProcessMonitorData : reading data failed ", ex.ToString & " SQLString " & sSql)
                    Return Nothing
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then

                ' This is the MySQL form of the query above: LIMIT 1 replaces TOP 1, and there is
                ' no table hint.
                sSql = "SELECT timecollected, device, id, CPUUsage, ProcessID, MemUsage, MemUsagePercent, PageFileUsage, PageFileUsagePercent, VirtualMemUsage, VirtualMemUsagePercent, ResponseTime, loss FROM ProcessPerf where id = " & MonitorID & " order by timecollected desc limit 1"
                Try
                    Using MySQLConnection As New MySqlConnection(mConnectionsString)
                        MySQLConnection.Open()
                        Using MyCommand As New MySqlClient.MySqlCommand(sSql, MySQLConnection)
                            Using MyDA As New MySqlClient.MySqlDataAdapter
                                MyDA.SelectCommand = MyCommand
                                MyDA.Fill(rcdset)
                                If rcdset.Tables(0).Rows.Count > 0 Then
                                    Dim rcdData As DataRow = rcdset.Tables(0).Rows(0)

                                    res = New WMI_ProcessData
                                    res.CPUPercent = rcdData(3)
                                    res.ProcessID = rcdData(4)
                                    res.timelast = rcdData(0)
                                    res.MemUsage = rcdData(5)
                                    res.MemUsagePercent = rcdData(6)
                                    res.PageFileUsage = rcdData(7)
                                    res.PageFileUsagePercent = rcdData(8)
                                    res.VirtualMemUsage = rcdData(9)
                                    res.VirtualMemUsagePercent = rcdData(10)
                                    res.Loss = rcdData(12)
                                End If
                            End Using
                        End Using
                    End Using
                    Return res

                Catch ex As Exception
                    RaiseEvent LogDBError("getLatestProcessMonitorData", ex.Message)
                    ' Returning res rather than Nothing hands back a partly filled object when a
                    ' column assignment threw after res was created, or Nothing when the failure
                    ' came earlier.
                    Return res

                Finally
                    ' This runs before the outer Finally, which clears rcdset again. Neither
                    ' clearing affects the value already being returned.
                    rcdset = Nothing
                End Try
            End If
            ' Reached only when mDBDatabaseType is neither MSSQL nor MYSQL.
            Return Nothing

        Catch ex As Exception
            RaiseEvent LogDBError("getLatestProcessMonitorData", ex.ToString)
            Return Nothing

        Finally
            rcdset = Nothing
            sSql = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Returns the newest cpuperf sample for a device as CPUData, with avgval taken from the value
    ''' column and LastCheck from timecollected. The device string is not matched as text:
    ''' INET_ATON(device) is evaluated and its result is concatenated into the WHERE clause as the
    ''' key. Results and error handling follow getLatestProcessMonitorData, giving Nothing on SQL
    ''' Server errors and res as it stood on MySQL errors.
    ''' </summary>
    Public Function getLatestCPUData(ByVal device As String) As CPUData

        Dim sSql As String = ""

        Dim res As CPUData = Nothing

        Dim rcdset As New DataSet


        Try

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Only two columns are selected, so indexes 0 and 1 below are timecollected and
                ' value.
                sSql = "SELECT top 1 timecollected, value FROM cpuperf with (NOLOCK) where device = " & INET_ATON(device) & " order by timecollected desc"
                Try
                    Using MySQLConnection As New SqlConnection(mConnectionsString)
                        MySQLConnection.Open()
                        Using MyCommand As New SqlCommand(sSql, MySQLConnection)
                            Using MyDA As New SqlClient.SqlDataAdapter
                                MyDA.SelectCommand = MyCommand
                                MyDA.Fill(rcdset)
                                If rcdset.Tables(0).Rows.Count > 0 Then
                                    Dim rcdData As DataRow = rcdset.Tables(0).Rows(0)

                                    res = New CPUData
                                    ' A NULL value becomes 0; for example, a newest row with value
                                    ' NULL yields avgval 0, the same as a real reading of zero.
                                    ' timecollected gets no such check.
                                    If Not IsDBNull(rcdData(1)) Then
                                        res.avgval = rcdData(1)
                                    Else
                                        res.avgval = 0
                                    End If
                                    res.LastCheck = rcdData(0)

                                End If
                            End Using
                        End Using
                    End Using
                    Return res

                Catch ex As Exception
                    ' Log entries from this method are labelled getLatestMonitorData here and in
                    ' the MySQL Catch, and getLatestProcessMonitorData in the outer Catch.
                    RaiseEvent LogDBError("getLatestMonitorData : reading data failed ", ex.ToString & " SQLString " & sSql)
                    Return Nothing
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' This is the MySQL form of the same query, using LIMIT 1 instead of TOP 1 and no
                ' NOLOCK hint.
                sSql = "SELECT timecollected, value FROM cpuperf where device = " & INET_ATON(device) & " order by timecollected desc limit 1"
                Try
                    Using MySQLConnection As New MySqlConnection(mConnectionsString)
                        MySQLConnection.Open()
                        Using MyCommand As New MySqlClient.MySqlCommand(sSql, MySQLConnection)
                            Using MyDA As New MySqlClient.MySqlDataAdapter
                                MyDA.SelectCommand = MyCommand
                                MyDA.Fill(rcdset)
                                If rcdset.Tables(0).Rows.Count > 0 Then
                                    Dim rcdData As DataRow = rcdset.Tables(0).Rows(0)

                                    res = New CPUData
                                    If Not IsDBNull(rcdData(1)) Then
                                        res.avgval = rcdData(1)
                                    Else
                                        res.avgval = 0
                                    End If
                                    res.LastCheck = rcdData(0)

                                End If
                            End Using
                        End Using
                    End Using
                    Return res

                Catch ex As Exception
                    RaiseEvent LogDBError("getLatestMonitorData", ex.Message)
                    ' As in the process reader, a failure after res was created returns the object
                    ' with only the fields set so far.
                    Return res
                End Try
            End If
            ' Reached only when the database type matches neither branch.
            Return Nothing

        Catch ex As Exception
            RaiseEvent LogDBError("getLatestProcessMonitorData", ex.ToString)
            Return Nothing

        Finally
            rcdset = Nothing
            sSql = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Returns the newest snmpdata row for MonitorID as MonitorData. avgval, minval, maxval and
    ''' valuestr get defaults when NULL, while loss, response and timecollected are copied as read.
    ''' On SQL Server any failure gives Nothing; on MySQL the Catch returns res, which can be
    ''' Nothing or partly filled.
    ''' </summary>
    Public Function getLatestMonitorData(ByVal MonitorID As Integer) As MonitorData

        Dim sSql As String = ""

        Dim res As MonitorData = Nothing

        Dim rcdset As New DataSet


        Try

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' This query uses ROWLOCK instead of NOLOCK, so it reads under the connection's
                ' normal isolation level and asks for row-level locks.
                sSql = "SELECT top 1 timecollected, id, avgval, minval, maxval, valuestr, loss, response FROM snmpdata with (ROWLOCK) where id = " & MonitorID & " order by timecollected desc"
                Try
                    Using MySQLConnection As New SqlConnection(mConnectionsString)
                        MySQLConnection.Open()
                        Using MyCommand As New SqlCommand(sSql, MySQLConnection)
                            Using MyDA As New SqlClient.SqlDataAdapter
                                ' CommandTimeout is in seconds, so this query may run for up to
                                ' ten minutes before SqlClient aborts it. The other queries here,
                                ' and the MySQL branch, keep the provider default.
                                MyCommand.CommandTimeout = 600
                                MyDA.SelectCommand = MyCommand
                                MyDA.Fill(rcdset)
                                If rcdset.Tables(0).Rows.Count > 0 Then
                                    Dim rcdData As DataRow = rcdset.Tables(0).Rows(0)

                                    res = New MonitorData
                                    res.ID = rcdData(1)
                                    If Not IsDBNull(rcdData(2)) Then
                                        res.avgval = rcdData(2)
                                    Else
                                        res.avgval = 0
                                    End If
                                    If Not IsDBNull(rcdData(3)) Then
                                        res.minval = rcdData(3)
                                    Else
                                        res.minval = 0
                                    End If
                                    If Not IsDBNull(rcdData(4)) Then
                                        ' CDbl converts maxval explicitly, whatever its database
                                        ' type, while avgval and minval rely on the assignment's
                                        ' implicit conversion.
                                        res.maxval = CDbl(rcdData(4))
                                    Else
                                        res.maxval = 0
                                    End If
                                    If Not IsDBNull(rcdData(5)) Then
                                        res.strVal = rcdData(5)
                                    Else
                                        res.strVal = ""
                                    End If
                                    ' loss, response and timecollected get no DBNull check, so a
                                    ' NULL in any of them reaches the assignment as DBNull.Value.
                                    ' Any resulting error goes to the Catch, which on this branch
                                    ' returns Nothing.
                                    res.Loss = rcdData(6)
                                    res.response = rcdData(7)
                                    res.LastCheck = rcdData(0)
                                End If
                            End Using
                        End Using
                    End Using
                    Return res

                Catch ex As Exception
                    ' This logs the full exception and the query text, and the branch returns
                    ' Nothing even when res was already created, unlike the MySQL Catch.
                    RaiseEvent LogDBError("getLatestMonitorData : reading data failed ", ex.ToString & " SQLString " & sSql)
                    Return Nothing
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then

                sSql = "SELECT timecollected, id, avgval, minval, maxval, valuestr, loss, response FROM snmpdata where id = " & MonitorID & " order by timecollected desc limit 1"
                Try
                    Using MySQLConnection As New MySqlConnection(mConnectionsString)
                        MySQLConnection.Open()
                        Using MyCommand As New MySqlClient.MySqlCommand(sSql, MySQLConnection)
                            Using MyDA As New MySqlClient.MySqlDataAdapter
                                MyDA.SelectCommand = MyCommand
                                MyDA.Fill(rcdset)
                                If rcdset.Tables(0).Rows.Count > 0 Then
                                    Dim rcdData As DataRow = rcdset.Tables(0).Rows(0)

                                    res = New MonitorData
                                    res.ID = rcdData(1)
                                    ' NULL numeric columns become 0 and a NULL valuestr
                                    ' becomes an empty string. Any other column that cannot
                                    ' be converted throws into the Catch below, which
                                    ' returns res as far as it was filled.
                                    res.avgval = If(IsDBNull(rcdData(2)), 0, rcdData(2))
                                    res.minval = If(IsDBNull(rcdData(3)), 0, rcdData(3))
                                    res.maxval = CDbl(If(IsDBNull(rcdData(4)), 0, rcdData(4)))
                                    res.strVal = If(IsDBNull(rcdData(5)), "", rcdData(5))
                                    res.Loss = rcdData(6)
                                    res.response = rcdData(7)
                                    res.LastCheck = rcdData(0)
                                End If
                            End Using
                        End Using
                    End Using
                    Return res

                Catch ex As Exception
                    RaiseEvent LogDBError("getLatestMonitorData", ex.Message)
                    Return res
                End Try
            End If
            Return Nothing

        Catch ex As Exception
            RaiseEvent LogDBError("getLatestProcessMonitorData", ex.ToString)
            Return Nothing

        Finally
            rcdset = Nothing
            ' Return has already captured the result when the Finally runs, so setting res to
            ' Nothing here does not make the caller receive Nothing.
            res = Nothing
            sSql = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the newest storageperf row for MonitorID as StorageData. totalstorage, usedstorage
    ''' and freestorage default to 0 when NULL, while loss and timecollected are copied as read. No
    ''' relation among the three storage figures is checked; for example, a NULL usedstorage gives 0
    ''' even when totalstorage and freestorage are present. Error handling matches
    ''' getLatestMonitorData.
    ''' </summary>
    Public Function getLatestStorageData(ByVal MonitorID As Integer) As StorageData

        Dim sSql As String = ""

        Dim res As StorageData = Nothing

        Dim rcdset As New DataSet


        Try

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Columns by position are 0 timecollected, 1 id, 2 totalstorage, 3 usedstorage, 4
                ' freestorage and 5 loss. The indexes below depend on this order.
                sSql = "SELECT top 1 timecollected, id, totalstorage, usedstorage, freestorage, loss FROM storageperf with (NOLOCK) where id = " & MonitorID & " order by timecollected desc"
                Try
                    Using MySQLConnection As New SqlConnection(mConnectionsString)
                        MySQLConnection.Open()
                        Using MyCommand As New SqlCommand(sSql, MySQLConnection)
                            Using MyDA As New SqlClient.SqlDataAdapter
                                MyDA.SelectCommand = MyCommand
                                MyDA.Fill(rcdset)
                                If rcdset.Tables(0).Rows.Count > 0 Then
                                    Dim rcdData As DataRow = rcdset.Tables(0).Rows(0)

                                    res = New StorageData
                                    res.ID = rcdData(1)
                                    If Not IsDBNull(rcdData(2)) Then
                                        res.totalstorage = rcdData(2)
                                    Else
                                        res.totalstorage = 0
                                    End If
                                    If Not IsDBNull(rcdData(3)) Then
                                        res.usedstorage = rcdData(3)
                                    Else
                                        res.usedstorage = 0
                                    End If
                                    If Not IsDBNull(rcdData(4)) Then
                                        res.freestorage = rcdData(4)
                                    Else
                                        res.freestorage = 0
                                    End If

                                    ' loss and timecollected have no DBNull check, so a NULL there
                                    ' reaches the assignment as DBNull.Value rather than a
                                    ' default.
                                    res.Loss = rcdData(5)
                                    res.LastCheck = rcdData(0)
                                End If
                            End Using
                        End Using
                    End Using
                    Return res

                Catch ex As Exception
                    ' This logs the full exception and the query, and the branch returns Nothing
                    ' even when res was already created.
                    RaiseEvent LogDBError("getLatestStorageData : reading data failed ", ex.ToString & " SQLString " & sSql)
                    Return Nothing
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then

                ' This is the MySQL form of the query, with the newest row chosen by LIMIT 1.
                sSql = "SELECT timecollected, id, totalstorage, usedstorage, freestorage, loss FROM storageperf where id = " & MonitorID & " order by timecollected desc limit 1"
                Try
                    Using MySQLConnection As New MySqlConnection(mConnectionsString)
                        MySQLConnection.Open()
                        Using MyCommand As New MySqlClient.MySqlCommand(sSql, MySQLConnection)
                            Using MyDA As New MySqlClient.MySqlDataAdapter
                                MyDA.SelectCommand = MyCommand
                                MyDA.Fill(rcdset)
                                If rcdset.Tables(0).Rows.Count > 0 Then
                                    Dim rcdData As DataRow = rcdset.Tables(0).Rows(0)

                                    res = New StorageData
                                    res.ID = rcdData(1)
                                    If Not IsDBNull(rcdData(2)) Then
                                        res.totalstorage = rcdData(2)
                                    Else
                                        res.totalstorage = 0
                                    End If
                                    If Not IsDBNull(rcdData(3)) Then
                                        res.usedstorage = rcdData(3)
                                    Else
                                        res.usedstorage = 0
                                    End If
                                    If Not IsDBNull(rcdData(4)) Then
                                        res.freestorage = rcdData(4)
                                    Else
                                        res.freestorage = 0
                                    End If
                                    res.Loss = rcdData(5)
                                    res.LastCheck = rcdData(0)
                                End If
                            End Using
                        End Using
                    End Using
                    Return res

                Catch ex As Exception
                    RaiseEvent LogDBError("getLatestStorageData", ex.Message)
                    ' As in the other readers, a failure after res was created returns the partly
                    ' filled object rather than Nothing.
                    Return res
                End Try
            End If
            Return Nothing

        Catch ex As Exception
            RaiseEvent LogDBError("getLatestStorageData", ex.ToString)
            Return Nothing

        Finally
            rcdset = Nothing
            ' Clearing res after Return has captured it does not change the returned object.
            res = Nothing
            sSql = Nothing
        End Try
    End Function

End Class
