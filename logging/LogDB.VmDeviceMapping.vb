' Keeps rows of the vmInfrastructureDevice table in step with virtual machine data, on either SQL
' Server or MySQL depending on the configured database type. A row is found by the pair of
' instance UUID and infrastructure ID for the full update, the mapping and the unmapping, and by
' DeviceID for the guest-state update. Each method builds its SQL, opens its own connection inside
' Using blocks, and reports the outcome as a Boolean or a VMActionResult rather than throwing.
' Errors are reported through the LogDBError event; the SQL Server branches always raise it, while
' the MySQL branches raise it only when DebugDBClass is True.
Option Strict Off

Imports System.Data.Common

Imports PelbeVel
Imports PelbeVel.modGeneral
Imports PelbeVel.General
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports mdInterface

Imports mdObjectType = [mdInterface].mdObjectType
Imports mdLogLevel = [mdInterface].mdLogLevel
Imports mdOverwrite = [mdInterface].mdOverwrite
Imports MySql.Data

Partial Public Class LogDB
    Implements LogDbClass

    ''' <summary>
    ''' Copies the full hardware and guest description of one VM into its existing row, matched on
    ''' vmInstanceUUID plus vmInfrastructureID. It returns True once the UPDATE runs, even if no row
    ''' matched, because the affected-row count from ExecuteNonQuery is not checked. If
    ''' SelectedDatabaseType is neither MSSQL nor MYSQL, no branch runs and the function ends with
    ''' VB's default return value, False.
    ''' </summary>
    Public Function vmUpdatevmInfrastructureDeviceByInstanceUUIDAndInfrastructureID(vDevice As vmInfrastructureDevice) As Boolean
        Try
            Dim strSQLCmd As String
            Dim iSnapShotState As Integer = 0
            Dim IPAddressesString As String = ""


            ' Both key fields must be present, because they form the WHERE clause; a missing one
            ' would otherwise be bound as an empty value and silently match nothing.
            If IsNothing(vDevice) Then
                Return False
            End If

            If String.IsNullOrEmpty(vDevice.vmInstanceUUID) Then
                Return False
            End If

            If String.IsNullOrEmpty(vDevice.vmInfrastructureID) Then
                Return False
            End If

            ' The Boolean snapshot flag is stored as an integer column, 1 for True and 0 for
            ' False, and is put straight into the SQL text instead of being bound as a parameter.
            If vDevice.GuestSnapshots = True Then
                iSnapShotState = 1
            Else
                iSnapShotState = 0
            End If

            If vDevice.IPAddresses.Count > 1 Then
                IPAddressesString = String.Join(",", vDevice.IPAddresses.ToArray())
            ElseIf vDevice.IPAddresses.Count = 1 Then
                IPAddressesString = vDevice.IPAddresses(0)
            Else
                IPAddressesString = String.Join(",", vDevice.IPAddresses.ToArray())
            End If

            ' Limits the hostname to its first 127 characters, so a 200-character name is stored
            ' as 127. The truncation is written back to vDevice, so the caller's object is changed
            ' as well.
            If Not String.IsNullOrEmpty(vDevice.Hostname) Then
                If vDevice.Hostname.Length > 127 Then
                    vDevice.Hostname = vDevice.Hostname.Substring(0, 127)
                End If
            End If

            ' Only the SQL text differs between the two branches: the SQL Server statement adds
            ' the WITH (ROWLOCK) table hint, which MySQL does not accept. The parameter bindings
            ' are the same in both.
            If SelectedDatabaseType = DatabaseType.MSSQL Then

                ' GuestHWVersion, NumCPU and MemoryMB are joined into the statement as literal
                ' text, while the string columns go through named parameters.
                strSQLCmd = "Update vmInfrastructureDevice with (ROWLOCK) set ConfiguredOS = @ConfiguredOS" &
                    ", RunningOS = @RunningOS" &
                    ", SnapShotState = " & CStr(iSnapShotState) &
                    ", GuestState = @GuestState" &
                    ", GuestToolsState = @GuestToolsState" &
                    ", GuestToolsVersion = @GuestToolsVersion" &
                    ", Hostname = @Hostname" &
                    ", PowerState = @PowerState" &
                    ", IPAddresses = @IPAddresses" &
                    ", vmPath = @vmPath" &
                    ", GuestHWVersion=" & vDevice.GuestHWVersion &
                    ", NumCPU=" & vDevice.NumCPU &
                    ", MemoryMB=" & vDevice.MemoryMB &
                    ", Name=@Name" &
                    " where vmInstanceUUID = @vmInstanceUUID and vmInfrastructureID =@vmInfrastructureID"

                Try

                    ' The connection and command are disposed by their Using blocks even when
                    ' ExecuteNonQuery throws, before control reaches the Catch below.
                    Using connection As New SqlConnection(mConnectionsString)

                        connection.Open()

                        Using command As New SqlCommand(strSQLCmd, connection)
                            ' Nullable string properties are replaced with an empty string through
                            ' If(x, ""), so the columns receive '' and not NULL.
                            command.Parameters.AddWithValue("@ConfiguredOS", If(vDevice.ConfiguredOS, ""))
                            command.Parameters.AddWithValue("@RunningOS", If(vDevice.RunningOS, ""))
                            command.Parameters.AddWithValue("@GuestState", If(vDevice.GuestState, ""))
                            ' GuestToolsState is bound as is, without the empty-string fallback
                            ' the other string fields get.
                            command.Parameters.AddWithValue("@GuestToolsState", vDevice.GuestToolsState)
                            command.Parameters.AddWithValue("@GuestToolsVersion", If(vDevice.GuestToolsVersion, ""))
                            command.Parameters.AddWithValue("@Hostname", If(vDevice.Hostname, ""))
                            command.Parameters.AddWithValue("@PowerState", If(vDevice.PowerState, ""))
                            command.Parameters.AddWithValue("@IPAddresses", If(IPAddressesString, ""))
                            command.Parameters.AddWithValue("@vmPath", If(vDevice.vmPath, ""))
                            command.Parameters.AddWithValue("@Name", If(vDevice.Name, ""))
                            command.Parameters.AddWithValue("@vmInstanceUUID", vDevice.vmInstanceUUID)
                            command.Parameters.AddWithValue("@vmInfrastructureID", vDevice.vmInfrastructureID)
                            command.ExecuteNonQuery()
                        End Using
                    End Using

                    Return True
                Catch ex As Exception
                    ' The SQL text is added to the error details so the failing statement can be
                    ' seen in the log.
                    RaiseEvent LogDBError("vmUpdatevmInfrastructureDeviceByInstanceUUIDAndInfrastructureID : Writing data failed ", ex.ToString & " " & strSQLCmd)
                    Return False
                End Try

            ElseIf SelectedDatabaseType = DatabaseType.MYSQL Then

                strSQLCmd = "Update vmInfrastructureDevice set ConfiguredOS = @ConfiguredOS" &
                    ", RunningOS = @RunningOS" &
                    ", SnapShotState = " & CStr(iSnapShotState) &
                    ", GuestState = @GuestState" &
                    ", GuestToolsState = @GuestToolsState" &
                    ", GuestToolsVersion = @GuestToolsVersion" &
                    ", Hostname = @Hostname" &
                    ", PowerState = @PowerState" &
                    ", IPAddresses = @IPAddresses" &
                    ", vmPath = @vmPath" &
                    ", GuestHWVersion=" & vDevice.GuestHWVersion &
                    ", NumCPU=" & vDevice.NumCPU &
                    ", MemoryMB=" & vDevice.MemoryMB &
                    ", Name=@Name" &
                    " where vmInstanceUUID = @vmInstanceUUID and vmInfrastructureID =@vmInfrastructureID"
                ' The MySQL branch uses the same @name placeholders, which MySqlCommand resolves
                ' like SqlCommand does.
                Try
                    Using connection = New MySqlConnection(mConnectionsString)

                        connection.Open()

                        Using command As New MySqlCommand(strSQLCmd, connection)
                            command.Parameters.AddWithValue("@ConfiguredOS", If(vDevice.ConfiguredOS, ""))
                            command.Parameters.AddWithValue("@RunningOS", If(vDevice.RunningOS, ""))
                            command.Parameters.AddWithValue("@GuestState", If(vDevice.GuestState, ""))
                            command.Parameters.AddWithValue("@GuestToolsState", vDevice.GuestToolsState)
                            command.Parameters.AddWithValue("@GuestToolsVersion", If(vDevice.GuestToolsVersion, ""))
                            command.Parameters.AddWithValue("@Hostname", If(vDevice.Hostname, ""))
                            command.Parameters.AddWithValue("@PowerState", If(vDevice.PowerState, ""))
                            command.Parameters.AddWithValue("@IPAddresses", If(IPAddressesString, ""))
                            command.Parameters.AddWithValue("@vmPath", If(vDevice.vmPath, ""))
                            command.Parameters.AddWithValue("@Name", If(vDevice.Name, ""))
                            command.Parameters.AddWithValue("@vmInstanceUUID", vDevice.vmInstanceUUID)
                            command.Parameters.AddWithValue("@vmInfrastructureID", vDevice.vmInfrastructureID)
                            command.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True

                Catch ex As Exception

                    ' Unlike the SQL Server branch, a MySQL failure is reported only when
                    ' debugging is on; otherwise it just returns False.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("vmUpdatevmInfrastructureDeviceByInstanceUUIDAndInfrastructureID", ex.ToString & " sqlString " & strSQLCmd)
                    End If
                    Return False
                End Try

            End If

        Catch ex As Exception
            ' Catches anything thrown outside the database calls, such as a Nothing IPAddresses
            ' list, and turns it into False without logging.
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Links an inventory VM row to a DeviceID by writing that ID into the row found by instance
    ''' UUID and infrastructure ID. All three identifiers must be non-empty, or it returns False
    ''' before touching the database. As with the full update, True means the statement ran, not
    ''' that a row changed.
    ''' </summary>
    Public Function vmMapvmInfrastructureDeviceToDeviceID(vDevice As vmInfrastructureDevice) As Boolean
        Try
            Dim strSQLCmd As String
            Dim iSnapShotState As Integer = 0
            Dim IPAddressesString As String = ""
            Dim DeviceID As String = ""

            If IsNothing(vDevice) Then
                Return False
            End If

            ' DeviceID is checked first because it is the value being written; an empty one would
            ' look the same as the unmapped state that vmRemoveMappingvmInfrastructureDevice
            ' writes.
            If String.IsNullOrEmpty(vDevice.DeviceID) Then
                Return False
            End If

            If String.IsNullOrEmpty(vDevice.vmInstanceUUID) Then
                Return False
            End If

            If String.IsNullOrEmpty(vDevice.vmInfrastructureID) Then
                Return False
            End If

            If vDevice.GuestSnapshots = True Then
                iSnapShotState = 1
            Else
                iSnapShotState = 0
            End If

            If vDevice.IPAddresses.Count > 1 Then
                IPAddressesString = String.Join(",", vDevice.IPAddresses.ToArray())
            ElseIf vDevice.IPAddresses.Count = 1 Then
                IPAddressesString = vDevice.IPAddresses(0)
            Else
                IPAddressesString = String.Join(",", vDevice.IPAddresses.ToArray())
            End If

            If SelectedDatabaseType = DatabaseType.MSSQL Then

                ' On SQL Server the credential link is written together with the DeviceID, and a
                ' missing DeviceCredentialID becomes an empty string.
                strSQLCmd = "Update vmInfrastructureDevice with (ROWLOCK) set DeviceID = @DeviceID" &
                    ", CredentialID = @CredentialID " &
                    " where vmInstanceUUID = @vmInstanceUUID and vmInfrastructureID =@vmInfrastructureID"

                Try

                    Using connection As New SqlConnection(mConnectionsString)

                        connection.Open()

                        Using command As New SqlCommand(strSQLCmd, connection)
                            command.Parameters.AddWithValue("@DeviceID", vDevice.DeviceID)
                            command.Parameters.AddWithValue("@CredentialID", If(vDevice.DeviceCredentialID, ""))
                            command.Parameters.AddWithValue("@vmInstanceUUID", vDevice.vmInstanceUUID)
                            command.Parameters.AddWithValue("@vmInfrastructureID", vDevice.vmInfrastructureID)
                            command.ExecuteNonQuery()
                        End Using
                    End Using

                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("vmMapvmInfrastructureDeviceToDeviceID : Writing data failed ", ex.ToString)
                    Return False
                End Try

            ElseIf SelectedDatabaseType = DatabaseType.MYSQL Then

                ' The MySQL statement sets only DeviceID, so CredentialID keeps whatever value the
                ' row already had.
                strSQLCmd = "Update vmInfrastructureDevice set DeviceID = @DeviceID " &
                    " where vmInstanceUUID = @vmInstanceUUID and vmInfrastructureID =@vmInfrastructureID"
                Try


                    Using connection = New MySqlConnection(mConnectionsString)

                        connection.Open()

                        Using command As New MySqlCommand(strSQLCmd, connection)
                            command.Parameters.AddWithValue("@DeviceID", vDevice.DeviceID)
                            command.Parameters.AddWithValue("@vmInstanceUUID", vDevice.vmInstanceUUID)
                            command.Parameters.AddWithValue("@vmInfrastructureID", vDevice.vmInfrastructureID)
                            command.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True

                Catch ex As Exception

                    ' MySQL errors are raised only when DebugDBClass is set, matching the other
                    ' MySQL branches in this class.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("vmMapvmInfrastructureDeviceToDeviceID", ex.ToString & " sqlString " & strSQLCmd)
                    End If
                    Return False

                End Try

            End If

        Catch ex As Exception
            ' Any exception from the checks or from reading IPAddresses ends here and gives False.
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Clears the link between a VM row and a device by setting DeviceID and CredentialID to empty
    ''' strings instead of NULL. The empty DeviceID is what
    ''' vmcheckIfInfrastructureDeviceIsMappedByInstanceUUID treats as "not mapped" on SQL Server.
    ''' </summary>
    Public Function vmRemoveMappingvmInfrastructureDevice(vDevice As vmInfrastructureDevice) As Boolean
        Try
            Dim strSQLCmd As String

            If IsNothing(vDevice) Then
                Return False
            End If

            ' The row is found only by the infrastructure ID and instance UUID pair, so both are
            ' required; the device's own DeviceID is not read.
            If String.IsNullOrEmpty(vDevice.vmInfrastructureID) Then
                Return False
            End If

            If String.IsNullOrEmpty(vDevice.vmInstanceUUID) Then
                Return False
            End If

            If SelectedDatabaseType = DatabaseType.MSSQL Then

                ' The empty values are literals in the SQL text, so only the two key parameters
                ' are bound.
                strSQLCmd = "Update vmInfrastructureDevice with (ROWLOCK) set DeviceID = '' , CredentialID = ''" &
                    " where vmInstanceUUID = @vmInstanceUUID and vmInfrastructureID =@vmInfrastructureID"

                Try

                    Using connection As New SqlConnection(mConnectionsString)

                        connection.Open()

                        Using command As New SqlCommand(strSQLCmd, connection)
                            command.Parameters.AddWithValue("@vmInstanceUUID", vDevice.vmInstanceUUID)
                            command.Parameters.AddWithValue("@vmInfrastructureID", vDevice.vmInfrastructureID)
                            command.ExecuteNonQuery()
                        End Using
                    End Using

                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("vmRemoveMappingvmInfrastructureDevice : Writing data failed ", ex.ToString)
                    Return False
                End Try

            ElseIf SelectedDatabaseType = DatabaseType.MYSQL Then

                ' Same statement as the SQL Server branch without the ROWLOCK hint; both columns
                ' are cleared on MySQL as well.
                strSQLCmd = "Update vmInfrastructureDevice set DeviceID = '' , CredentialID = ''" &
                    " where vmInstanceUUID = @vmInstanceUUID and vmInfrastructureID =@vmInfrastructureID"

                Try

                    Using connection = New MySqlConnection(mConnectionsString)

                        connection.Open()

                        Using command As New MySqlCommand(strSQLCmd, connection)
                            command.Parameters.AddWithValue("@vmInstanceUUID", vDevice.vmInstanceUUID)
                            command.Parameters.AddWithValue("@vmInfrastructureID", vDevice.vmInfrastructureID)
                            command.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True

                Catch ex As Exception

                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("vmRemoveMappingvmInfrastructureDevice", ex.ToString & " sqlString " & strSQLCmd)
                    End If
                    Return False

                End Try

            End If

        Catch ex As Exception
            ' Returns False for any exception outside the inner database Try blocks.
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Updates power, guest and tools state plus the snapshot flag for every row whose DeviceID
    ''' matches, so it works only on rows already mapped by vmMapvmInfrastructureDeviceToDeviceID.
    ''' If several rows share the DeviceID, all of them are updated.
    ''' </summary>
    Public Function vmUpdatevmInfrastructureDeviceGuestInfo(DeviceID As String, GuestInfo As vmGuestInfoState) As Boolean Implements LogDbClass.vmUpdatevmInfrastructureDeviceGuestInfo
        Try
            Dim iSnapShotState As Integer = 0
            Dim strSQLCmd As String

            ' An empty DeviceID is rejected because unmapped rows store '' in that column, and the
            ' UPDATE would otherwise hit all of them.
            If String.IsNullOrEmpty(DeviceID) Then
                Return False
            End If

            If IsNothing(GuestInfo) Then
                Return False
            End If

            ' vmSnapShot is turned into 1 or 0 and put into the SQL text the same way the full
            ' update does.
            If GuestInfo.vmSnapShot = True Then
                iSnapShotState = 1
            Else
                iSnapShotState = 0
            End If

            If SelectedDatabaseType = DatabaseType.MSSQL Then

                ' The status fields are bound as parameters with empty-string fallbacks, so a
                ' GuestInfo with Nothing fields still writes '' and not NULL.
                strSQLCmd = "Update vmInfrastructureDevice with (ROWLOCK) set PowerState = @PowerState, GuestState = @GuestState, GuestToolsState = @GuestToolsState, GuestToolsVersion = @GuestToolsVersion, SnapshotState = " & iSnapShotState & " where DeviceID = @DeviceID"

                Try

                    Using connection As New SqlConnection(mConnectionsString)

                        connection.Open()

                        Using command As New SqlCommand(strSQLCmd, connection)
                            command.Parameters.AddWithValue("@PowerState", If(GuestInfo.PowerState, ""))
                            command.Parameters.AddWithValue("@GuestState", If(GuestInfo.GuestState, ""))
                            command.Parameters.AddWithValue("@GuestToolsState", If(GuestInfo.GuestToolState, ""))
                            command.Parameters.AddWithValue("@GuestToolsVersion", If(GuestInfo.GuestToolsVersion, ""))
                            command.Parameters.AddWithValue("@DeviceID", DeviceID)
                            command.ExecuteNonQuery()
                        End Using
                    End Using

                    Return True
                Catch ex As Exception
                    ' The event text names vmUpdatevmInfrastructureDevice, not this method's full
                    ' name, so log searches must use that shorter label.
                    RaiseEvent LogDBError("vmUpdatevmInfrastructureDevice : Writing data failed ", ex.ToString)
                    Return False
                End Try

            ElseIf SelectedDatabaseType = DatabaseType.MYSQL Then

                ' MySQL form of the same update, differing only in the missing ROWLOCK hint.
                strSQLCmd = "Update vmInfrastructureDevice set PowerState = @PowerState, GuestState = @GuestState, GuestToolsState = @GuestToolsState, GuestToolsVersion = @GuestToolsVersion, SnapshotState = " & iSnapShotState & " where DeviceID = @DeviceID"
                Try
                    Using connection = New MySqlConnection(mConnectionsString)

                        connection.Open()

                        Using command As New MySqlCommand(strSQLCmd, connection)
                            command.Parameters.AddWithValue("@PowerState", If(GuestInfo.PowerState, ""))
                            command.Parameters.AddWithValue("@GuestState", If(GuestInfo.GuestState, ""))
                            command.Parameters.AddWithValue("@GuestToolsState", If(GuestInfo.GuestToolState, ""))
                            command.Parameters.AddWithValue("@GuestToolsVersion", If(GuestInfo.GuestToolsVersion, ""))
                            command.Parameters.AddWithValue("@DeviceID", DeviceID)
                            command.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True

                Catch ex As Exception

                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("vmUpdatevmInfrastructureDevice", ex.ToString & " sqlString " & strSQLCmd)
                    End If
                    Return False
                End Try

            End If


        Catch ex As Exception
            ' Ends any error not caught by the inner blocks with False and no log entry.
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Reports whether a VM, identified only by its instance UUID, is mapped to a device. Status
    ''' tells whether the check gave an answer and StatusText carries the answer as "TRUE" or
    ''' "FALSE", so callers must read both. If the database type matches neither branch, Nothing is
    ''' returned instead of a result object.
    ''' </summary>
    Public Function vmcheckIfInfrastructureDeviceIsMappedByInstanceUUID(ByVal InstanceUUID As String) As VMActionResult

        Dim dsRecords As New DataSet
        Dim strSQLCmd As String
        Dim resultCheckIfDeviceExists As New VMActionResult

        Try
            ' A missing UUID gives Status False with a descriptive text, and the database is not
            ' queried.
            If String.IsNullOrEmpty(InstanceUUID) = True Then
                resultCheckIfDeviceExists.Status = False
                resultCheckIfDeviceExists.StatusText = "Missing InstanceUUID"
                Return resultCheckIfDeviceExists
            End If
            ' This method branches on mDBDatabaseType, while the update methods above use
            ' SelectedDatabaseType.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                strSQLCmd = "Select DeviceID, vmInfrastructureID, vmInstanceUUID from vmInfrastructureDevice where vmInstanceUUID = @vmInstanceUUID"

                Try
                    Using connection As New SqlConnection(mConnectionsString)
                        connection.Open()

                        Using command As New SqlCommand(strSQLCmd, connection)
                            command.Parameters.AddWithValue("@vmInstanceUUID", InstanceUUID)

                            Using dbAdapter As New SqlDataAdapter()
                                dbAdapter.SelectCommand = command
                                dbAdapter.Fill(dsRecords)

                                ' On SQL Server a row counts as mapped only if its first column,
                                ' DeviceID, is neither DBNull nor empty. For example, exactly one
                                ' row with DeviceID "" gives Status True and "FALSE".
                                If IsNothing(dsRecords.Tables(0).Rows) = False Then
                                    ' Exactly one matching row is required; zero rows or duplicate
                                    ' rows for the same UUID give Status False, which marks the
                                    ' result as not decisive.
                                    If dsRecords.Tables(0).Rows.Count = 1 Then
                                        If IsDBNull(dsRecords.Tables(0).Rows(0).Item(0)) = False Then
                                            ' CStr is safe here only because the DBNull case was
                                            ' already ruled out by the check above.
                                            If String.IsNullOrEmpty(CStr(dsRecords.Tables(0).Rows(0).Item(0))) = False Then
                                                resultCheckIfDeviceExists.Status = True
                                                resultCheckIfDeviceExists.StatusText = "TRUE"
                                                Return resultCheckIfDeviceExists
                                            Else
                                                resultCheckIfDeviceExists.Status = True
                                                resultCheckIfDeviceExists.StatusText = "FALSE"
                                                Return resultCheckIfDeviceExists
                                            End If
                                        Else
                                            resultCheckIfDeviceExists.Status = True
                                            resultCheckIfDeviceExists.StatusText = "FALSE"
                                            Return resultCheckIfDeviceExists
                                        End If
                                    Else
                                        ' Status False here covers both the not-found and the
                                        ' ambiguous case, so callers cannot tell them apart from
                                        ' the result alone.
                                        resultCheckIfDeviceExists.Status = False
                                        resultCheckIfDeviceExists.StatusText = "FALSE"
                                        Return resultCheckIfDeviceExists
                                    End If
                                End If

                            End Using
                        End Using
                    End Using

                    ' Reached only when the Rows check above fails; it reports a failed query.
                    resultCheckIfDeviceExists.Status = False
                    resultCheckIfDeviceExists.StatusText = "Failed Database Query - vmcheckIfInfrastructureDeviceIsMappedByInstanceUUID"
                    Return resultCheckIfDeviceExists

                Catch ex As Exception
                    ' The SQL Server branch always raises the error event and also puts the
                    ' exception message into StatusText.
                    RaiseEvent LogDBError("vmcheckIfInfrastructureDeviceIsMappedByInstanceUUID : reading data failed ", ex.ToString)

                    resultCheckIfDeviceExists.Status = False
                    resultCheckIfDeviceExists.StatusText = "Failed Database Query - vmcheckIfInfrastructureDeviceIsMappedByInstanceUUID" & " " & ex.Message.ToString
                    Return resultCheckIfDeviceExists

                Finally
                    ' Runs after any of the Return statements above, so the DataSet reference is
                    ' cleared on every path out of this branch.
                    dsRecords = Nothing
                End Try

            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then

                strSQLCmd = "Select DeviceID, vmInfrastructureID, vmInstanceUUID from vmInfrastructureDevice where vmInstanceUUID = @vmInstanceUUID"

                Try

                    Using connection = New MySqlConnection(mConnectionsString)
                        connection.Open()

                        Using command As New MySqlCommand(strSQLCmd, connection)
                            command.Parameters.AddWithValue("@vmInstanceUUID", InstanceUUID)

                            Using dbAdapter As New MySqlDataAdapter()
                                dbAdapter.SelectCommand = command
                                dbAdapter.Fill(dsRecords)

                                If IsNothing(dsRecords.Tables(0).Rows) = False Then
                                    ' On MySQL one matching row alone means mapped; the DeviceID
                                    ' value is not checked, so a row cleared by
                                    ' vmRemoveMappingvmInfrastructureDevice still gives "TRUE".
                                    If dsRecords.Tables(0).Rows.Count = 1 Then
                                        resultCheckIfDeviceExists.Status = True
                                        resultCheckIfDeviceExists.StatusText = "TRUE"
                                        Return resultCheckIfDeviceExists
                                    End If
                                    ' Zero rows or several rows give Status True with "FALSE",
                                    ' unlike the SQL Server branch, which returns Status False for
                                    ' those counts.
                                    resultCheckIfDeviceExists.Status = True
                                    resultCheckIfDeviceExists.StatusText = "FALSE"
                                    Return resultCheckIfDeviceExists
                                End If
                                resultCheckIfDeviceExists.Status = True
                                resultCheckIfDeviceExists.StatusText = "FALSE"
                                Return resultCheckIfDeviceExists

                            End Using
                        End Using
                    End Using

                Catch ex As Exception

                    ' As in the other MySQL paths, the event is raised only in debug mode, and
                    ' here only the message is logged, without the stack trace.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("vmcheckIfInfrastructureDeviceIsMappedByInstanceUUID", ex.Message)
                    End If

                    resultCheckIfDeviceExists.Status = False
                    resultCheckIfDeviceExists.StatusText = "Failed Database Query - vmcheckIfInfrastructureDeviceIsMappedByInstanceUUID" & " " & ex.Message.ToString
                    Return resultCheckIfDeviceExists
                End Try
            End If


            ' Reached only when the database type matches neither branch; callers must handle a
            ' Nothing result.
            Return Nothing

        Catch ex As Exception
            ' Catches errors outside the database Try blocks and still returns a result object
            ' with Status False.
            resultCheckIfDeviceExists.Status = False
            resultCheckIfDeviceExists.StatusText = "Error in vmcheckIfInfrastructureDeviceIsMappedByInstanceUUID" & " " & ex.Message.ToString
            Return resultCheckIfDeviceExists

        End Try

    End Function

End Class
