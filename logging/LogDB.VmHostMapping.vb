Imports PelbeVel
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports mdInterface


Partial Public Class LogDB
    Implements LogDbClass

#Region "vmInfrastructureHost handling"
    ''' <summary>
    ''' Writes DeviceID onto the host row matching both vmInstanceUUID and vmInfrastructureID. It
    ''' returns True once the update runs, even if no row matched. It returns False for missing
    ''' input, an existing mapping or a database error.
    ''' </summary>
    Public Function vmMapInfrastructureHostToDeviceID(ByVal vmHostDevice As vmInfrastructureHost) As Boolean
        ' The outer Try covers the input checks and the mapping lookup, while each provider branch
        ' has its own inner Try that reports the failure and returns False by itself.
        Try
            ' The object, its vmInstanceUUID and its DeviceID must be present. vmInfrastructureID
            ' is not checked here and is coalesced to '' below, unlike the remove and update
            ' methods, which refuse a missing infrastructure ID.
            If IsNothing(vmHostDevice) Then Return False
            If String.IsNullOrEmpty(vmHostDevice.vmInstanceUUID) Then Return False
            If String.IsNullOrEmpty(vmHostDevice.DeviceID) Then Return False
            ' A host already mapped to any device is refused with False, so moving it to another
            ' device needs vmRemoveMappingvmInfrastructureHost first. This lookup uses
            ' vmInstanceUUID alone and ignores vmInfrastructureID.
            If vmcheckIfInfrastructureHostIsMappedByInstanceUUID(vmHostDevice.vmInstanceUUID) Then Return False

            ' This method picks the provider from mDBDatabaseType. The remove, update and delete
            ' methods read SelectedDatabaseType instead, and the two fields are read
            ' independently.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' ROWLOCK is a SQL Server table hint. The MySQL statement below has no equivalent
                ' and leaves it out.
                Dim sqlString As String = "UPDATE vmInfrastructureHost with (ROWLOCk) set  DeviceID = @DeviceID where vmInfrastructureID = @vmInfrastructureID and vmInstanceUUID = @vmInstanceUUID"

                ' Each call opens its own connection, and the Using blocks close and dispose it,
                ' along with the command, whether the update succeeds or throws.
                Try
                    Using sqlConnection As New SqlConnection(mConnectionsString)
                        sqlConnection.Open()
                        Using sqlCommand As New SqlCommand
                            sqlCommand.Connection = sqlConnection
                            sqlCommand.CommandText = sqlString
                            ' AddWithValue takes the parameter type from the runtime value, so
                            ' these string fields go to the server as string parameters on both
                            ' providers.
                            sqlCommand.Parameters.AddWithValue("@DeviceID", vmHostDevice.DeviceID)
                            ' A missing vmInfrastructureID becomes '', so the update then only
                            ' reaches rows stored with an empty infrastructure ID.
                            sqlCommand.Parameters.AddWithValue("@vmInfrastructureID", If(vmHostDevice.vmInfrastructureID, String.Empty))
                            sqlCommand.Parameters.AddWithValue("@vmInstanceUUID", vmHostDevice.vmInstanceUUID)
                            ' The affected-row count that ExecuteNonQuery returns is discarded. A
                            ' caller that must know the host row exists can check first with
                            ' vmcheckIfExistInfrastructureHostByInstanceUUID.
                            sqlCommand.ExecuteNonQuery()
                        End Using
                    End Using
                    ' Returning here leaves the function, so the MYSQL test below is only
                    ' evaluated when the SQL Server branch was not taken.
                    Return True
                Catch ex As Exception
                    ' The SQL Server failure is raised whatever DebugDBClass is, and it carries
                    ' only ex.Message, without the stack trace that several other methods include
                    ' through ex.ToString.
                    RaiseEvent LogDBError("vmMapInfrastructureHostToDeviceID : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If

            ' The MySQL branch repeats the SQL Server logic with the MySql.Data types, so any
            ' change to columns, parameters or coalescing has to be made in both branches.
            If mDBDatabaseType = DatabaseType.MYSQL Then

                ' The WHERE clause and the parameter names must stay identical to the SQL Server
                ' statement, because the two branches bind the same three values.
                Dim sqlString As String = "UPDATE vmInfrastructureHost set  DeviceID = @DeviceID where vmInfrastructureID = @vmInfrastructureID and vmInstanceUUID = @vmInstanceUUID"

                Try
                    Using sqlConnection As New MySqlConnection(mConnectionsString)
                        sqlConnection.Open()
                        Using sqlCommand As New MySqlCommand
                            sqlCommand.Connection = sqlConnection
                            sqlCommand.CommandText = sqlString
                            sqlCommand.Parameters.AddWithValue("@DeviceID", vmHostDevice.DeviceID)
                            ' The same '' fallback as the SQL Server branch keeps both providers
                            ' matching the same rows for an object without an infrastructure ID.
                            sqlCommand.Parameters.AddWithValue("@vmInfrastructureID", If(vmHostDevice.vmInfrastructureID, String.Empty))
                            sqlCommand.Parameters.AddWithValue("@vmInstanceUUID", vmHostDevice.vmInstanceUUID)
                            sqlCommand.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' Like the SQL Server branch, this MySQL failure is raised unconditionally,
                    ' whereas the MySQL branches of the remove and update methods raise only when
                    ' DebugDBClass is set.
                    RaiseEvent LogDBError("vmMapInfrastructureHostToDeviceID : Writing data failed ", ex.Message)
                    Return False
                End Try

            End If
        Catch ex As Exception
            ' Only errors outside the inner handlers land here, such as a failure in the mapping
            ' check call. They are reported only when DebugDBClass is set.
            If DebugDBClass Then RaiseEvent LogDBError("vmMapInfrastructureHostToDeviceID ", ex.Message)
            ' A failed mapping check or another unexpected error in this method ends here as
            ' False, the same result as bad input or an already mapped host.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unmaps a host by clearing DeviceID on the row matching both vmInstanceUUID and
    ''' vmInfrastructureID. DeviceID must still be non-empty on the input, although the statement
    ''' does not filter by it.
    ''' </summary>
    Public Function vmRemoveMappingvmInfrastructureHost(ByVal vHost As vmInfrastructureHost) As Boolean
        ' As in the mapping method, the outer handler only catches what escapes the per-provider
        ' handlers below.
        Try
            ' All four fields must be non-empty before any database work starts. A Nothing object
            ' is tested first, so the property reads after it cannot fail on a null reference.
            If IsNothing(vHost) Then Return False
            If String.IsNullOrEmpty(vHost.DeviceID) Then Return False
            ' The infrastructure ID is required here, where the mapping method accepts a missing
            ' one as ''. Rows mapped with an empty infrastructure ID therefore cannot be matched
            ' through this method.
            If String.IsNullOrEmpty(vHost.vmInfrastructureID) Then Return False
            If String.IsNullOrEmpty(vHost.vmInstanceUUID) Then Return False
            ' Unlike the mapping and lookup methods, the branch choice here reads
            ' SelectedDatabaseType.
            If SelectedDatabaseType = DatabaseType.MSSQL Then

                ' An empty string, not NULL, marks an unmapped host.
                ' vmcheckIfInfrastructureHostIsMappedByInstanceUUID treats either one as unmapped.
                Dim sqlString As String = "Update vmInfrastructureHost with (ROWLOCK) set DeviceID = '' where vmInstanceUUID = @vmInstanceUUID and vmInfrastructureID = @vmInfrastructureID"
                ' The command is built directly from the statement and the open connection, and
                ' both are disposed when the Using blocks end.
                Try
                    Using sqlConnection As New SqlConnection(mConnectionsString)
                        sqlConnection.Open()
                        Using sqlCommand As New SqlCommand(sqlString, sqlConnection)
                            sqlCommand.Parameters.AddWithValue("@vmInstanceUUID", vHost.vmInstanceUUID)
                            sqlCommand.Parameters.AddWithValue("@vmInfrastructureID", vHost.vmInfrastructureID)
                            ' The update count is ignored, so a UUID and infrastructure ID pair
                            ' with no row still returns True.
                            sqlCommand.ExecuteNonQuery()
                        End Using
                    End Using
                    ' Returning here skips the MySQL test below.
                    Return True
                Catch ex As Exception
                    ' The SQL Server report is unconditional and includes the full exception text
                    ' with its stack trace.
                    RaiseEvent LogDBError("vmRemoveMappingvmInfrastructureHost : Writing data failed ", ex.ToString)
                    Return False
                End Try
            End If


            ' Only one of the two branches can run for a given SelectedDatabaseType.
            If SelectedDatabaseType = DatabaseType.MYSQL Then

                ' This matches the SQL Server statement without the table hint. Both clear
                ' DeviceID to '' rather than NULL, and the mapping check reads either value as
                ' unmapped.
                Dim sqlString As String = "Update vmInfrastructureHost set DeviceID = '' where vmInstanceUUID = @vmInstanceUUID and vmInfrastructureID = @vmInfrastructureID"
                Try
                    Using sqlConnection As New MySqlConnection(mConnectionsString)
                        sqlConnection.Open()
                        Using sqlCommand As New MySqlCommand(sqlString, sqlConnection)
                            sqlCommand.Parameters.AddWithValue("@vmInstanceUUID", vHost.vmInstanceUUID)
                            sqlCommand.Parameters.AddWithValue("@vmInfrastructureID", vHost.vmInfrastructureID)
                            ' As in the SQL Server branch, zero matched rows is not treated as an
                            ' error.
                            sqlCommand.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' The MySQL report appends the statement text to the full exception details.
                    If DebugDBClass Then RaiseEvent LogDBError("vmRemoveMappingvmInfrastructureHost", ex.ToString + " sqlString " + sqlString)
                    ' With DebugDBClass off, a MySQL failure returns False silently, so the caller
                    ' cannot tell it apart from refused input.
                    Return False
                End Try
            End If
        Catch ex As Exception
            ' Errors that reach this handler return False without raising an event, whatever
            ' DebugDBClass is.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the descriptive columns of one host and leaves DeviceID and both key columns
    ''' unchanged. Null text fields are written as '' rather than NULL, so a partly filled object
    ''' blanks every column it lacks.
    ''' </summary>
    Public Function vmUpdatevmInfrastructureHostByInstanceUUIDAndInfrastructureID(ByVal vDevice As vmInfrastructureHost) As Boolean
        ' The outer handler catches errors outside the provider blocks, such as a failure while
        ' reading the object's properties, and turns them into False.
        Try
            If IsNothing(vDevice) Then Return False
            If String.IsNullOrEmpty(vDevice.vmInstanceUUID) Then Return False
            ' Both keys are required, because the statement filters on both and lowercases both,
            ' and ToLowerInvariant on a null key would throw.
            If String.IsNullOrEmpty(vDevice.vmInfrastructureID) Then Return False
            ' The provider is chosen from SelectedDatabaseType, as in the remove and delete
            ' methods.
            If SelectedDatabaseType = DatabaseType.MSSQL Then


                ' The two update statements differ only in the ROWLOCK hint, so a column change
                ' has to be made in both.
                Dim sqlString As String = "Update vmInfrastructureHost with (ROWLOCK) set Hostname = @Hostname, IPAddress = @IPAddress, PowerState = @PowerState, HostState = @HostState, HostVersion = @HostVersion, ProductName = @ProductName, ProductVersion = @ProductVersion, ProductBuild = @ProductBuild, CPUCount = @CPUCount, CPUCores = @CPUCores, CPUMhz = @CPUMhz where vmInstanceUUID = @vmInstanceUUID and vmInfrastructureID = @vmInfrastructureID"
                Try
                    Using sqlConnection As New SqlConnection(mConnectionsString)
                        sqlConnection.Open()
                        Using sqlCommand As New SqlCommand(sqlString, sqlConnection)
                            ' Every text column is coalesced the same way, so a field left as
                            ' Nothing overwrites the stored value with an empty string.
                            sqlCommand.Parameters.AddWithValue("@Hostname", If(vDevice.Hostname, String.Empty))
                            sqlCommand.Parameters.AddWithValue("@IPAddress", If(vDevice.IPAddress, String.Empty))
                            sqlCommand.Parameters.AddWithValue("@PowerState", If(vDevice.PowerState, String.Empty))
                            sqlCommand.Parameters.AddWithValue("@HostState", If(vDevice.HostState, String.Empty))
                            sqlCommand.Parameters.AddWithValue("@HostVersion", If(vDevice.HostVersion, String.Empty))
                            sqlCommand.Parameters.AddWithValue("@ProductName", If(vDevice.ProductName, String.Empty))
                            sqlCommand.Parameters.AddWithValue("@ProductVersion", If(vDevice.ProductVersion, String.Empty))
                            sqlCommand.Parameters.AddWithValue("@ProductBuild", If(vDevice.ProductBuild, String.Empty))
                            ' The CPU values have no fallback. AddWithValue takes each SQL type
                            ' from the value's runtime type, and the value is written exactly as
                            ' it is on the object.
                            sqlCommand.Parameters.AddWithValue("@CPUCount", vDevice.CPUCount)
                            sqlCommand.Parameters.AddWithValue("@CPUCores", vDevice.CPUCores)
                            sqlCommand.Parameters.AddWithValue("@CPUMhz", vDevice.CPUMhz)
                            ' Both keys are lowercased here, so "4C4C-ABCD" becomes "4c4c-abcd".
                            ' The other methods pass keys as given, so under a case-sensitive
                            ' collation this only matches rows stored in lowercase.
                            sqlCommand.Parameters.AddWithValue("@vmInstanceUUID", vDevice.vmInstanceUUID.ToLowerInvariant())
                            sqlCommand.Parameters.AddWithValue("@vmInfrastructureID", vDevice.vmInfrastructureID.ToLowerInvariant())
                            ' The result of ExecuteNonQuery is not checked, so keys that match no
                            ' row still lead to True.
                            sqlCommand.ExecuteNonQuery()
                        End Using
                    End Using
                    ' Returning here prevents the MySQL branch from running as well.
                    Return True
                Catch ex As Exception
                    ' The SQL Server report is raised regardless of DebugDBClass and carries the
                    ' full exception text.
                    RaiseEvent LogDBError("vmUpdatevmInfrastructureHostByInstanceUUIDAndInfrastructureID : Writing data failed ", ex.ToString)
                    Return False
                End Try
            End If


            ' The MySQL branch binds the same eleven columns and two keys in the same way, so the
            ' two column lists must be changed together.
            If SelectedDatabaseType = DatabaseType.MYSQL Then

                Dim sqlString As String = "Update vmInfrastructureHost set Hostname = @Hostname, IPAddress = @IPAddress, PowerState = @PowerState, HostState = @HostState, HostVersion = @HostVersion, ProductName = @ProductName, ProductVersion = @ProductVersion, ProductBuild = @ProductBuild, CPUCount = @CPUCount, CPUCores = @CPUCores, CPUMhz = @CPUMhz where vmInstanceUUID = @vmInstanceUUID and vmInfrastructureID = @vmInfrastructureID"
                Try
                    Using sqlConnection As New MySqlConnection(mConnectionsString)
                        sqlConnection.Open()
                        Using sqlCommand As New MySqlCommand(sqlString, sqlConnection)
                            sqlCommand.Parameters.AddWithValue("@Hostname", If(vDevice.Hostname, String.Empty))
                            sqlCommand.Parameters.AddWithValue("@IPAddress", If(vDevice.IPAddress, String.Empty))
                            sqlCommand.Parameters.AddWithValue("@PowerState", If(vDevice.PowerState, String.Empty))
                            sqlCommand.Parameters.AddWithValue("@HostState", If(vDevice.HostState, String.Empty))
                            sqlCommand.Parameters.AddWithValue("@HostVersion", If(vDevice.HostVersion, String.Empty))
                            sqlCommand.Parameters.AddWithValue("@ProductName", If(vDevice.ProductName, String.Empty))
                            sqlCommand.Parameters.AddWithValue("@ProductVersion", If(vDevice.ProductVersion, String.Empty))
                            sqlCommand.Parameters.AddWithValue("@ProductBuild", If(vDevice.ProductBuild, String.Empty))
                            sqlCommand.Parameters.AddWithValue("@CPUCount", vDevice.CPUCount)
                            sqlCommand.Parameters.AddWithValue("@CPUCores", vDevice.CPUCores)
                            sqlCommand.Parameters.AddWithValue("@CPUMhz", vDevice.CPUMhz)
                            ' The keys are lowercased here too, keeping the matching rules the
                            ' same across both providers.
                            sqlCommand.Parameters.AddWithValue("@vmInstanceUUID", vDevice.vmInstanceUUID.ToLowerInvariant())
                            sqlCommand.Parameters.AddWithValue("@vmInfrastructureID", vDevice.vmInfrastructureID.ToLowerInvariant())
                            ' As above, no check is made that a row was actually updated.
                            sqlCommand.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' The MySQL report adds the statement text but is raised only in debug mode,
                    ' so a failure can otherwise pass silently as False.
                    If DebugDBClass Then RaiseEvent LogDBError("vmUpdatevmInfrastructureHostByInstanceUUIDAndInfrastructureID", ex.ToString + " sqlString " + sqlString)
                    Return False
                End Try
            End If
        Catch ex As Exception
            ' Errors that reach this outer handler are not reported on either provider.
            Return False
        End Try
    End Function



    ''' <summary>
    ''' Deletes every host row carrying this DeviceID, which may be several. It returns True even
    ''' when none existed.
    ''' </summary>
    Public Function vmDeleteInfrastructureHost(ByVal DeviceID As String) As Boolean
        ' The delete filters only on DeviceID, so every host row sharing that device is removed in
        ' one statement.
        Try
            ' An empty or missing DeviceID is refused here, which keeps the statement from running
            ' with an empty key that could match every host unmapped with ''.
            If String.IsNullOrEmpty(DeviceID) Then Return False
            If SelectedDatabaseType = DatabaseType.MSSQL Then
                ' Removing a host's mapping without deleting its row is done with
                ' vmRemoveMappingvmInfrastructureHost, not with this method.
                Dim sqlString As String = "Delete from vmInfrastructureHost where DeviceID = @DeviceID"

                Try
                    Using sqlConnection As New SqlConnection(mConnectionsString)
                        sqlConnection.Open()
                        If Not String.IsNullOrEmpty(DeviceID) Then
                            Using sqlCommand As New SqlCommand(sqlString, sqlConnection)
                                sqlCommand.Parameters.AddWithValue("@DeviceID", DeviceID)
                                ' The number of deleted rows is discarded, so zero deletions still
                                ' ends in True.
                                sqlCommand.ExecuteNonQuery()
                            End Using
                        Else
                            Return False
                        End If
                    End Using
                    ' This return ends the method before the MySQL test is reached.
                    Return True
                Catch ex As Exception
                    ' The SQL Server failure is reported unconditionally with ex.Message only.
                    RaiseEvent LogDBError("vmDeleteInfrastructureHost : reading data failed ", ex.Message)
                    Return False
                End Try
            End If


            ' The MySQL branch applies the same single-column filter and the same guard.
            If SelectedDatabaseType = DatabaseType.MYSQL Then
                Dim sqlString As String = "Delete from vmInfrastructureHost where DeviceID = @DeviceID"

                Try
                    Using sqlConnection As New MySqlConnection(mConnectionsString)
                        sqlConnection.Open()
                        If Not String.IsNullOrEmpty(DeviceID) Then
                            Using sqlCommand As New MySqlCommand(sqlString, sqlConnection)
                                sqlCommand.Parameters.AddWithValue("@DeviceID", DeviceID)
                                sqlCommand.ExecuteNonQuery()
                            End Using
                        Else
                            Return False
                        End If
                    End Using
                    Return True
                Catch ex As Exception
                    ' On MySQL the failure is reported only in debug mode.
                    If DebugDBClass Then RaiseEvent LogDBError("vmDeleteInfrastructureHost", ex.Message)
                    Return False
                End Try
            End If
        Catch ex As Exception
            ' Unexpected errors outside the provider blocks give False without any event.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Status reports whether the lookup ran. Existence is carried in StatusText: "TRUE" for
    ''' one or more matching rows, "FALSE" for none. Status is False only for a
    ''' missing UUID or a failure, and StatusText then gives the reason.
    ''' </summary>
    Public Function vmcheckIfExistInfrastructureHostByInstanceUUID(ByVal InstanceUUID As String) As VMActionResult
        ' DS is created once up front and filled by whichever provider branch runs. vmActionResult
        ' is the single object every path fills and returns.
        Dim sqlString As String
        Dim DS As New DataSet
        Dim vmActionResult As New VMActionResult
        Try
            ' A missing UUID is the only input case that gives Status False without a database
            ' call.
            If String.IsNullOrEmpty(InstanceUUID) Then
                vmActionResult.Status = False
                vmActionResult.StatusText = "Missing InstanceUUID"
                Return vmActionResult
            End If

            ' If the provider type is neither MSSQL nor MYSQL, both branches are skipped and the
            ' function ends without an explicit Return.
            If mDBDatabaseType = DatabaseType.MSSQL Then

                ' Three columns are selected, but only the number of returned rows decides the
                ' result.
                sqlString = "Select DeviceID, vmInfrastructureID, vmInstanceUUID from vmInfrastructureHost where vmInstanceUUID = @vmInstanceUUID"
                Try

                    Using sqlConnection As New SqlConnection(mConnectionsString)
                        sqlConnection.Open()
                        Using sqlCommand As New SqlCommand(sqlString, sqlConnection)
                            sqlCommand.Parameters.AddWithValue("@vmInstanceUUID", InstanceUUID)
                            Using sqlDataAdapter As New SqlDataAdapter
                                sqlDataAdapter.SelectCommand = sqlCommand
                                ' Fill adds the query result as the first table of the new
                                ' DataSet, which is why it is read as Tables(0).
                                sqlDataAdapter.Fill(DS)
                                If Not IsNothing(DS.Tables(0).Rows) Then
                                    ' Any count of one or more reads as existing. For example, two
                                    ' rows for the same UUID give StatusText "TRUE", whereas the
                                    ' DeviceID lookup treats two rows as not existing.
                                    If DS.Tables(0).Rows.Count >= 1 Then
                                        vmActionResult.Status = True
                                        vmActionResult.StatusText = "TRUE"
                                        Return vmActionResult

                                    Else
                                        vmActionResult.Status = True
                                        vmActionResult.StatusText = "FALSE"
                                        Return vmActionResult

                                    End If
                                Else
                                    vmActionResult.Status = True
                                    vmActionResult.StatusText = "FALSE"
                                    Return vmActionResult

                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' The SQL Server failure is always raised with the full exception, and the
                    ' message is also copied into StatusText for the caller.
                    RaiseEvent LogDBError("vmcheckIfExistInfrastructureHostByInstanceUUID : reading data failed ", ex.ToString)
                    vmActionResult.Status = False
                    ' StatusText joins a fixed prefix with the exception message, so callers
                    ' reading StatusText see text other than "TRUE" or "FALSE" whenever Status is
                    ' False.
                    vmActionResult.StatusText = "Failed Database Query - vmcheckIfExistInfrastructureHostByInstanceUUID " + ex.Message.ToString
                    Return vmActionResult
                Finally
                    ' This runs after the Return value has been taken, so clearing DS does not
                    ' alter the result.
                    DS = Nothing
                End Try
            End If


            ' The MySQL lookup runs the same select and applies the same row-count rules.
            If mDBDatabaseType = DatabaseType.MYSQL Then

                sqlString = "Select DeviceID, vmInfrastructureID, vmInstanceUUID from vmInfrastructureHost where vmInstanceUUID = @vmInstanceUUID"
                Try

                    Using sqlConnection As New MySqlConnection(mConnectionsString)
                        sqlConnection.Open()
                        Using sqlCommand As New MySqlCommand(sqlString, sqlConnection)
                            sqlCommand.Parameters.AddWithValue("@vmInstanceUUID", InstanceUUID)
                            Using sqlDataAdapter As New MySqlDataAdapter
                                sqlDataAdapter.SelectCommand = sqlCommand
                                ' Fill on the shared DS gives the result in Tables(0), as in the
                                ' SQL Server branch.
                                sqlDataAdapter.Fill(DS)
                                If Not IsNothing(DS.Tables(0).Rows) Then
                                    If DS.Tables(0).Rows.Count >= 1 Then
                                        vmActionResult.Status = True
                                        vmActionResult.StatusText = "TRUE"
                                        Return vmActionResult

                                    Else
                                        vmActionResult.Status = True
                                        vmActionResult.StatusText = "FALSE"
                                        Return vmActionResult

                                    End If
                                Else
                                    vmActionResult.Status = True
                                    vmActionResult.StatusText = "FALSE"
                                    Return vmActionResult

                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' On MySQL the event is raised only in debug mode, but StatusText still
                    ' carries the message either way.
                    If DebugDBClass Then RaiseEvent LogDBError("vmcheckIfExistInfrastructureHostByInstanceUUID", ex.Message)
                    vmActionResult.Status = False
                    vmActionResult.StatusText = "Failed Database Query - vmcheckIfExistInfrastructureHostByInstanceUUID " + ex.Message.ToString
                    Return vmActionResult
                Finally
                    DS = Nothing
                End Try
            End If
        Catch ex As Exception
            ' Errors outside the provider blocks still return a result object, with Status False
            ' and the message in StatusText.
            vmActionResult.Status = False
            vmActionResult.StatusText = "Error in vmcheckIfExistInfrastructureHostByInstanceUUID " + ex.Message.ToString
            Return vmActionResult
        End Try
    End Function

    ''' <summary>
    ''' Returns True only for exactly one row, so a DeviceID shared by two hosts reads as not
    ''' existing.
    ''' </summary>
    Public Function vmcheckIfExistInfrastructureHostByDeviceID(ByVal DeviceID As String) As Boolean
        ' DS is shared by whichever branch runs and then cleared in the SQL Server Finally.
        Dim sqlString As String
        Dim DS As New DataSet
        Try
            ' An empty or missing DeviceID returns False before any query runs, the same result as
            ' a device with no host.
            If String.IsNullOrEmpty(DeviceID) Then Return False
            If mDBDatabaseType = DatabaseType.MSSQL Then

                ' Only the row count of this select is used, not the column values.
                sqlString = "Select DeviceID, vmInfrastructureID, vmInstanceUUID from vmInfrastructureHost where DeviceID = @DeviceID"
                Try

                    Using sqlConnection As New SqlConnection(mConnectionsString)
                        sqlConnection.Open()
                        Using sqlCommand As New SqlCommand(sqlString, sqlConnection)
                            sqlCommand.Parameters.AddWithValue("@DeviceID", DeviceID)
                            Using sqlDataAdapter As New SqlDataAdapter
                                sqlDataAdapter.SelectCommand = sqlCommand
                                sqlDataAdapter.Fill(DS)
                                ' Exactly one row is required. For example, 0 rows gives False and
                                ' 2 rows also gives False.
                                If DS.Tables(0).Rows.Count = 1 Then
                                    Return True
                                Else
                                    Return False
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' The SQL Server report is raised regardless of DebugDBClass.
                    RaiseEvent LogDBError("vmcheckIfExistInfrastructureHostByDeviceID : reading data failed ", ex.ToString)
                    Return False
                Finally
                    ' This clears the local reference after the result has been decided. It does
                    ' not affect the value returned.
                    DS = Nothing
                End Try
            End If


            If mDBDatabaseType = DatabaseType.MYSQL Then

                sqlString = "Select DeviceID, vmInfrastructureID, vmInstanceUUID from vmInfrastructureHost where DeviceID = @DeviceID"
                Try

                    Using sqlConnection As New MySqlConnection(mConnectionsString)
                        sqlConnection.Open()
                        Using sqlCommand As New MySqlCommand(sqlString, sqlConnection)
                            sqlCommand.Parameters.AddWithValue("@DeviceID", DeviceID)
                            Using sqlDataAdapter As New MySqlDataAdapter
                                sqlDataAdapter.SelectCommand = sqlCommand
                                sqlDataAdapter.Fill(DS)
                                ' The MySQL branch keeps the same exactly-one rule as SQL Server.
                                If DS.Tables(0).Rows.Count = 1 Then
                                    Return True
                                Else
                                    Return False
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' Here the MySQL failure is raised unconditionally, unlike the MySQL branches
                    ' of the other lookups, which check DebugDBClass.
                    RaiseEvent LogDBError("vmcheckIfExistInfrastructureHostByDeviceID", ex.Message)
                    Return False
                End Try
            End If
            ' Reached only when the provider type is neither MSSQL nor MYSQL.
            Return False

        Catch ex As Exception
            ' Errors outside the provider blocks return False, so a failure cannot be told apart
            ' from a missing host.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mapped means exactly one row for the UUID whose first column, DeviceID, is neither NULL nor
    ''' empty. Zero rows or duplicate rows both count as unmapped.
    ''' </summary>
    Public Function vmcheckIfInfrastructureHostIsMappedByInstanceUUID(ByVal InstanceUUID As String) As Boolean
        Dim sqlString As String
        Dim DS As New DataSet
        Try
            ' An empty or missing UUID counts as unmapped, which lets the mapping method go on to
            ' its update step, where it has already refused an empty UUID.
            If String.IsNullOrEmpty(InstanceUUID) Then Return False

            If mDBDatabaseType = DatabaseType.MSSQL Then

                ' The lookup uses the UUID alone, so rows for the same UUID under different
                ' infrastructure IDs are counted together.
                sqlString = "Select DeviceID, vmInfrastructureID, vmInstanceUUID from vmInfrastructureHost where vmInstanceUUID = @vmInstanceUUID"
                Try

                    Using sqlConnection As New SqlConnection(mConnectionsString)
                        sqlConnection.Open()
                        Using sqlCommand As New SqlCommand(sqlString, sqlConnection)
                            sqlCommand.Parameters.AddWithValue("@vmInstanceUUID", InstanceUUID)
                            Using sqlDataAdapter As New SqlDataAdapter
                                sqlDataAdapter.SelectCommand = sqlCommand
                                ' Fill gives the rows for this UUID in Tables(0) of the shared DS.
                                sqlDataAdapter.Fill(DS)
                                ' For example, a UUID with one row whose DeviceID holds a value
                                ' returns True, while two rows return False even if both are
                                ' mapped.
                                If DS.Tables(0).Rows.Count = 1 Then
                                    ' Item(0) is DeviceID only because it comes first in the
                                    ' select list, so reordering the columns changes what this
                                    ' tests.
                                    If Not IsDBNull(DS.Tables(0).Rows(0).Item(0)) Then
                                        ' The cell is an Object passed straight to a String
                                        ' parameter, which depends on VB's implicit conversion.
                                        ' The MySQL branch converts with ToString instead.
                                        If Not String.IsNullOrEmpty((DS.Tables(0).Rows(0).Item(0))) Then
                                            Return True
                                        Else
                                            Return False
                                        End If
                                    Else
                                        Return False
                                    End If
                                Else
                                    ' Both the zero-row and the duplicate-row cases end here as
                                    ' unmapped.
                                    Return False
                                End If
                            End Using
                        End Using

                    End Using
                Catch ex As Exception
                    ' The SQL Server failure is raised unconditionally with the full exception,
                    ' and the caller sees only False.
                    RaiseEvent LogDBError("vmcheckIfInfrastructureHostIsMappedByInstanceUUID : reading data failed ", ex.ToString)
                    Return False
                Finally
                    DS = Nothing
                End Try
            End If


            ' The MySQL branch applies the same exactly-one-row and non-empty-DeviceID rules as
            ' SQL Server.
            If mDBDatabaseType = DatabaseType.MYSQL Then

                sqlString = "Select DeviceID, vmInfrastructureID, vmInstanceUUID from vmInfrastructureHost where vmInstanceUUID = @vmInstanceUUID"
                Try

                    Using sqlConnection As New MySqlConnection(mConnectionsString)
                        sqlConnection.Open()
                        Using sqlCommand As New MySqlCommand(sqlString, sqlConnection)
                            sqlCommand.Parameters.AddWithValue("@vmInstanceUUID", InstanceUUID)
                            Using sqlDataAdapter As New MySqlDataAdapter
                                sqlDataAdapter.SelectCommand = sqlCommand
                                sqlDataAdapter.Fill(DS)
                                If DS.Tables(0).Rows.Count = 1 Then
                                    ' AndAlso stops after the DBNull test, so ToString is only
                                    ' reached for a real value. A row with DeviceID '' gives
                                    ' False, the state the remove method leaves behind.
                                    If Not IsDBNull(DS.Tables(0).Rows(0).Item(0)) AndAlso Not String.IsNullOrEmpty(DS.Tables(0).Rows(0).Item(0).ToString()) Then
                                        Return True
                                    Else
                                        Return False
                                    End If
                                Else
                                    Return False
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' On MySQL this failure is raised without a DebugDBClass check, and the caller
                    ' again gets only False.
                    RaiseEvent LogDBError("vmcheckIfInfrastructureHostIsMappedByInstanceUUID", ex.Message)
                    Return False
                End Try
            End If

            ' Reached only when the provider type is neither MSSQL nor MYSQL, and treated as
            ' unmapped.
            Return False
        Catch ex As Exception
            ' Errors outside the provider blocks are swallowed and read as unmapped, so the
            ' mapping method would then go ahead with its update.
            Return False
        End Try

    End Function
#End Region

End Class
