' Reads and writes rows describing VMware-style infrastructure networks and VM snapshots, keyed by
' an infrastructure ID plus a managed-object reference (moref). Each public method picks SQL
' Server or MySQL code based on the configured database type, opens its own connection from
' mConnectionsString, runs one parameterised statement and disposes everything through nested
' Using blocks. No state is shared between calls beyond the connection string, the database type
' and the DebugDBClass flag. Failures are turned into return values (Nothing, False, or a
' VMActionResult with Status False) and, depending on the branch, reported through the LogDBError
' event.
Imports System.Data.SqlClient
Imports PelbeVel.mdSyslogFunctions
Imports MySql.Data.MySqlClient
Imports PelbeVel


Partial Public Class LogDB
    Implements mdInterface.LogDbClass


    ''' <summary>
    ''' Looks up a single network row for an infrastructure ID and network moref and maps it into a
    ''' vmNetwork. It returns Nothing when the row is missing, when the lookup is ambiguous, when
    ''' the database type matches neither branch, or when anything throws.
    ''' </summary>
    Public Function vmgetInfrastructureNetworkByVirtualInfrastructureIDAndMoref(ByVal vmInfrastructureID As String, ByVal NetworkMoref As String) As vmNetwork
        Dim ds As New DataSet
        Dim SQLCommandText As String

        Try

            ' The SQL text is identical in both branches; only the ADO.NET provider classes
            ' differ, so a change to the query has to be made in both places.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                SQLCommandText = "Select vmInfrastructureID, vmMoref, NetworkName, SwitchType from vmInfrastructureNetwork where vmInfrastructureID = @vmInfrastructureID and vmMoref = @vmMoref"
                Try
                    Using sqlConn As New SqlConnection(mConnectionsString)
                        sqlConn.Open()

                        Using cmd As New SqlCommand(SQLCommandText, sqlConn)
                            ' Null arguments are sent as empty strings rather than DBNull, so a
                            ' null moref searches for rows stored with an empty moref instead of
                            ' failing on a missing parameter value.
                            cmd.Parameters.AddWithValue("@vmInfrastructureID", If(vmInfrastructureID, ""))
                            cmd.Parameters.AddWithValue("@vmMoref", If(NetworkMoref, ""))
                            Using sda As New SqlDataAdapter
                                sda.SelectCommand = cmd
                                ' Fill puts the result set into the DataSet's first table; the
                                ' adapter opens nothing itself here because the connection is
                                ' already open.
                                sda.Fill(ds)
                                If Not IsNothing(ds.Tables(0)) Then
                                    ' Only exactly one match produces a result. For example, if
                                    ' two rows share the same ID and moref, Count is 2, this block
                                    ' is skipped and execution reaches the final Return Nothing.
                                    If ds.Tables(0).Rows.Count = 1 Then
                                        Dim drInfo As DataRow
                                        Dim retInfo As vmNetwork
                                        drInfo = ds.Tables(0).Rows(0)
                                        retInfo = New vmNetwork
                                        retInfo.vmInfrastructureID = drInfo(0).ToString
                                        retInfo.vmMoref = drInfo(1).ToString

                                        ' NetworkName and SwitchType may be NULL in the table and
                                        ' are normalised to empty strings, while the two key
                                        ' columns are converted with ToString directly.
                                        If Not IsDBNull(drInfo(2)) Then
                                            retInfo.NetworkName = drInfo(2).ToString
                                        Else
                                            retInfo.NetworkName = ""
                                        End If

                                        If Not IsDBNull(drInfo(3)) Then
                                            retInfo.SwitchType = drInfo(3).ToString
                                        Else
                                            retInfo.SwitchType = ""
                                        End If

                                        Return retInfo
                                    End If
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' The SQL Server branch always raises the event and passes the full exception
                    ' text, stack trace included.
                    RaiseEvent LogDBError("vmgetInfrastructureNetworkByVirtualInfrastructureIDAndMoref : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    ' Clearing the local DataSet reference runs whether the lookup returned a row,
                    ' returned Nothing or threw.
                    ds = Nothing
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                ' MySqlClient accepts the same @name parameter markers, so the query text is
                ' reused unchanged.
                SQLCommandText = "Select vmInfrastructureID, vmMoref, NetworkName, SwitchType from vmInfrastructureNetwork where vmInfrastructureID = @vmInfrastructureID and vmMoref = @vmMoref"
                Try
                    Using sqlConn As New MySqlConnection(mConnectionsString)
                        sqlConn.Open()

                        Using cmd As New MySqlCommand(SQLCommandText, sqlConn)
                            cmd.Parameters.AddWithValue("@vmInfrastructureID", If(vmInfrastructureID, ""))
                            cmd.Parameters.AddWithValue("@vmMoref", If(NetworkMoref, ""))
                            Using sda As New MySqlDataAdapter
                                sda.SelectCommand = cmd
                                sda.Fill(ds)
                                If Not IsNothing(ds.Tables(0)) Then
                                    If ds.Tables(0).Rows.Count = 1 Then
                                        Dim drInfo As DataRow
                                        Dim retInfo As vmNetwork
                                        drInfo = ds.Tables(0).Rows(0)
                                        retInfo = New vmNetwork
                                        retInfo.vmInfrastructureID = drInfo(0).ToString
                                        retInfo.vmMoref = drInfo(1).ToString

                                        If Not IsDBNull(drInfo(2)) Then
                                            retInfo.NetworkName = drInfo(2).ToString
                                        Else
                                            retInfo.NetworkName = ""
                                        End If

                                        If Not IsDBNull(drInfo(3)) Then
                                            retInfo.SwitchType = drInfo(3).ToString
                                        Else
                                            retInfo.SwitchType = ""
                                        End If

                                        Return retInfo
                                    End If
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' Unlike the SQL Server branch, MySQL read errors are only reported when
                    ' DebugDBClass is set, and then with the message only.
                    If DebugDBClass Then
                        RaiseEvent LogDBError("vmgetInfrastructureNetworkByVirtualInfrastructureIDAndMoref", ex.Message)
                    End If
                    Return Nothing
                End Try
            End If

            ' Reached when the row count is not exactly one or when the database type is neither
            ' MSSQL nor MYSQL.
            Return Nothing
        Catch ex As Exception
            ' Any exception outside the provider-specific Try blocks is swallowed without raising
            ' LogDBError.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts one snapshot row for an infrastructure and returns True once the INSERT executes
    ''' without error. It returns False when inputs are missing, when the database reports an error,
    ''' or when the database type matches neither branch, because a Boolean function that ends
    ''' without Return yields False.
    ''' </summary>
    Public Function vmAddInfrastructureSnapshot(ByVal vmInfrastructureID As String, Snapshot As vmSnapshotInfo) As Boolean
        Dim snapshotEntry As String
        Try
            ' The three guards reject a missing snapshot object, an empty infrastructure ID and an
            ' empty vmMoref on the snapshot before any connection is opened.
            If IsNothing(Snapshot) Then
                Return False
            End If

            If String.IsNullOrEmpty(vmInfrastructureID) Then
                Return False
            End If

            If String.IsNullOrEmpty(Snapshot.vmMoref) Then
                Return False
            End If

            Dim CreationTimeInEpochTime As Long
            ' The DateTime is converted once by DateTimeToUtc into the Long stored in the
            ' Createtime column; vmUpdateInfrastructureSnapshot makes the same call, so inserted
            ' and updated rows store the time the same way.
            CreationTimeInEpochTime = PelbeVel.mdSyslogFunctions.DateTimeToUtc(Snapshot.Createtime, 1)

            ' A null vmName is replaced with an empty string on the passed snapshot before the
            ' insert.
            If String.IsNullOrEmpty(Snapshot.vmName) Then
                Snapshot.vmName = ""
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                snapshotEntry = "INSERT INTO vmInfrastructureSnapshot (vmInfrastructureID, vmMoref, vmUUID, SnapshotName, Description, Createtime, vmParentSnapshotMoref, State, Id, Size, vmName) VALUES (@vmInfrastructureID, @vmMoref, @vmUUID, @SnapshotName, @Description, @Createtime, @vmParentSnapshotMoref, @State, @Id, @Size, @vmName)"
                Try
                    Using sqlConn As New SqlConnection(mConnectionsString)
                        sqlConn.Open()
                        Using sqlComm As New SqlCommand
                            sqlComm.Connection = sqlConn
                            sqlComm.CommandText = snapshotEntry
                            sqlComm.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            ' The table's vmMoref column receives the snapshot's own moref
                            ' (SnapshotMoref), and vmParentSnapshotMoref receives
                            ' ParrentSnapshotMoref; string fields fall back to empty strings when
                            ' null.
                            sqlComm.Parameters.AddWithValue("@vmMoref", If(Snapshot.SnapshotMoref, ""))
                            sqlComm.Parameters.AddWithValue("@vmUUID", If(Snapshot.vmUUID, ""))
                            sqlComm.Parameters.AddWithValue("@SnapshotName", If(Snapshot.Name, ""))
                            sqlComm.Parameters.AddWithValue("@Description", If(Snapshot.Description, ""))
                            sqlComm.Parameters.AddWithValue("@Createtime", CreationTimeInEpochTime)
                            sqlComm.Parameters.AddWithValue("@vmParentSnapshotMoref", If(Snapshot.ParrentSnapshotMoref, ""))
                            sqlComm.Parameters.AddWithValue("@State", If(Snapshot.State, ""))
                            ' Id and Size are passed as they are, with no null fallback, so their
                            ' types decide what the database receives.
                            sqlComm.Parameters.AddWithValue("@Id", Snapshot.Id)
                            sqlComm.Parameters.AddWithValue("@Size", Snapshot.Size)
                            sqlComm.Parameters.AddWithValue("@vmName", If(Snapshot.vmName, ""))
                            ' ExecuteNonQuery's row count is not checked; whether a repeated
                            ' insert for the same snapshot is rejected depends entirely on table
                            ' constraints, and a rejection surfaces as an exception and a False
                            ' result.
                            sqlComm.ExecuteNonQuery()
                        End Using
                    End Using
                    ' True means the INSERT completed without throwing, not that any particular
                    ' number of rows was added.
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("vmAddInfrastructureSnapshot : Writing Data failed ", ex.Message)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                ' Same statement and parameter set as the SQL Server branch, built with
                ' MySqlClient types.
                snapshotEntry = "INSERT INTO vmInfrastructureSnapshot (vmInfrastructureID, vmMoref, vmUUID, SnapshotName, Description, Createtime, vmParentSnapshotMoref, State, Id, Size, vmName) VALUES (@vmInfrastructureID, @vmMoref, @vmUUID, @SnapshotName, @Description, @Createtime, @vmParentSnapshotMoref, @State, @Id, @Size, @vmName)"
                Try
                    Using sqlConn As New MySqlConnection(mConnectionsString)
                        sqlConn.Open()
                        Using sqlComm As New MySqlCommand
                            sqlComm.Connection = sqlConn
                            sqlComm.CommandText = snapshotEntry
                            sqlComm.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            sqlComm.Parameters.AddWithValue("@vmMoref", If(Snapshot.SnapshotMoref, ""))
                            sqlComm.Parameters.AddWithValue("@vmUUID", If(Snapshot.vmUUID, ""))
                            sqlComm.Parameters.AddWithValue("@SnapshotName", If(Snapshot.Name, ""))
                            sqlComm.Parameters.AddWithValue("@Description", If(Snapshot.Description, ""))
                            sqlComm.Parameters.AddWithValue("@Createtime", CreationTimeInEpochTime)
                            sqlComm.Parameters.AddWithValue("@vmParentSnapshotMoref", If(Snapshot.ParrentSnapshotMoref, ""))
                            sqlComm.Parameters.AddWithValue("@State", If(Snapshot.State, ""))
                            sqlComm.Parameters.AddWithValue("@Id", Snapshot.Id)
                            sqlComm.Parameters.AddWithValue("@Size", Snapshot.Size)
                            sqlComm.Parameters.AddWithValue("@vmName", If(Snapshot.vmName, ""))
                            sqlComm.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' For inserts, MySQL errors are reported unconditionally, unlike the read and
                    ' delete methods, where the MySQL branches check DebugDBClass.
                    RaiseEvent LogDBError("vmAddInfrastructureSnapshot : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If

        Catch ex As Exception
            ' Errors raised before the provider branches, for example by the time conversion, are
            ' reported only in debug mode and yield False.
            If DebugDBClass Then
                RaiseEvent LogDBError("vmAddInfrastructureSnapshot ", ex.Message)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the snapshot rows that match infrastructure ID, snapshot moref and VM UUID together.
    ''' It returns True when the statement runs, False on empty ID or moref, on database errors, or
    ''' when the database type matches neither branch.
    ''' </summary>
    Public Function vmDeleteInfrastructureSnapshot(ByVal vmInfrastructureID As String, vmUUID As String, vmSnapshotMoref As String) As Boolean
        Dim DeleteCommand As String
        Try
            If String.IsNullOrEmpty(vmInfrastructureID) Then
                Return False
            End If
            If String.IsNullOrEmpty(vmSnapshotMoref) Then
                Return False
            End If
            ' This method selects the provider through the SelectedDatabaseType property, whereas
            ' the other methods read mDBDatabaseType directly.
            If Me.SelectedDatabaseType = DatabaseType.MSSQL Then
                DeleteCommand = "Delete from vmInfrastructureSnapshot where vmInfrastructureID = @vmInfrastructureID and vmMoref = @vmMoref and vmUUID = @vmUUID"
                Try
                    Using sqlConn As New SqlConnection(mConnectionsString)
                        sqlConn.Open()

                        Using cmdUpdate As New SqlCommand(DeleteCommand, sqlConn)
                            cmdUpdate.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            cmdUpdate.Parameters.AddWithValue("@vmMoref", vmSnapshotMoref)
                            ' vmUUID is optional at the guard stage; a null UUID is sent as an
                            ' empty string, so it then deletes only rows whose vmUUID is stored as
                            ' empty.
                            cmdUpdate.Parameters.AddWithValue("@vmUUID", If(vmUUID, ""))
                            ' The number of deleted rows is ignored, so deleting a snapshot that
                            ' does not exist still returns True.
                            cmdUpdate.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True

                Catch ex As Exception
                    RaiseEvent LogDBError("vmDeleteInfrastructureSnapshot : Delete data failed ", ex.Message)
                    Return False
                End Try
            ElseIf Me.SelectedDatabaseType = DatabaseType.MYSQL Then
                DeleteCommand = "Delete from vmInfrastructureSnapshot where vmInfrastructureID = @vmInfrastructureID and vmMoref = @vmMoref and vmUUID = @vmUUID"
                Try
                    Using sqlConn As New MySqlConnection(mConnectionsString)
                        sqlConn.Open()

                        Using cmdUpdate As New MySqlCommand(DeleteCommand, sqlConn)
                            cmdUpdate.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            cmdUpdate.Parameters.AddWithValue("@vmMoref", vmSnapshotMoref)
                            cmdUpdate.Parameters.AddWithValue("@vmUUID", If(vmUUID, ""))
                            cmdUpdate.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True

                Catch ex As Exception
                    ' MySQL delete failures are raised only when DebugDBClass is set; the result
                    ' is False either way.
                    If DebugDBClass Then
                        RaiseEvent LogDBError("vmDeleteInfrastructureSnapshot", ex.Message)
                    End If
                    Return False
                End Try
            End If
        Catch ex As Exception
            ' Outer failures return False silently, without any event.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every non-key column of an existing snapshot row, located by infrastructure ID
    ''' and snapshot moref. It returns True when the UPDATE runs, and False on missing inputs,
    ''' errors, or an unmatched database type.
    ''' </summary>
    Public Function vmUpdateInfrastructureSnapshot(ByVal vmInfrastructureID As String, ByVal Snapshot As vmSnapshotInfo) As Boolean
        Dim UpdateCommand As String
        Try
            If String.IsNullOrEmpty(vmInfrastructureID) Then
                Return False
            End If
            If IsNothing(Snapshot) Then
                Return False
            End If
            ' SnapshotMoref is the key of the WHERE clause, so it must be present; the other
            ' string fields are written as empty strings when null, which clears any existing
            ' values.
            If String.IsNullOrEmpty(Snapshot.SnapshotMoref) Then
                Return False
            End If
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' WITH (ROWLOCK) is a SQL Server table hint asking for row-level locks; MySQL has
                ' no such syntax, which is why the MySQL statement omits it.
                UpdateCommand = "UPDATE vmInfrastructureSnapshot with (ROWLOCK) set SnapshotName = @SnapshotName, Description = @Description, vmParentSnapshotMoref = @vmParentSnapshotMoref, Createtime = @Createtime, vmUUID = @vmUUID, vmName= @vmName,Size = @Size, Id = @Id,State = @State where vmInfrastructureID = @vmInfrastructureID and vmMoref = @vmMoref"
                Try
                    Using sqlConn As New SqlConnection(mConnectionsString)
                        sqlConn.Open()
                        Using sqlComm As New SqlCommand
                            sqlComm.Connection = sqlConn
                            sqlComm.CommandText = UpdateCommand
                            ' Parameters are bound by name, so adding them in a different order
                            ' from their appearance in the SQL text has no effect on which column
                            ' gets which value.
                            sqlComm.Parameters.AddWithValue("@SnapshotName", If(Snapshot.Name, ""))
                            sqlComm.Parameters.AddWithValue("@Description", If(Snapshot.Description, ""))
                            sqlComm.Parameters.AddWithValue("@vmParentSnapshotMoref", If(Snapshot.ParrentSnapshotMoref, ""))
                            sqlComm.Parameters.AddWithValue("@Createtime", PelbeVel.mdSyslogFunctions.DateTimeToUtc(Snapshot.Createtime, 1))
                            sqlComm.Parameters.AddWithValue("@vmUUID", If(Snapshot.vmUUID, ""))
                            sqlComm.Parameters.AddWithValue("@vmName", If(Snapshot.vmName, ""))
                            sqlComm.Parameters.AddWithValue("@Size", Snapshot.Size)
                            sqlComm.Parameters.AddWithValue("@Id", Snapshot.Id)
                            sqlComm.Parameters.AddWithValue("@State", If(Snapshot.State, ""))
                            ' The WHERE clause does not include vmUUID, so the UUID column itself
                            ' is rewritten from the snapshot.
                            sqlComm.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            sqlComm.Parameters.AddWithValue("@vmMoref", Snapshot.SnapshotMoref)
                            ' If no row matches, nothing is inserted and the method still returns
                            ' True because the affected-row count is not checked.
                            sqlComm.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("vmUpdateInfrastructureSnapshot : Writing Data failed ", ex.Message)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                ' Same columns and keys as the SQL Server statement, without the locking hint.
                UpdateCommand = "UPDATE vmInfrastructureSnapshot set SnapshotName = @SnapshotName, Description = @Description, vmParentSnapshotMoref = @vmParentSnapshotMoref, Createtime = @Createtime, vmUUID = @vmUUID, vmName= @vmName,Size = @Size, Id = @Id,State = @State where vmInfrastructureID = @vmInfrastructureID and vmMoref = @vmMoref"
                Try
                    Using sqlConn As New MySqlConnection(mConnectionsString)
                        sqlConn.Open()
                        Using sqlComm As New MySqlCommand
                            sqlComm.Connection = sqlConn
                            sqlComm.CommandText = UpdateCommand
                            sqlComm.Parameters.AddWithValue("@SnapshotName", If(Snapshot.Name, ""))
                            sqlComm.Parameters.AddWithValue("@Description", If(Snapshot.Description, ""))
                            sqlComm.Parameters.AddWithValue("@vmParentSnapshotMoref", If(Snapshot.ParrentSnapshotMoref, ""))
                            sqlComm.Parameters.AddWithValue("@Createtime", PelbeVel.mdSyslogFunctions.DateTimeToUtc(Snapshot.Createtime, 1))
                            sqlComm.Parameters.AddWithValue("@vmUUID", If(Snapshot.vmUUID, ""))
                            sqlComm.Parameters.AddWithValue("@vmName", If(Snapshot.vmName, ""))
                            sqlComm.Parameters.AddWithValue("@Size", Snapshot.Size)
                            sqlComm.Parameters.AddWithValue("@Id", Snapshot.Id)
                            sqlComm.Parameters.AddWithValue("@State", If(Snapshot.State, ""))
                            sqlComm.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            sqlComm.Parameters.AddWithValue("@vmMoref", Snapshot.SnapshotMoref)
                            sqlComm.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("vmUpdateInfrastructureSnapshot : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If
        Catch ex As Exception
            ' Catches exceptions thrown outside the provider Try blocks; these are reported only
            ' when DebugDBClass is set.
            If DebugDBClass Then
                RaiseEvent LogDBError("vmUpdateInfrastructureSnapshot ", ex.Message)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reports whether a snapshot row exists for an infrastructure ID and snapshot moref, wrapped
    ''' in a VMActionResult instead of a Boolean.
    ''' </summary>
    Public Function vmcheckIfExistInfrastructureSnapshotByvmMorefAndvmUUID(ByVal vmInfrastructureID As String, ByVal vmSnapshotMoref As String, ByVal vmUUID As String) As VMActionResult
        Dim ds As New DataSet
        Dim SQLCommandText As String
        ' Status tells whether the check could be carried out; the existence answer itself is
        ' carried in StatusText as the strings "TRUE" or "FALSE".
        Dim retActionresult As New VMActionResult

        Try
            ' All three identifiers must be non-empty; each missing one returns Status False with
            ' its own StatusText and no database access.
            If String.IsNullOrEmpty(vmInfrastructureID) Then
                retActionresult.Status = False
                retActionresult.StatusText = "Missing vmInfrastructureID"
                Return retActionresult
            End If

            If String.IsNullOrEmpty(vmSnapshotMoref) Then
                retActionresult.Status = False
                retActionresult.StatusText = "Missing vmMoref"
                Return retActionresult
            End If

            If String.IsNullOrEmpty(vmUUID) Then
                retActionresult.Status = False
                retActionresult.StatusText = "Missing vmUUID"
                Return retActionresult
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The lookup filters on snapshot moref and infrastructure ID only.
                SQLCommandText = "Select vmInfrastructureID, vmMoref from vmInfrastructureSnapshot where vmMoref = @vmMoref and vmInfrastructureID = @vmInfrastructureID"

                Try
                    Using sqlConn As New SqlConnection(mConnectionsString)
                        sqlConn.Open()

                        Using cmd As New SqlCommand(SQLCommandText, sqlConn)
                            cmd.Parameters.AddWithValue("@vmMoref", vmSnapshotMoref)
                            cmd.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            Using sda As New SqlDataAdapter
                                sda.SelectCommand = cmd
                                sda.Fill(ds)
                                ' "TRUE" is reported for one or more matching rows. Zero rows
                                ' report "FALSE".
                                If ds.Tables(0).Rows.Count >= 1 Then
                                    ' A first row whose column 0 is DBNull is treated as not
                                    ' existing, still with Status True.
                                    If Not IsDBNull(ds.Tables(0).Rows(0)(0)) Then
                                        retActionresult.Status = True
                                        retActionresult.StatusText = "TRUE"
                                        Return retActionresult
                                    Else
                                        retActionresult.Status = True
                                        retActionresult.StatusText = "FALSE"
                                        Return retActionresult
                                    End If
                                Else
                                    retActionresult.Status = True
                                    retActionresult.StatusText = "FALSE"
                                    Return retActionresult
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' On failure, the full exception text is both raised as an event and appended
                    ' to StatusText.
                    RaiseEvent LogDBError("vmcheckIfExistInfrastructureSnapshotByvmMorefAndvmUUID : reading data failed ", ex.ToString)
                    retActionresult.Status = False
                    retActionresult.StatusText = "vmcheckIfExistInfrastructureSnapshotByvmMorefAndvmUUID : Reading data failed " & ex.ToString
                    Return retActionresult
                Finally
                    ' The DataSet reference is cleared on every exit from this Try, including the
                    ' early Returns inside it.
                    ds = Nothing
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                SQLCommandText = "Select vmInfrastructureID, vmMoref from vmInfrastructureSnapshot where vmMoref = @vmMoref and vmInfrastructureID = @vmInfrastructureID"

                Try
                    Using sqlConn As New MySqlConnection(mConnectionsString)
                        sqlConn.Open()

                        Using cmd As New MySqlCommand(SQLCommandText, sqlConn)
                            cmd.Parameters.AddWithValue("@vmMoref", vmSnapshotMoref)
                            cmd.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            Using sda As New MySqlDataAdapter
                                sda.SelectCommand = cmd
                                sda.Fill(ds)
                                ' For example, two matching rows give Count 2, which passes this
                                ' test; the first row's non-null column 0 then yields Status True
                                ' and StatusText "TRUE".
                                If ds.Tables(0).Rows.Count >= 1 Then
                                    If Not IsDBNull(ds.Tables(0).Rows(0)(0)) Then
                                        retActionresult.Status = True
                                        retActionresult.StatusText = "TRUE"
                                        Return retActionresult
                                    Else
                                        retActionresult.Status = True
                                        retActionresult.StatusText = "FALSE"
                                        Return retActionresult
                                    End If
                                Else
                                    retActionresult.Status = True
                                    retActionresult.StatusText = "FALSE"
                                    Return retActionresult
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' The event is raised only in debug mode, but the returned StatusText always
                    ' carries the full exception text.
                    If DebugDBClass Then
                        RaiseEvent LogDBError("vmcheckIfExistInfrastructureSnapshotByvmMorefAndvmUUID", ex.Message)
                    End If
                    retActionresult.Status = False
                    retActionresult.StatusText = "vmcheckIfExistInfrastructureSnapshotByvmMorefAndvmUUID : Reading data failed " & ex.ToString
                    Return retActionresult
                End Try
            End If

            ' Returned only when the database type is neither MSSQL nor MYSQL, so callers may
            ' receive Nothing rather than a VMActionResult.
            Return Nothing
        Catch ex As Exception
            ' Errors outside the provider branches report the exception message rather than the
            ' full text.
            retActionresult.Status = False
            retActionresult.StatusText = "Error in vmcheckIfExistInfrastructureSnapshotByvmMorefAndvmUUID " & ex.Message.ToString
            Return retActionresult
        End Try
    End Function
End Class
