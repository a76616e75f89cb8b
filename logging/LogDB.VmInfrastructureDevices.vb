' Stores and reads virtual-machine platform settings and the VM device rows found on those
' platforms, against either SQL Server or MySQL. Each public method checks the active database
' type and then runs the same SQL through the matching ADO.NET provider. Each call opens a fresh
' connection from mConnectionsString and disposes it with Using. Device rows are keyed either by
' DeviceID or by the vmInfrastructureID plus vmInstanceUUID pair, and can be deleted outright or
' flagged and unflagged through the MarkedForDelete column. Failures come back as Nothing or False
' rather than as exceptions, and some are also reported through the LogDBError event.
Imports PelbeVel
Imports System.Runtime.CompilerServices
Imports mdInterface


Partial Public Class LogDB
    Implements mdInterface.LogDbClass


    ''' <summary>
    ''' Reads every configured virtual-machine platform. Returns a new list, which may be empty,
    ''' when the query succeeds. Returns Nothing when the read fails or the database type is
    ''' unrecognised.
    ''' </summary>
    Public Function vmgetAllInfrastructureConfigurations() As List(Of vmInfrastructureConfiguration)


        ' The list is filled only inside the branch for the active database, and on success that
        ' same instance is handed to the caller.
        Dim tVMInfrastructureList As New List(Of vmInfrastructureConfiguration)

        Dim sql As String
        ' Fill creates Tables(0) with columns in the order named in the select, and the dr(0) to
        ' dr(5) indexes below depend on that order.
        Dim myDS As New DataSet()
        Try

            ' Only MSSQL and MYSQL are handled; any other value of mDBDatabaseType skips both
            ' branches and reaches the Return Nothing near the end.
            If mDBDatabaseType = DatabaseType.MSSQL Then

                ' There is no WHERE clause, so every row is returned, disabled ones included; the
                ' caller has to filter on Enabled.
                sql = "Select vmInfrastructureID,Hostname,CredentialID,vmInfrastructureType,Description,Enabled from vmInfrastructureConfiguration"

                Try

                    ' A new connection is made for each call, and Using closes it even when Fill
                    ' or the row mapping throws.
                    Using dbcon As New SqlClient.SqlConnection(mConnectionsString)
                        dbcon.Open()
                        Using command As New SqlClient.SqlCommand(sql, dbcon)
                            Using da As New SqlClient.SqlDataAdapter
                                da.SelectCommand = command
                                ' Fill runs on the connection already opened above and puts the
                                ' rows in myDS.Tables(0); an empty table means zero loop passes
                                ' and an empty list is returned.
                                da.Fill(myDS)
                                If IsNothing(myDS.Tables(0).Rows.Count) Then
                                Else

                                    For Each dr As DataRow In myDS.Tables(0).Rows
                                        Dim tVMInfrastructure As New vmInfrastructureConfiguration
                                        ' ID, hostname and credential ID are kept as text through
                                        ' ToString, so a DBNull in any of these columns becomes an
                                        ' empty string rather than an error.
                                        tVMInfrastructure.vmInfrastructureID = dr(0).ToString
                                        tVMInfrastructure.Hostname = dr(1).ToString
                                        tVMInfrastructure.vmCredentialID = dr(2).ToString

                                        ' The stored integer picks the platform: 1 is an ESXi
                                        ' host, 2 is vCenter, 3 is Hyper-V and 4 is Proxmox VE.
                                        ' Any other number matches no Case and leaves
                                        ' vmInfrastructureType as a new object has it. A DBNull
                                        ' here makes CInt throw, which ends the whole read in the
                                        ' Catch below with Nothing.
                                        Select Case CInt(dr(3))
                                            Case 1
                                                tVMInfrastructure.vmInfrastructureType = PelbeVel.vmInfrastructureType.VMwareESXi
                                            Case 2
                                                tVMInfrastructure.vmInfrastructureType = PelbeVel.vmInfrastructureType.VMwareVirtualCenter
                                            Case 3
                                                tVMInfrastructure.vmInfrastructureType = PelbeVel.vmInfrastructureType.MicrosoftHyperV
                                            Case 4
                                                tVMInfrastructure.vmInfrastructureType = PelbeVel.vmInfrastructureType.ProxmoxVE
                                        End Select
                                        tVMInfrastructure.Description = dr(4).ToString
                                        ' Enabled becomes True only for 1 and becomes False for 0
                                        ' or DBNull. Any other number matches no Case and leaves
                                        ' Enabled as the new object has it.
                                        If Not IsDBNull(dr(5)) Then
                                            Select Case CInt(dr(5))
                                                Case 0
                                                    tVMInfrastructure.Enabled = False
                                                Case 1
                                                    tVMInfrastructure.Enabled = True
                                            End Select
                                        Else
                                            tVMInfrastructure.Enabled = False
                                        End If

                                        tVMInfrastructureList.Add(tVMInfrastructure)

                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                    ' The list reference is taken as the return value before the Finally block
                    ' runs, so clearing the locals there does not empty what the caller receives.
                    Return tVMInfrastructureList

                Catch ex As Exception
                    ' The full exception text, stack trace included, goes to LogDBError, and any
                    ' rows mapped before the failure are dropped.
                    RaiseEvent LogDBError("getAllvmInfrastructureConfigurations : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    tVMInfrastructureList = Nothing
                    myDS = Nothing
                End Try
            End If

            ' The MySQL branch sends the same column list through the MySql.Data provider, so its
            ' row indexes and type mapping have to stay in step with the MSSQL branch.
            If mDBDatabaseType = DatabaseType.MYSQL Then

                sql = "Select vmInfrastructureID,Hostname,CredentialID,vmInfrastructureType,Description,Enabled from vmInfrastructureConfiguration"

                Try

                    ' This is the same connection pattern as above: a new MySqlConnection per
                    ' call, closed by Using on every exit path.
                    Using dbcon As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        dbcon.Open()
                        Using command As New MySql.Data.MySqlClient.MySqlCommand(sql, dbcon)
                            Using da As New MySql.Data.MySqlClient.MySqlDataAdapter
                                da.SelectCommand = command
                                da.Fill(myDS)
                                If IsNothing(myDS.Tables(0).Rows.Count) Then
                                Else

                                    For Each dr As DataRow In myDS.Tables(0).Rows
                                        Dim tVMInfrastructure As New vmInfrastructureConfiguration
                                        tVMInfrastructure.vmInfrastructureID = dr(0).ToString
                                        tVMInfrastructure.Hostname = dr(1).ToString
                                        tVMInfrastructure.vmCredentialID = dr(2).ToString

                                        Select Case CInt(dr(3))
                                            Case 1
                                                tVMInfrastructure.vmInfrastructureType = PelbeVel.vmInfrastructureType.VMwareESXi
                                            Case 2
                                                tVMInfrastructure.vmInfrastructureType = PelbeVel.vmInfrastructureType.VMwareVirtualCenter
                                            Case 3
                                                tVMInfrastructure.vmInfrastructureType = PelbeVel.vmInfrastructureType.MicrosoftHyperV
                                            Case 4
                                                tVMInfrastructure.vmInfrastructureType = PelbeVel.vmInfrastructureType.ProxmoxVE
                                        End Select
                                        tVMInfrastructure.Description = dr(4).ToString
                                        ' This is the one-line form of the Enabled mapping.
                                        ' AndAlso skips CInt when the column is DBNull, so DBNull,
                                        ' 0 or any number other than 1 gives False.
                                        tVMInfrastructure.Enabled = Not IsDBNull(dr(5)) AndAlso CInt(dr(5)) = 1

                                        tVMInfrastructureList.Add(tVMInfrastructure)

                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                    Return tVMInfrastructureList

                Catch ex As Exception
                    ' MySQL failures raise LogDBError every time, as the MSSQL branch does.
                    RaiseEvent LogDBError("getAllvmInfrastructureConfigurations : reading data failed ", ex.ToString)
                    ' As in the MSSQL branch, a failure here returns Nothing rather than the rows
                    ' already mapped.
                    Return Nothing
                End Try
            End If

            ' This line is reached only when the database type is neither MSSQL nor MYSQL.
            Return Nothing

        Catch ex As Exception
            ' An exception outside the inner Try blocks also yields Nothing, and here LogDBError
            ' is not raised.
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Inserts one row per call and makes no lookup for an existing DeviceID first. It returns True
    ''' once the INSERT runs without error. It returns False for a Nothing device or a failed write.
    ''' An unhandled database type falls past both branches to End Function, which returns the
    ''' Boolean default False.
    ''' </summary>
    Public Function vmAddInfrastructureDevice(vmDevice As vmInfrastructureDevice) As Boolean

        Dim IPString As String = ""

        Try

            If IsNothing(vmDevice) Then Return False

            If vmDevice.IPAddresses.Count > 1 Then
                IPString = String.Join(",", vmDevice.IPAddresses.ToArray)
            ElseIf vmDevice.IPAddresses.Count = 1 Then
                IPString = vmDevice.IPAddresses(0)
            Else
                IPString = ""
            End If

            ' Both branches build the same 17 parameter names, and each name in the SQL text must
            ' match its AddWithValue call exactly, or the provider rejects the command.
            If mDBDatabaseType = DatabaseType.MSSQL Then

                Dim sql = "INSERT INTO vmInfrastructureDevice (DeviceID, vmInfrastructureID, vmInstanceUUID, CredentialID, Hostname, IPAddresses, ConfiguredOS, RunningOS, PowerState, GuestState, GuestToolsState, GuestToolsVersion, vmPath, GuestHWVersion, NumCPU, MemoryMB, Name) VALUES (@DeviceID, @vmInfrastructureID, @vmInstanceUUID, @CredentialID, @Hostname, @IPAddresses, @ConfiguredOS, @RunningOS, @PowerState, @GuestState, @GuestToolsState, @GuestToolsVersion, @vmPath, @GuestHWVersion, @NumCPU, @MemoryMB, @Name)"


                Try

                    ' The connection is opened before the command is built, and Using disposes
                    ' both, whether ExecuteNonQuery succeeds or throws.
                    Using dbcon As New SqlClient.SqlConnection(mConnectionsString)
                        dbcon.Open()
                        Using command As New SqlClient.SqlCommand()
                            command.Connection = dbcon
                            command.CommandText = sql
                            ' If(x, "") sends an empty string in place of Nothing, so text columns
                            ' receive "" instead of a database null.
                            command.Parameters.AddWithValue("@DeviceID", If(vmDevice.DeviceID, ""))
                            command.Parameters.AddWithValue("@vmInfrastructureID", If(vmDevice.vmInfrastructureID, ""))
                            command.Parameters.AddWithValue("@vmInstanceUUID", If(vmDevice.vmInstanceUUID, ""))
                            command.Parameters.AddWithValue("@CredentialID", If(vmDevice.DeviceCredentialID, ""))
                            command.Parameters.AddWithValue("@Hostname", If(vmDevice.Hostname, ""))
                            command.Parameters.AddWithValue("@IPAddresses", If(IPString, ""))
                            command.Parameters.AddWithValue("@ConfiguredOS", If(vmDevice.ConfiguredOS, ""))
                            command.Parameters.AddWithValue("@RunningOS", If(vmDevice.RunningOS, ""))
                            command.Parameters.AddWithValue("@PowerState", If(vmDevice.PowerState, ""))
                            command.Parameters.AddWithValue("@GuestState", If(vmDevice.GuestState, ""))
                            ' GuestToolsState is converted to text with CStr before the same
                            ' Nothing fallback is applied.
                            command.Parameters.AddWithValue("@GuestToolsState", If(CStr(vmDevice.GuestToolsState), ""))
                            command.Parameters.AddWithValue("@GuestToolsVersion", If(vmDevice.GuestToolsVersion, ""))
                            command.Parameters.AddWithValue("@vmPath", If(vmDevice.vmPath, ""))
                            ' The three numeric values have no fallback, and AddWithValue infers
                            ' each parameter's database type from the runtime value.
                            command.Parameters.AddWithValue("@GuestHWVersion", vmDevice.GuestHWVersion)
                            command.Parameters.AddWithValue("@NumCPU", vmDevice.NumCPU)
                            command.Parameters.AddWithValue("@MemoryMB", vmDevice.MemoryMB)
                            command.Parameters.AddWithValue("@Name", If(vmDevice.Name, ""))
                            command.ExecuteNonQuery()
                        End Using
                    End Using

                    ' True only means the INSERT ran without throwing.
                    Return True

                Catch ex As Exception
                    ' Only the exception message is reported, not the stack trace. It is raised
                    ' here whatever DebugDBClass holds.
                    RaiseEvent LogDBError("vmAddInfrastructureDevice : Writing data failed ", ex.Message)
                    Return False
                End Try

            End If

            ' This branch mirrors the MSSQL one column for column, so any change to the column
            ' list or parameters has to be made in both.
            If mDBDatabaseType = DatabaseType.MYSQL Then

                Dim sql = "INSERT INTO vmInfrastructureDevice (DeviceID, vmInfrastructureID, vmInstanceUUID, CredentialID, Hostname, IPAddresses, ConfiguredOS, RunningOS, PowerState, GuestState, GuestToolsState, GuestToolsVersion, vmPath, GuestHWVersion, NumCPU, MemoryMB, Name) VALUES (@DeviceID, @vmInfrastructureID, @vmInstanceUUID, @CredentialID, @Hostname, @IPAddresses, @ConfiguredOS, @RunningOS, @PowerState, @GuestState, @GuestToolsState, @GuestToolsVersion, @vmPath, @GuestHWVersion, @NumCPU, @MemoryMB, @Name)"


                Try

                    ' A new MySqlConnection is used for each insert and is closed by Using on
                    ' every exit path.
                    Using dbcon As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        dbcon.Open()
                        Using command As New MySql.Data.MySqlClient.MySqlCommand()
                            command.Connection = dbcon
                            command.CommandText = sql
                            command.Parameters.AddWithValue("@DeviceID", If(vmDevice.DeviceID, ""))
                            command.Parameters.AddWithValue("@vmInfrastructureID", If(vmDevice.vmInfrastructureID, ""))
                            command.Parameters.AddWithValue("@vmInstanceUUID", If(vmDevice.vmInstanceUUID, ""))
                            command.Parameters.AddWithValue("@CredentialID", If(vmDevice.DeviceCredentialID, ""))
                            command.Parameters.AddWithValue("@Hostname", If(vmDevice.Hostname, ""))
                            command.Parameters.AddWithValue("@IPAddresses", If(IPString, ""))
                            command.Parameters.AddWithValue("@ConfiguredOS", If(vmDevice.ConfiguredOS, ""))
                            command.Parameters.AddWithValue("@RunningOS", If(vmDevice.RunningOS, ""))
                            command.Parameters.AddWithValue("@PowerState", If(vmDevice.PowerState, ""))
                            command.Parameters.AddWithValue("@GuestState", If(vmDevice.GuestState, ""))
                            command.Parameters.AddWithValue("@GuestToolsState", If(CStr(vmDevice.GuestToolsState), ""))
                            command.Parameters.AddWithValue("@GuestToolsVersion", If(vmDevice.GuestToolsVersion, ""))
                            command.Parameters.AddWithValue("@vmPath", If(vmDevice.vmPath, ""))
                            command.Parameters.AddWithValue("@GuestHWVersion", vmDevice.GuestHWVersion)
                            command.Parameters.AddWithValue("@NumCPU", vmDevice.NumCPU)
                            command.Parameters.AddWithValue("@MemoryMB", vmDevice.MemoryMB)
                            command.Parameters.AddWithValue("@Name", If(vmDevice.Name, ""))
                            command.ExecuteNonQuery()
                        End Using
                    End Using

                    Return True

                Catch ex As Exception
                    ' This MySQL insert failure is raised unconditionally, like the MSSQL branch;
                    ' the delete and mark methods below raise MySQL failures only when
                    ' DebugDBClass is set.
                    RaiseEvent LogDBError("vmAddInfrastructureDevice : Writing data failed ", ex.Message)
                    Return False
                End Try

            End If

        Catch ex As Exception
            ' Exceptions outside the inner Try blocks, such as a Nothing IPAddresses list, are
            ' reported only when DebugDBClass is set.
            If DebugDBClass Then RaiseEvent LogDBError("vmAddInfrastructureDevice ", ex.Message)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Removes every row whose DeviceID equals the argument. A null or empty ID returns False
    ''' before any connection is opened.
    ''' </summary>
    Public Function vmDeleteInfrastructureDevice(DeviceID As String) As Boolean
        Try
            If String.IsNullOrEmpty(DeviceID) Then Return False

            ' The branch is chosen here by SelectedDatabaseType, not by the mDBDatabaseType field
            ' that the read and insert methods above test.
            If SelectedDatabaseType = DatabaseType.MSSQL Then

                Dim sql = "Delete from vmInfrastructureDevice where DeviceID = @DeviceID"

                Try

                    Using dbcon As New SqlClient.SqlConnection(mConnectionsString)
                        dbcon.Open()

                        ' This repeats the guard at the top of the method, and with that guard in
                        ' place the Else path below is not reached.
                        If Not String.IsNullOrEmpty(DeviceID) Then
                            Using command As New SqlClient.SqlCommand(sql, dbcon)
                                command.Parameters.AddWithValue("@DeviceID", DeviceID)

                                command.ExecuteNonQuery()

                            End Using
                        Else
                            Return False
                        End If

                    End Using

                    ' True is returned once the DELETE runs, even when no row had that DeviceID.
                    Return True

                Catch ex As Exception
                    ' MSSQL errors are always raised, while the MySQL branch below raises only
                    ' when DebugDBClass is set; both return False.
                    RaiseEvent LogDBError("vmDeleteInfrastructureDevice : reading data failed ", ex.Message)
                    Return False
                End Try

            End If

            ' This branch runs the same DELETE text through the MySQL provider with the same
            ' parameter name.
            If SelectedDatabaseType = DatabaseType.MYSQL Then

                Dim sql = "Delete from vmInfrastructureDevice where DeviceID = @DeviceID"

                Try

                    Using dbcon As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        dbcon.Open()

                        If Not String.IsNullOrEmpty(DeviceID) Then
                            Using command As New MySql.Data.MySqlClient.MySqlCommand(sql, dbcon)
                                command.Parameters.AddWithValue("@DeviceID", DeviceID)

                                command.ExecuteNonQuery()

                            End Using
                        Else
                            Return False
                        End If

                    End Using

                    Return True

                Catch ex As Exception
                    If DebugDBClass Then RaiseEvent LogDBError("vmDeleteInfrastructureDevice", ex.Message)
                    Return False
                End Try

            End If

            ' This line is reached when SelectedDatabaseType is neither MSSQL nor MYSQL.
            Return False

        Catch ex As Exception
            ' Unexpected errors outside the inner Try end here as False, with no event raised.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes rows matching both the platform ID and the VM instance UUID, so the same UUID
    ''' recorded under another platform is left in place. Both arguments must be non-empty, or the
    ''' method returns False without touching the database.
    ''' </summary>
    Public Function vmDeleteInfrastructureDeviceByvmInstanceUUID(vmInfrastructureID As String, vmInstanceUUID As String) As Boolean
        Try
            If String.IsNullOrEmpty(vmInstanceUUID) Then Return False
            If String.IsNullOrEmpty(vmInfrastructureID) Then Return False

            If SelectedDatabaseType = DatabaseType.MSSQL Then

                ' Both conditions are joined with AND, so a row must match the platform and the
                ' UUID at once to be removed.
                Dim sql = "Delete from vmInfrastructureDevice where vmInfrastructureID = @vmInfrastructureID and vmInstanceUUID = @vmInstanceUUID"

                Try

                    Using dbcon As New SqlClient.SqlConnection(mConnectionsString)
                        dbcon.Open()

                        Using command As New SqlClient.SqlCommand(sql, dbcon)
                            command.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            command.Parameters.AddWithValue("@vmInstanceUUID", vmInstanceUUID)

                            command.ExecuteNonQuery()

                        End Using

                    End Using

                    ' As with the delete by DeviceID, True only means no exception; a pair that
                    ' matches no row still gives True.
                    Return True

                Catch ex As Exception
                    RaiseEvent LogDBError("vmDeleteInfrastructureDeviceByvmInstanceUUID : reading data failed ", ex.Message)
                    Return False
                End Try

            End If

            ' This is the MySQL twin of the branch above, using the same SQL text and parameters
            ' through the MySql.Data provider.
            If SelectedDatabaseType = DatabaseType.MYSQL Then

                Dim sql = "Delete from vmInfrastructureDevice where vmInfrastructureID = @vmInfrastructureID and vmInstanceUUID = @vmInstanceUUID"

                Try

                    Using dbcon As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        dbcon.Open()

                        Using command As New MySql.Data.MySqlClient.MySqlCommand(sql, dbcon)
                            command.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            command.Parameters.AddWithValue("@vmInstanceUUID", vmInstanceUUID)

                            command.ExecuteNonQuery()

                        End Using

                    End Using

                    Return True

                Catch ex As Exception
                    ' Here the failure is raised only when DebugDBClass is set, unlike the MSSQL
                    ' branch, which always raises.
                    If DebugDBClass Then RaiseEvent LogDBError("vmDeleteInfrastructureDeviceByvmInstanceUUID", ex.Message)
                    Return False
                End Try

            End If

            Return False

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets MarkedForDelete to 1 on rows matching the platform ID and instance UUID and leaves them
    ''' in the table. The method below sets the flag back to 0 with the same keys, and only the two
    ''' Delete methods actually remove rows.
    ''' </summary>
    Public Function vmMarkForDeleteInfrastructureDeviceByvmInstanceUUID(vmInfrastructureID As String, vmInstanceUUID As String) As Boolean
        Try
            If String.IsNullOrEmpty(vmInstanceUUID) Then Return False
            If String.IsNullOrEmpty(vmInfrastructureID) Then Return False

            If SelectedDatabaseType = DatabaseType.MSSQL Then

                ' WITH (ROWLOCK) asks SQL Server to take row-level locks for this update; the
                ' MySQL statement below carries no hint, and that is the only difference between
                ' the two.
                Dim sql = "Update vmInfrastructureDevice with (ROWLOCK) set MarkedForDelete = 1 where vmInfrastructureID = @vmInfrastructureID and vmInstanceUUID = @vmInstanceUUID"

                Try

                    Using dbcon As New SqlClient.SqlConnection(mConnectionsString)
                        dbcon.Open()

                        Using command As New SqlClient.SqlCommand(sql, dbcon)
                            command.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            command.Parameters.AddWithValue("@vmInstanceUUID", vmInstanceUUID)

                            command.ExecuteNonQuery()

                        End Using

                    End Using

                    ' True is returned even when no row matched, because the count of updated rows
                    ' is not checked.
                    Return True

                Catch ex As Exception
                    RaiseEvent LogDBError("vmMarkForDeleteInfrastructureDeviceByvmInstanceUUID : reading data failed ", ex.Message)
                    Return False
                End Try

            End If

            ' The same flag update runs through the MySQL provider, without the table hint.
            If SelectedDatabaseType = DatabaseType.MYSQL Then

                Dim sql = "Update vmInfrastructureDevice set MarkedForDelete = 1 where vmInfrastructureID = @vmInfrastructureID and vmInstanceUUID = @vmInstanceUUID"

                Try

                    Using dbcon As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        dbcon.Open()

                        Using command As New MySql.Data.MySqlClient.MySqlCommand(sql, dbcon)
                            command.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            command.Parameters.AddWithValue("@vmInstanceUUID", vmInstanceUUID)

                            command.ExecuteNonQuery()

                        End Using

                    End Using

                    Return True

                Catch ex As Exception
                    ' This failure is raised only in debug mode; otherwise the caller learns of it
                    ' solely through the False result.
                    If DebugDBClass Then RaiseEvent LogDBError("vmMarkForDeleteInfrastructureDeviceByvmInstanceUUID", ex.Message)
                    Return False
                End Try

            End If

            ' This line is reached when SelectedDatabaseType matches neither handled database.
            Return False

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Clears the flag set by vmMarkForDeleteInfrastructureDeviceByvmInstanceUUID by writing 0
    ''' under the same keys, with the same empty-argument guards and the same True or False rules.
    ''' </summary>
    Public Function vmRemoveMarkForDeleteInfrastructureDeviceByvmInstanceUUID(vmInfrastructureID As String, vmInstanceUUID As String) As Boolean
        Try
            If String.IsNullOrEmpty(vmInstanceUUID) Then Return False
            If String.IsNullOrEmpty(vmInfrastructureID) Then Return False

            If SelectedDatabaseType = DatabaseType.MSSQL Then

                ' This carries the same row-lock hint as the marking update, so both flag changes
                ' lock the same way on SQL Server.
                Dim sql = "Update vmInfrastructureDevice with (ROWLOCK) set MarkedForDelete = 0 where vmInfrastructureID = @vmInfrastructureID and vmInstanceUUID = @vmInstanceUUID"

                Try

                    Using dbcon As New SqlClient.SqlConnection(mConnectionsString)
                        dbcon.Open()

                        Using command As New SqlClient.SqlCommand(sql, dbcon)
                            command.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            command.Parameters.AddWithValue("@vmInstanceUUID", vmInstanceUUID)

                            command.ExecuteNonQuery()

                        End Using

                    End Using

                    Return True

                Catch ex As Exception
                    RaiseEvent LogDBError("vmRemoveMarkForDeleteInfrastructureDeviceByvmInstanceUUID : reading data failed ", ex.Message)
                    Return False
                End Try

            End If

            ' The MySQL branch writes 0 with no table hint, mirroring the marking method.
            If SelectedDatabaseType = DatabaseType.MYSQL Then

                Dim sql = "Update vmInfrastructureDevice set MarkedForDelete = 0 where vmInfrastructureID = @vmInfrastructureID and vmInstanceUUID = @vmInstanceUUID"

                Try

                    Using dbcon As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        dbcon.Open()

                        Using command As New MySql.Data.MySqlClient.MySqlCommand(sql, dbcon)
                            command.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            command.Parameters.AddWithValue("@vmInstanceUUID", vmInstanceUUID)

                            command.ExecuteNonQuery()

                        End Using

                    End Using

                    Return True

                Catch ex As Exception
                    ' MySQL failures are raised only when DebugDBClass is set; the MSSQL branch
                    ' above always raises.
                    If DebugDBClass Then RaiseEvent LogDBError("vmRemoveMarkForDeleteInfrastructureDeviceByvmInstanceUUID", ex.Message)
                    Return False
                End Try

            End If

            Return False

        Catch ex As Exception
            ' Exceptions outside the inner Try blocks become False silently, as in the other
            ' device methods.
            Return False
        End Try

    End Function

End Class
