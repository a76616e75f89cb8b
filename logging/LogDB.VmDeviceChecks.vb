Imports System.Data
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient

Partial Public Class LogDB
    Implements mdInterface.LogDbClass

#Region "database structure"

#End Region


#Region "vm devices"

    ''' <summary>
    ''' Column ordinals in both branches must match their own select list, because every field is
    ''' read by position; the two lists differ, so an index valid for SQL Server can point at
    ''' another column under MySQL.
    ''' </summary>
    Public Function vmgetInfrastructureDevicesByVirtualInfrastructureID(ByVal vmInfrastructureID As String) As List(Of PelbeVel.vmInfrastructureDevice)
        ' sqlString is set inside whichever database branch runs, and Result is a single DataSet
        ' that both branches would fill; since the SQL Server block returns on every path once it
        ' runs, at most one Fill reaches Result per call.
        Dim sqlString As String
        Dim Result As New DataSet
        ' The list is created before any check so that the empty-input exit and both query
        ' branches hand back the same object; rows are appended in the order the DataSet yields
        ' them, and the query has no ORDER BY, so that order is whatever the server returns.
        Dim vmInfrastructureDevices As New List(Of PelbeVel.vmInfrastructureDevice)
        Try
            ' An empty or Nothing ID returns an empty list without touching the database, while a
            ' failed query returns Nothing, so callers must tell the two apart.
            If String.IsNullOrEmpty(vmInfrastructureID) = True Then
                ' An empty ID and an ID with no matching devices both come back as an empty list,
                ' so the caller cannot tell those two cases apart from the result.
                Return vmInfrastructureDevices
            End If
            ' The branch is chosen by mDBDatabaseType; if it matches neither MSSQL nor MYSQL, no
            ' connection is opened and control falls through to the final Return Nothing.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Every field is read by position, with DeviceID at ordinal 0 and Name at ordinal
                ' 17, so inserting or reordering a column here shifts every Item(n) below; a new
                ' column is safest appended after Name and read at ordinal 18.
                sqlString = "Select " &
                      "DeviceID, " &
                      "vmInfrastructureID, " &
                      "vmInstanceUUID, " &
                      "CredentialID, " &
                      "PowerState, " &
                      "GuestState, " &
                      "GuestToolsState, " &
                      "GuestToolsVersion, " &
                      "SnapshotState, " &
                      "RunningOS, " &
                      "ConfiguredOS, " &
                      "Hostname, " &
                      "IPAddresses, " &
                      "GuestHWVersion, " &
                      "MarkedForDelete, " &
                      "NumCPU, " &
                      "MemoryMB, " &
                      "Name " &
                      "from vmInfrastructureDevice " &
                      "where vmInfrastructureID = @vmInfrastructureID"
                ' Every exit from this inner Try is a Return, either the list, Nothing from the
                ' row check or Nothing from the Catch, so control never reaches the MySQL check
                ' when SQL Server is selected.
                Try
                    ' The nested Using blocks dispose the adapter, command and connection even
                    ' when a Return fires from inside the row loop.
                    Using cn As New SqlClient.SqlConnection(mConnectionsString)
                        ' The connection is opened before the adapter runs, so Fill finds it open
                        ' and leaves it open for the Using block to close; a failed Open lands in
                        ' the Catch below and the call returns Nothing.
                        cn.Open()
                        Using ctn As New SqlClient.SqlCommand(sqlString, cn)
                            ' The ID is bound as a parameter, so its text is never spliced into
                            ' the SQL; AddWithValue takes the parameter type from the .NET String
                            ' it is given.
                            ctn.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            Using da As New SqlClient.SqlDataAdapter
                                da.SelectCommand = ctn
                                ' Fill adds one table to Result for this single SELECT, which is
                                ' why only Tables(0) is read; a query that matches no rows still
                                ' leaves that table with zero rows, and the loop then adds
                                ' nothing.
                                da.Fill(Result)
                                ' Only a Nothing Rows collection takes the Else branch and returns
                                ' Nothing; an empty table passes this check and produces an empty
                                ' list.
                                If IsNothing(Result.Tables(0).Rows) = False Then
                                    For Each itm As DataRow In Result.Tables(0).Rows
                                        ' A fresh device object is created for each row, so any
                                        ' property this loop does not assign keeps the default
                                        ' that the new object already holds.
                                        Dim tmo As New PelbeVel.vmInfrastructureDevice
                                        ' The first four columns are read with ToString and no
                                        ' DBNull check; a NULL in any of them becomes an empty
                                        ' string, because DBNull's ToString returns String.Empty.
                                        tmo.DeviceID = itm.Item(0).ToString
                                        tmo.vmInfrastructureID = itm.Item(1).ToString
                                        tmo.vmInstanceUUID = itm.Item(2).ToString
                                        ' The table column CredentialID is stored in the object
                                        ' property DeviceCredentialID; the two names differ.
                                        tmo.DeviceCredentialID = itm.Item(3).ToString
                                        If IsDBNull(itm.Item(4)) = False Then
                                            tmo.PowerState = itm.Item(4).ToString
                                        Else
                                            tmo.PowerState = ""
                                        End If
                                        If IsDBNull(itm.Item(5)) = False Then
                                            tmo.GuestState = itm.Item(5).ToString
                                        Else
                                            tmo.GuestState = ""
                                        End If
                                        If IsDBNull(itm.Item(6)) = False Then
                                            ' CInt throws if the stored value cannot be converted
                                            ' to an Integer, and that exception leaves the loop,
                                            ' so the caller gets Nothing rather than the devices
                                            ' read so far.
                                            tmo.GuestToolsState = CInt(itm.Item(6))
                                        Else
                                            tmo.GuestToolsState = 0
                                        End If
                                        If IsDBNull(itm.Item(7)) = False Then
                                            tmo.GuestToolsVersion = CStr(itm.Item(7))
                                        Else
                                            tmo.GuestToolsVersion = ""
                                        End If
                                        If IsDBNull(itm.Item(8)) = False Then
                                            ' Only 0 and 1 set GuestSnapshots; NULL or any other
                                            ' value leaves whatever the freshly created device
                                            ' object already holds.
                                            Select Case CInt(itm.Item(8))
                                                Case 0
                                                    tmo.GuestSnapshots = False
                                                Case 1
                                                    tmo.GuestSnapshots = True
                                                ' A stored 2, for example, reaches this empty case
                                                ' and assigns nothing.
                                                Case Else
                                            End Select
                                        End If
                                        If IsDBNull(itm.Item(9)) = False Then
                                            tmo.RunningOS = CStr(itm.Item(9))
                                        Else
                                            tmo.RunningOS = ""
                                        End If
                                        If IsDBNull(itm.Item(10)) = False Then
                                            tmo.ConfiguredOS = CStr(itm.Item(10))
                                        Else
                                            tmo.ConfiguredOS = ""
                                        End If
                                        If IsDBNull(itm.Item(11)) = False Then
                                            tmo.Hostname = CStr(itm.Item(11))
                                        Else
                                            tmo.Hostname = ""
                                        End If
                                        If IsDBNull(itm.Item(12)) = False Then
                                            ' Split keeps each piece exactly as stored: "a,b"
                                            ' yields two entries, "a, b" keeps the leading space
                                            ' on the second, and a non-NULL empty string yields a
                                            ' list with one empty entry rather than an empty list.
                                            tmo.IPAddresses = Split(CStr(itm.Item(12)), ",").ToList
                                        Else
                                            tmo.IPAddresses = New List(Of String)
                                        End If
                                        If IsDBNull(itm.Item(13)) = False Then
                                            ' GuestHWVersion, NumCPU and MemoryMB all use 0 for
                                            ' NULL, so a stored 0 and a missing value read back
                                            ' the same.
                                            tmo.GuestHWVersion = CInt(itm.Item(13))
                                        Else
                                            tmo.GuestHWVersion = 0
                                        End If

                                        If IsDBNull(itm.Item(14)) = True Then
                                            tmo.MarkedForDelete = False
                                        Else
                                            ' Only 1 means marked; NULL, 0 and any other number
                                            ' all read as not marked.
                                            Select Case CInt(itm.Item(14))
                                                Case 0
                                                    tmo.MarkedForDelete = False
                                                Case 1
                                                    tmo.MarkedForDelete = True
                                                Case Else
                                                    tmo.MarkedForDelete = False
                                            End Select
                                        End If
                                        If IsDBNull(itm.Item(15)) = True Then
                                            tmo.NumCPU = 0
                                        Else
                                            ' NumCPU and MemoryMB pass through CInt, so a value
                                            ' above 2147483647 throws an OverflowException and the
                                            ' whole read returns Nothing from the Catch.
                                            tmo.NumCPU = CInt(itm.Item(15))
                                        End If
                                        If IsDBNull(itm.Item(16)) = True Then
                                            tmo.MemoryMB = 0
                                        Else
                                            tmo.MemoryMB = CInt(itm.Item(16))
                                        End If
                                        If IsDBNull(itm.Item(17)) = True Then
                                            tmo.Name = ""
                                        Else
                                            tmo.Name = CStr(itm.Item(17))
                                        End If
                                        ' The device is added only after all eighteen columns have
                                        ' been read, so a conversion failure partway through a row
                                        ' never adds that half-filled device to the list.
                                        vmInfrastructureDevices.Add(tmo)
                                    Next
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                    ' This is reached after the loop for any row count, including zero.
                    Return vmInfrastructureDevices
                Catch ex As Exception
                    ' SQL Server errors are always raised with the full exception text; the MySQL
                    ' branch raises only when DebugDBClass is set and sends just the message.
                    RaiseEvent LogDBError("vmgetInfrastructureDevicesByVirtualInfrastructureID : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    ' Dropping the DataSet here runs after the list has been built, so it does not
                    ' affect the returned list.
                    Result = Nothing
                End Try
            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' This list has fewer columns than the SQL Server query, so GuestState is ordinal
                ' 4 here but 5 there; PowerState, RunningOS, ConfiguredOS, Hostname and
                ' IPAddresses are not filled by this branch.
                sqlString = "Select " &
                        "DeviceID, " &
                        "vmInfrastructureID," &
                        "vmInstanceUUID ," &
                        "CredentialID, " &
                        "GuestState, " &
                        "GuestToolsState, " &
                        "GuestToolsVersion, " &
                        "SnapshotState, " &
                        "GuestHWVersion, " &
                        "MarkedForDelete, " &
                        "NumCPU, " &
                        "MemoryMB, " &
                        "Name " &
                        "from vmInfrastructureDevice " &
                        "where vmInfrastructureID = @vmInfrastructureID"
                ' This follows the same flow as the SQL Server block: open the connection, bind
                ' the ID, Fill Result, then map each row by position; the provider classes, the
                ' column list and the error handling differ.
                Try
                    ' The same mConnectionsString is passed to the MySQL provider, so when MYSQL
                    ' is selected it must be in the format that provider accepts.
                    Using cn As New MySqlConnection(mConnectionsString)
                        cn.Open()
                        Using ctn As New MySqlCommand(sqlString, cn)
                            ' The MySQL provider accepts the @-prefixed name, so the parameter
                            ' name and the WHERE clause match the SQL Server branch.
                            ctn.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            Using da As New MySqlDataAdapter
                                da.SelectCommand = ctn
                                da.Fill(Result)
                                If IsNothing(Result.Tables(0).Rows) = False Then
                                    For Each itm As DataRow In Result.Tables(0).Rows
                                        Dim tmo As New PelbeVel.vmInfrastructureDevice
                                        ' The first four ordinals match the SQL Server query, so
                                        ' these four lines read the same columns in both branches.
                                        tmo.DeviceID = itm.Item(0).ToString
                                        tmo.vmInfrastructureID = itm.Item(1).ToString
                                        tmo.vmInstanceUUID = itm.Item(2).ToString
                                        tmo.DeviceCredentialID = itm.Item(3).ToString
                                        ' A NULL in GuestToolsState or GuestToolsVersion falls
                                        ' back to 0 or an empty string.
                                        tmo.GuestState = itm.Item(4).ToString
                                        ' GuestToolsState is ordinal 5 here but 6 under SQL
                                        ' Server; the columns after it are shifted by one through
                                        ' SnapshotState and by five from GuestHWVersion onward, so
                                        ' indexes cannot be copied from one branch to the other.
                                        If IsDBNull(itm.Item(5)) = False Then
                                            tmo.GuestToolsState = CInt(itm.Item(5))
                                        Else
                                            tmo.GuestToolsState = 0
                                        End If
                                        If IsDBNull(itm.Item(6)) = False Then
                                            tmo.GuestToolsVersion = CStr(itm.Item(6))
                                        Else
                                            tmo.GuestToolsVersion = ""
                                        End If
                                        If IsDBNull(itm.Item(7)) = False Then
                                            ' This uses the same mapping as the SQL Server branch:
                                            ' 0 and 1 set GuestSnapshots, and any other number
                                            ' leaves the object's default in place.
                                            Select Case CInt(itm.Item(7))
                                                Case 0
                                                    tmo.GuestSnapshots = False
                                                Case 1
                                                    tmo.GuestSnapshots = True
                                                Case Else
                                            End Select
                                        End If
                                        ' Ordinal 8 here is GuestHWVersion, while ordinal 8 in the
                                        ' SQL Server branch is SnapshotState; the columns omitted
                                        ' from this query account for the gap.
                                        If IsDBNull(itm.Item(8)) = False Then
                                            tmo.GuestHWVersion = CInt(itm.Item(8))
                                        Else
                                            tmo.GuestHWVersion = 0
                                        End If
                                        If IsDBNull(itm.Item(9)) = True Then
                                            tmo.MarkedForDelete = False
                                        Else
                                            ' There is no explicit Case 0, but the result matches
                                            ' the SQL Server branch: only 1 marks the device, and
                                            ' 0 or any other number reads as not marked.
                                            Select Case CInt(itm.Item(9))
                                                Case 1
                                                    tmo.MarkedForDelete = True
                                                Case Else
                                                    tmo.MarkedForDelete = False
                                            End Select
                                        End If
                                        If IsDBNull(itm.Item(10)) = True Then
                                            tmo.NumCPU = 0
                                        Else
                                            tmo.NumCPU = CInt(itm.Item(10))
                                        End If
                                        If IsDBNull(itm.Item(11)) = True Then
                                            tmo.MemoryMB = 0
                                        Else
                                            tmo.MemoryMB = CInt(itm.Item(11))
                                        End If
                                        If IsDBNull(itm.Item(12)) = True Then
                                            tmo.Name = ""
                                        Else
                                            tmo.Name = CStr(itm.Item(12))
                                        End If
                                        vmInfrastructureDevices.Add(tmo)
                                    Next
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                    Return vmInfrastructureDevices
                Catch ex As Exception
                    If DebugDBClass Then RaiseEvent LogDBError("vmgetInfrastructureDevicesByVirtualInfrastructureID", ex.Message)
                    ' With DebugDBClass off, the Nothing return is the only sign of a failure in
                    ' this branch.
                    Return Nothing
                End Try
            End If
            ' Reached only when the database type is neither MSSQL nor MYSQL.
            Return Nothing
        Catch ex As Exception
            ' Failures outside the query blocks are swallowed without raising LogDBError.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Status only says the query ran. Existence is carried in StatusText as "TRUE" or "FALSE", so
    ''' callers must check both.
    ''' </summary>
    Public Function vmcheckIfExistInfrastructureDeviceByInstanceUUID(InstanceUUID As String) As PelbeVel.VMActionResult
        ' retData is filled by whichever branch runs and released in that branch's Finally after
        ' the result object has been decided.
        Dim sqlString As String
        Dim retData As New DataSet
        ' actresp is the single result object that every path fills and returns, except the path
        ' for an unknown database type.
        Dim actresp As New PelbeVel.VMActionResult
        Try
            ' Empty input sets Status to False with a text reason, which differs from the Status
            ' True with "FALSE" that a query returns when it runs and finds no row.
            If String.IsNullOrEmpty(InstanceUUID) = True Then
                actresp.Status = False
                actresp.StatusText = "Missing InstanceUUID"
                Return actresp
            End If
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Only the row count is used; the four selected columns are never read, so the
                ' answer depends only on how many rows match the InstanceUUID.
                sqlString = "Select DeviceID, vmInfrastructureID,vmInstanceUUID ,CredentialID from vmInfrastructureDevice where vmInstanceUUID = @InstanceUUID"
                Try
                    Using cn As New SqlConnection(mConnectionsString)
                        cn.Open()
                        Using ctn As New SqlCommand(sqlString, cn)
                            ctn.Parameters.AddWithValue("@InstanceUUID", InstanceUUID)
                            Using da As New SqlDataAdapter
                                da.SelectCommand = ctn
                                da.Fill(retData)
                                ' The Else here also reports "FALSE" with Status True, so a
                                ' Nothing Rows collection is treated as no match rather than as a
                                ' query failure.
                                If IsNothing(retData.Tables(0).Rows) = False Then
                                    ' One or more matching rows count as existing; only zero rows
                                    ' report "FALSE".
                                    If retData.Tables(0).Rows.Count >= 1 Then
                                        actresp.Status = True
                                        actresp.StatusText = "TRUE"
                                        Return actresp
                                    Else
                                        actresp.Status = True
                                        actresp.StatusText = "FALSE"
                                        Return actresp
                                    End If
                                Else
                                    actresp.Status = True
                                    actresp.StatusText = "FALSE"
                                    Return actresp
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' The error is always raised with the full exception text, as in the SQL
                    ' Server branch of the device list read.
                    RaiseEvent LogDBError("vmcheckIfExistInfrastructureDevicesByInstanceUUID : reading data failed ", ex.ToString)
                    actresp.Status = False
                    ' The full exception text, including the stack trace, goes into StatusText and
                    ' so reaches the caller.
                    actresp.StatusText = "Failed Database Query - vmcheckIfExistInfrastructureDeviceByInstanceUUID - " & ex.ToString
                    Return actresp
                Finally
                    retData = Nothing
                End Try
            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' The statement is identical to the SQL Server branch because it uses no
                ' provider-specific syntax.
                sqlString = "Select DeviceID, vmInfrastructureID,vmInstanceUUID ,CredentialID from vmInfrastructureDevice where vmInstanceUUID = @InstanceUUID"
                Try
                    Using cn As New MySqlConnection(mConnectionsString)
                        cn.Open()
                        Using ctn As New MySqlCommand(sqlString, cn)
                            ctn.Parameters.AddWithValue("@InstanceUUID", InstanceUUID)
                            Using da As New MySqlDataAdapter
                                da.SelectCommand = ctn
                                da.Fill(retData)
                                If IsNothing(retData.Tables(0).Rows) = False Then
                                    ' This uses >= 1 like the SQL Server branch, so several rows
                                    ' sharing one InstanceUUID still report "TRUE".
                                    If retData.Tables(0).Rows.Count >= 1 Then
                                        actresp.Status = True
                                        actresp.StatusText = "TRUE"
                                        Return actresp
                                    Else
                                        actresp.Status = True
                                        actresp.StatusText = "FALSE"
                                        Return actresp
                                    End If
                                Else
                                    actresp.Status = True
                                    actresp.StatusText = "FALSE"
                                    Return actresp
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' The event is raised only when DebugDBClass is set, but the StatusText below
                    ' always carries the full ex.ToString, so the caller still receives the error
                    ' text.
                    If DebugDBClass Then RaiseEvent LogDBError("vmcheckIfExistInfrastructureDevicesByInstanceUUID", ex.Message)
                    actresp.Status = False
                    actresp.StatusText = "Failed Database Query - vmcheckIfExistInfrastructureDeviceByInstanceUUID - " & ex.ToString
                    Return actresp
                Finally
                    retData = Nothing
                End Try
            End If
            ' With an unknown database type this returns Nothing rather than a result object, so
            ' callers need a Nothing check.
            Return Nothing
        Catch ex As Exception
            ' This is reached only for failures outside the two query blocks, whose own Catch
            ' handlers return first; its text starts with "Failed -" instead of "Failed Database
            ' Query -", which lets callers tell the two kinds apart.
            actresp.Status = False
            actresp.StatusText = "Failed - vmcheckIfExistInfrastructureDeviceByInstanceUUID - " & ex.ToString
            Return actresp
        End Try
    End Function
    ''' <summary>
    ''' Unlike the InstanceUUID check, there is no early exit for empty input; Nothing is sent as ""
    ''' and the query still runs.
    ''' </summary>
    Public Function vmcheckIfExistInfrastructureDeviceByDeviceID(DeviceID As String) As PelbeVel.VMActionResult
        Dim sqlString As String
        Dim retData As New DataSet
        Dim actresp As New PelbeVel.VMActionResult
        Try
            ' This branches on mDBDatabaseType like the other reads, not on the
            ' SelectedDatabaseType used by the update method.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Only the row count is used, and DeviceID is matched by plain equality.
                sqlString = "Select DeviceID, vmInfrastructureID,vmInstanceUUID ,CredentialID from vmInfrastructureDevice where DeviceID = @DeviceID"
                Try
                    Using cn As New SqlConnection(mConnectionsString)
                        cn.Open()
                        Using ctn As New SqlCommand(sqlString, cn)
                            ' After this substitution the empty string is compared like any other
                            ' value, so a single row whose DeviceID is stored as an empty string
                            ' would report "TRUE".
                            ctn.Parameters.AddWithValue("@DeviceID", If(DeviceID, ""))
                            Using da As New SqlDataAdapter
                                da.SelectCommand = ctn
                                da.Fill(retData)
                                If IsNothing(retData.Tables(0).Rows) = False Then
                                    ' Exactly one match reports "TRUE". Zero rows report "FALSE",
                                    ' and so do two or more rows sharing the same DeviceID; the
                                    ' InstanceUUID check, by contrast, accepts any count from one
                                    ' up.
                                    If retData.Tables(0).Rows.Count = 1 Then
                                        actresp.Status = True
                                        actresp.StatusText = "TRUE"
                                        Return actresp
                                    Else
                                        actresp.Status = True
                                        actresp.StatusText = "FALSE"
                                        Return actresp
                                    End If
                                Else
                                    actresp.Status = True
                                    actresp.StatusText = "FALSE"
                                    Return actresp
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' The LogDBError event receives the full exception text, while the caller's
                    ' StatusText gets only ex.Message.
                    RaiseEvent LogDBError("vmcheckIfExistInfrastructureDeviceByDeviceID : reading data failed ", ex.ToString)
                    actresp.Status = False
                    ' This variant reports only the exception message, not the stack trace.
                    actresp.StatusText = "Failed Database Query - vmcheckIfExistInfrastructureDeviceByDeviceID - " & ex.Message.ToString
                    Return actresp
                Finally
                    retData = Nothing
                End Try
            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then
                sqlString = "Select DeviceID, vmInfrastructureID,vmInstanceUUID ,CredentialID from vmInfrastructureDevice where DeviceID = @DeviceID"
                Try
                    Using cn As New MySqlConnection(mConnectionsString)
                        cn.Open()
                        Using ctn As New MySqlCommand(sqlString, cn)
                            ctn.Parameters.AddWithValue("@DeviceID", If(DeviceID, ""))
                            Using da As New MySqlDataAdapter
                                da.SelectCommand = ctn
                                da.Fill(retData)
                                If IsNothing(retData.Tables(0).Rows) = False Then
                                    ' This applies the same exactly-one rule as the SQL Server
                                    ' branch, so two rows with one DeviceID give "FALSE".
                                    If retData.Tables(0).Rows.Count = 1 Then
                                        actresp.Status = True
                                        actresp.StatusText = "TRUE"
                                        Return actresp
                                    Else
                                        actresp.Status = True
                                        actresp.StatusText = "FALSE"
                                        Return actresp
                                    End If
                                Else
                                    actresp.Status = True
                                    actresp.StatusText = "FALSE"
                                    Return actresp
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' The event is raised only when DebugDBClass is set, but the StatusText on the
                    ' next lines carries the message either way.
                    If DebugDBClass Then RaiseEvent LogDBError("vmcheckIfExistInfrastructureDeviceByDeviceID", ex.Message)
                    actresp.Status = False
                    actresp.StatusText = "Failed Database Query - vmcheckIfExistInfrastructureDeviceByDeviceID - " & ex.Message.ToString
                    Return actresp
                Finally
                    retData = Nothing
                End Try
            End If
            ' An unknown database type returns Nothing here rather than a result object.
            Return Nothing
        Catch ex As Exception
            ' This is reached only when something outside both query blocks throws; its text is
            ' worded exactly like the query-failure text, so StatusText alone cannot tell the two
            ' cases apart.
            actresp.Status = False
            actresp.StatusText = "Failed Database Query - vmcheckIfExistInfrastructureDeviceByDeviceID - " & ex.Message.ToString
            Return actresp
        End Try
    End Function
    ''' <summary>
    ''' Returns True whenever the statement executes, even if no row has this DeviceID, because the
    ''' affected-row count is not checked. An empty DeviceID returns False before any query.
    ''' </summary>
    Public Function vmUpdatevmInfrastructureDeviceByDeviceID(DeviceID As String, InstanceUUID As String, vmInfrastructureID As String, CredentialID As String) As Boolean
        ' The outer Try turns any unexpected failure into False without raising LogDBError.
        Try
            Dim sqlString As String
            ' DeviceID is the only required value, because it alone selects the row in the WHERE
            ' clause.
            If String.IsNullOrEmpty(DeviceID) = True Then
                Return False
            End If
            ' Empty or Nothing links are written as empty strings, never as NULL, so a cleared
            ' link reads back as "" rather than DBNull.
            If String.IsNullOrEmpty(InstanceUUID) = True Then InstanceUUID = ""
            If String.IsNullOrEmpty(vmInfrastructureID) = True Then vmInfrastructureID = ""
            If String.IsNullOrEmpty(CredentialID) = True Then CredentialID = ""
            ' This method branches on the public SelectedDatabaseType, not on mDBDatabaseType as
            ' the read methods do, so that field must be set for any update to run.
            If SelectedDatabaseType = DatabaseType.MSSQL Then
                ' The ROWLOCK hint is SQL Server syntax and is why the MySQL statement below has
                ' none.
                sqlString = "Update vmInfrastructureDevice with (ROWLOCK) set vmInfrastructureID = @vmInfrastructureID, " &
                "vmInstanceUUID = @InstanceUUID, " &
                "CredentialID = @CredentialID " &
                "where DeviceID = @DeviceID"
                ' Each call opens its own connection and runs a single UPDATE with no explicit
                ' transaction, so the three columns change together in that one statement or not
                ' at all.
                Try
                    Using cn As New SqlConnection(mConnectionsString)
                        cn.Open()
                        Using ctn As New SqlCommand(sqlString, cn)
                            ' The parameters are added in the order they appear in the statement,
                            ' but SqlClient binds them by name, so reordering these lines would
                            ' not change which value goes where.
                            ctn.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            ctn.Parameters.AddWithValue("@InstanceUUID", InstanceUUID)
                            ctn.Parameters.AddWithValue("@CredentialID", CredentialID)
                            ctn.Parameters.AddWithValue("@DeviceID", DeviceID)
                            ctn.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' Every SQL Server write failure raises the event with the full exception
                    ' text, and the method returns False.
                    RaiseEvent LogDBError("vmUpdatevmInfrastructureDeviceByDeviceID : Writing data failed ", ex.ToString)
                    Return False
                End Try
            End If
            ' If neither type matches, execution leaves the Try without a Return and the function
            ' yields the Boolean default False.
            If SelectedDatabaseType = DatabaseType.MYSQL Then
                ' The same three columns and WHERE clause are used as in the SQL Server update,
                ' without the table hint.
                sqlString = "Update vmInfrastructureDevice set vmInfrastructureID = @vmInfrastructureID, " &
                "vmInstanceUUID = @InstanceUUID, " &
                "CredentialID = @CredentialID " &
                "where DeviceID = @DeviceID"
                Try
                    Using cn As New MySqlConnection(mConnectionsString)
                        cn.Open()
                        Using ctn As New MySqlCommand(sqlString, cn)
                            ctn.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            ctn.Parameters.AddWithValue("@InstanceUUID", InstanceUUID)
                            ctn.Parameters.AddWithValue("@CredentialID", CredentialID)
                            ctn.Parameters.AddWithValue("@DeviceID", DeviceID)
                            ctn.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' The logged text includes the SQL statement, but only when DebugDBClass is
                    ' set.
                    If DebugDBClass Then RaiseEvent LogDBError("vmUpdatevmInfrastructureDeviceByDeviceID", ex.ToString & " sqlString " & sqlString)
                    Return False
                End Try
            End If
        Catch ex As Exception
            ' This is reached only when something outside both write blocks throws; the caller
            ' sees the same False as for a write that failed.
            Return False
        End Try
    End Function
#End Region

End Class
