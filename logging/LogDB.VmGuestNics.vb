Imports fgLogging.clsLogging
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports PelbeVel.mdSyslogFunctions

Partial Public Class LogDB
    Implements mdInterface.LogDbClass

    ''' <summary>
    ''' Returning a list of all snapshots for specific infrastructure
    ''' </summary>
    Public Function vmgetInfrastructureSnapshotsByVirtualInfrastructureID(ByVal vmInfrastructureID As String) As List(Of PelbeVel.vmSnapshotInfo)
        ' Receives the adapter's output. Tables(0) is the single result table of the select, and
        ' its rows are read by column position.
        Dim mContent As New DataSet
        ' Built row by row and returned only if every row converts. Any exception in the loop
        ' throws the partial list away, and the method returns Nothing.
        Dim mSnapshotsList As New List(Of PelbeVel.vmSnapshotInfo)
        ' Holds the raw stored CreateTime of the current row just long enough to pass it to
        ' UTCtoDateTime. It is overwritten on each iteration.
        Dim Createtime As Long
        Try
            ' Every path in this branch ends in a Return: the list, Nothing from the Else, or
            ' Nothing from the Catch. An MSSQL setting therefore never reaches the MySQL block
            ' below.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The row.Item indices used below follow this column list, 0 through 10. Adding,
                ' removing or reordering a column shifts every index after it, and the MySQL query
                ' must change the same way.
                Dim queryString As String = "Select vmInfrastructureID, vmMoref, vmUUID, SnapshotName, Description, CreateTime, vmParentSnapshotMoref, State, Id, Size, vmName from vmInfrastructureSnapshot where vmInfrastructureID = @vmInfrastructureID"
                Try
                    ' Using closes the connection even when a later step throws and control jumps
                    ' to the Catch.
                    Using sqlConnection1 As New SqlConnection(mConnectionsString)
                        ' A bad connection string or an unreachable server throws here. That
                        ' reaches the Catch, which raises LogDBError with the full exception text.
                        sqlConnection1.Open()
                        Using sqlCommand As SqlCommand = New SqlCommand(queryString, sqlConnection1)
                            ' A null id is sent as an empty string, so it matches only rows whose
                            ' vmInfrastructureID is empty instead of failing.
                            sqlCommand.Parameters.AddWithValue("@vmInfrastructureID", If(vmInfrastructureID, ""))
                            ' Created without a command. The SelectCommand is assigned on the next
                            ' line, before Fill runs.
                            Using sqlDataAdapter As SqlDataAdapter = New SqlDataAdapter()
                                sqlDataAdapter.SelectCommand = sqlCommand
                                ' The connection is already open, so Fill leaves it open and the
                                ' enclosing Using closes it.
                                sqlDataAdapter.Fill(mContent)
                                ' Fill still adds a table for a select that matches nothing, so
                                ' zero rows ends with an empty list being returned, not Nothing.
                                If Not IsNothing(mContent.Tables(0)) Then
                                    ' The query has no ORDER BY, so the list follows whatever row
                                    ' order the database returns.
                                    For Each row As DataRow In mContent.Tables(0).Rows
                                        ' A fresh object per row keeps each list entry separate
                                        ' from the others.
                                        Dim mSanpshotInformation As New PelbeVel.vmSnapshotInfo

                                        ' Columns 0 to 2 have no DBNull check. DBNull.ToString
                                        ' yields an empty string, so nulls here also come out as
                                        ' "".
                                        mSanpshotInformation.vmInfrastructureID = row.Item(0).ToString
                                        ' The vmMoref column is stored in the SnapshotMoref
                                        ' property. The column and property names differ.
                                        mSanpshotInformation.SnapshotMoref = row.Item(1).ToString
                                        mSanpshotInformation.vmUUID = row.Item(2).ToString
                                        If Not IsDBNull(row.Item(3)) Then
                                            mSanpshotInformation.Name = row.Item(3).ToString
                                        Else
                                            mSanpshotInformation.Name = ""
                                        End If
                                        If Not IsDBNull(row.Item(4)) Then
                                            mSanpshotInformation.Description = row.Item(4).ToString
                                        Else
                                            mSanpshotInformation.Description = ""
                                        End If

                                        ' CreateTime has no DBNull guard. A null value throws, and
                                        ' the catch then discards every row already read and
                                        ' returns Nothing.
                                        Createtime = CType(row.Item(5), Long)
                                        ' The stored value is a Long, and UTCtoDateTime turns it
                                        ' into the DateTime kept on the snapshot.
                                        mSanpshotInformation.Createtime = UTCtoDateTime(Createtime)
                                        ' A null parent reference becomes an empty string, so
                                        ' callers cannot tell a stored NULL from a stored empty
                                        ' value.
                                        If Not IsDBNull(row.Item(6)) Then
                                            mSanpshotInformation.ParrentSnapshotMoref = row.Item(6).ToString
                                        Else
                                            mSanpshotInformation.ParrentSnapshotMoref = ""
                                        End If
                                        If Not IsDBNull(row.Item(7)) Then
                                            mSanpshotInformation.State = row.Item(7).ToString
                                        Else
                                            mSanpshotInformation.State = ""
                                        End If

                                        ' A NULL Id becomes 0. That looks the same as a stored 0.
                                        If Not IsDBNull(row.Item(8)) Then
                                            ' CType on an Object converts at run time. A value
                                            ' outside the Integer range throws OverflowException,
                                            ' which loses the whole list through the catch.
                                            mSanpshotInformation.Id = CType(row.Item(8), Integer)
                                        Else
                                            mSanpshotInformation.Id = 0
                                        End If

                                        ' The same rule applies to Size: NULL and a stored zero
                                        ' both come out as 0.
                                        If Not IsDBNull(row.Item(9)) Then
                                            mSanpshotInformation.Size = CType(row.Item(9), Long)
                                        Else
                                            mSanpshotInformation.Size = 0
                                        End If

                                        If Not IsDBNull(row.Item(10)) Then
                                            mSanpshotInformation.vmName = row.Item(10).ToString
                                        Else
                                            mSanpshotInformation.vmName = ""
                                        End If

                                        ' The object is added only after all eleven fields are
                                        ' set. A throw partway through a row never leaves a
                                        ' half-filled entry in the list.
                                        mSnapshotsList.Add(mSanpshotInformation)
                                    Next
                                Else
                                    'did not find record - this is normal
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using

                    ' Reached after the Using blocks have closed the adapter, command and
                    ' connection. An empty list here means the query ran and matched no rows.
                    Return mSnapshotsList

                Catch ex As Exception
                    ' The MSSQL branch always reports, with the full exception text. The MySQL
                    ' branch below reports only the message, and only in debug.
                    RaiseEvent LogDBError("vmgetInfrastructureSnapshotsByVirtualInfrastructureID : reading data failed ", ex.ToString)
                    ' Nothing on failure, unlike the empty list on zero matches. A caller that
                    ' needs to tell "no snapshots" from "query failed" must check for Nothing.
                    Return Nothing
                Finally
                    ' Runs after the return value has been taken, so clearing mContent here does
                    ' not affect the list handed back.
                    mContent = Nothing
                End Try

            End If

            ' Reached only when the type is not MSSQL, because the MSSQL block always returns.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' The same column order as the MSSQL query, so the same index mapping below
                ' applies unchanged.
                Dim queryString As String = "Select vmInfrastructureID, vmMoref, vmUUID, SnapshotName, Description, CreateTime, vmParentSnapshotMoref, State, Id, Size, vmName from vmInfrastructureSnapshot where vmInfrastructureID = @vmInfrastructureID"
                Try
                    Using sqlConnection1 As New MySqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using sqlCommand As MySqlCommand = New MySqlCommand(queryString, sqlConnection1)
                            ' The MySQL connector takes the same @-prefixed parameter name as the
                            ' SQL Server query uses.
                            sqlCommand.Parameters.AddWithValue("@vmInfrastructureID", If(vmInfrastructureID, ""))
                            Using sqlDataAdapter As MySqlDataAdapter = New MySqlDataAdapter()
                                sqlDataAdapter.SelectCommand = sqlCommand
                                sqlDataAdapter.Fill(mContent)
                                ' As in the MSSQL branch, zero matching rows still yields a table,
                                ' so the loop simply runs no times.
                                If Not IsNothing(mContent.Tables(0)) Then
                                    For Each row As DataRow In mContent.Tables(0).Rows
                                        Dim mSanpshotInformation As New PelbeVel.vmSnapshotInfo

                                        mSanpshotInformation.vmInfrastructureID = row.Item(0).ToString
                                        mSanpshotInformation.SnapshotMoref = row.Item(1).ToString
                                        mSanpshotInformation.vmUUID = row.Item(2).ToString
                                        If Not IsDBNull(row.Item(3)) Then
                                            mSanpshotInformation.Name = row.Item(3).ToString
                                        Else
                                            mSanpshotInformation.Name = ""
                                        End If
                                        If Not IsDBNull(row.Item(4)) Then
                                            mSanpshotInformation.Description = row.Item(4).ToString
                                        Else
                                            mSanpshotInformation.Description = ""
                                        End If

                                        ' The same unguarded conversion as the MSSQL branch. Here
                                        ' a NULL CreateTime is reported only when DebugDBClass is
                                        ' True, and otherwise shows up only as a Nothing return.
                                        Createtime = CType(row.Item(5), Long)
                                        mSanpshotInformation.Createtime = UTCtoDateTime(Createtime)
                                        If Not IsDBNull(row.Item(6)) Then
                                            mSanpshotInformation.ParrentSnapshotMoref = row.Item(6).ToString
                                        Else
                                            mSanpshotInformation.ParrentSnapshotMoref = ""
                                        End If
                                        If Not IsDBNull(row.Item(7)) Then
                                            mSanpshotInformation.State = row.Item(7).ToString
                                        Else
                                            mSanpshotInformation.State = ""
                                        End If

                                        If Not IsDBNull(row.Item(8)) Then
                                            ' A value outside the Integer range throws, and the
                                            ' whole result is lost through the Catch.
                                            mSanpshotInformation.Id = CType(row.Item(8), Integer)
                                        Else
                                            mSanpshotInformation.Id = 0
                                        End If

                                        If Not IsDBNull(row.Item(9)) Then
                                            mSanpshotInformation.Size = CType(row.Item(9), Long)
                                        Else
                                            mSanpshotInformation.Size = 0
                                        End If

                                        If Not IsDBNull(row.Item(10)) Then
                                            mSanpshotInformation.vmName = row.Item(10).ToString
                                        Else
                                            mSanpshotInformation.vmName = ""
                                        End If


                                        ' Added only after every field of the row is filled.
                                        mSnapshotsList.Add(mSanpshotInformation)
                                    Next
                                Else
                                    'did not find record - this is normal
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using

                    ' An empty list here means success with no matching snapshots.
                    Return mSnapshotsList

                Catch ex As Exception
                    ' With DebugDBClass False, a database failure in this branch raises no event
                    ' at all.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("vmgetInfrastructureSnapshotsByVirtualInfrastructureID", ex.Message)
                    End If
                    ' Nothing, so the caller still sees failure as distinct from an empty list.
                    Return Nothing
                End Try

            End If

            ' Neither database type matched, so nothing was queried.
            Return Nothing
        Catch ex As Exception
            ' Outer failures are swallowed without raising LogDBError.
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' add new vm guest network interfaces to database based on object definition
    ''' </summary>
    Public Function vmAddInfrastructureDeviceGuestNic(ByVal GuestNic As PelbeVel.vmGuestNic) As Boolean
        ' Holds 1 or 0, worked out from GuestNic.Connected. Only the MSSQL insert binds it.
        Dim bConnected As Integer
        Try
            ' A null argument returns False without raising LogDBError.
            If IsNothing(GuestNic) = True Then
                Return False
            End If
            ' NetworkName is the one required field here. Without it nothing is written.
            If String.IsNullOrEmpty(GuestNic.NetworkName) = True Then
                ' Rejected before any database call, so an empty NetworkName gives False with no
                ' event.
                Return False
            End If
            ' Null address fields are normalised to empty strings before binding, so the
            ' parameters always carry a string value.
            If String.IsNullOrEmpty(GuestNic.IPAddress) = True Then
                ' The empty string is written back onto the GuestNic passed in, not onto a local
                ' copy of the field.
                GuestNic.IPAddress = ""
            End If
            If String.IsNullOrEmpty(GuestNic.IPv6Address) = True Then
                GuestNic.IPv6Address = ""
            End If
            If String.IsNullOrEmpty(GuestNic.MacAddress) = True Then
                GuestNic.MacAddress = ""
            End If
            ' The MSSQL statement stores Connected as the integer 1 or 0, taken from bConnected.
            Select Case GuestNic.Connected
                ' If Connected matches True, bConnected is 1, and if it matches False, it is 0. A
                ' value matching neither leaves bConnected at its default of 0.
                Case True
                    bConnected = 1
                Case False
                    bConnected = 0
            End Select

            ' Both database branches share the validation and normalisation done above.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' SwitchPort is not in the column list. A new row gets whatever the table supplies
                ' for that column, and only the update method writes it.
                Dim queryString As String =
                    "INSERT INTO vmInfrastructureDeviceGuestNic " &
                    "(vmInfrastructureID, vmInstanceUUID, ID, Name, Connected, IPAddress, IPv6Address, MacAddress, NetworkName, NICType) " &
                    "VALUES (@vmInfrastructureID, @vmInstanceUUID, @ID, @Name, @Connected, @IPAddress, @IPv6Address, @MacAddress, @NetworkName, @NICType)"
                Try
                    Using sqlConnection1 As New SqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using sqlCommand As New SqlCommand()
                            With sqlCommand
                                .Connection = sqlConnection1
                                .CommandText = queryString
                                ' Key columns that are null are written as empty strings, so the
                                ' row can later be found only with the same empty values.
                                .Parameters.AddWithValue("@vmInfrastructureID", If(GuestNic.vmInfrastructureID, ""))
                                .Parameters.AddWithValue("@vmInstanceUUID", If(GuestNic.vmInstanceUUID, ""))
                                ' ID is bound as it stands, with no empty-string fallback.
                                ' AddWithValue infers the parameter type from the value's type.
                                .Parameters.AddWithValue("@ID", GuestNic.ID)
                                .Parameters.AddWithValue("@Name", If(GuestNic.Name, ""))
                                ' Binds the 1 or 0 worked out above, not the Connected field
                                ' itself.
                                .Parameters.AddWithValue("@Connected", bConnected)
                                ' IPAddress, IPv6Address and MacAddress were normalised above, so
                                ' none of these three parameters is bound as Nothing.
                                .Parameters.AddWithValue("@IPAddress", GuestNic.IPAddress)
                                .Parameters.AddWithValue("@IPv6Address", GuestNic.IPv6Address)
                                .Parameters.AddWithValue("@MacAddress", GuestNic.MacAddress)
                                ' No fallback is needed, because the earlier check guarantees a
                                ' non-empty NetworkName.
                                .Parameters.AddWithValue("@NetworkName", GuestNic.NetworkName)
                                .Parameters.AddWithValue("@NICType", If(GuestNic.NICType, ""))
                                ' Any database error, such as a constraint violation on a repeated
                                ' key, throws here. The Catch then returns False.
                                .ExecuteNonQuery()
                            End With
                        End Using
                    End Using
                    ' True means only that the INSERT ran without throwing.
                    Return True
                Catch ex As Exception
                    ' This branch always raises the event, but passes only ex.Message.
                    RaiseEvent LogDBError("vmAddInfrastructureDeviceGuestNic : Writing Data failed ", ex.Message)
                    Return False
                End Try
            End If

            ' Reached only when the type is not MSSQL, because the MSSQL block returns on every
            ' path.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Dim queryString As String =
                    "INSERT INTO vmInfrastructureDeviceGuestNic " &
                    "(vmInfrastructureID, vmInstanceUUID, ID, Name, Connected, IPAddress, IPv6Address, MacAddress, NetworkName, NICType) " &
                    "VALUES (@vmInfrastructureID, @vmInstanceUUID, @ID, @Name, @Connected, @IPAddress, @IPv6Address, @MacAddress, @NetworkName, @NICType)"
                Try
                    Using sqlConnection1 As New MySqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using sqlCommand As New MySqlCommand()
                            With sqlCommand
                                .Connection = sqlConnection1
                                .CommandText = queryString
                                .Parameters.AddWithValue("@vmInfrastructureID", If(GuestNic.vmInfrastructureID, ""))
                                .Parameters.AddWithValue("@vmInstanceUUID", If(GuestNic.vmInstanceUUID, ""))
                                .Parameters.AddWithValue("@ID", GuestNic.ID)
                                .Parameters.AddWithValue("@Name", If(GuestNic.Name, ""))
                                ' Unlike the MSSQL insert, this binds GuestNic.Connected directly
                                ' rather than bConnected. The stored value is whatever the MySQL
                                ' connector makes of that field.
                                .Parameters.AddWithValue("@Connected", GuestNic.Connected)
                                .Parameters.AddWithValue("@IPAddress", GuestNic.IPAddress)
                                .Parameters.AddWithValue("@IPv6Address", GuestNic.IPv6Address)
                                .Parameters.AddWithValue("@MacAddress", GuestNic.MacAddress)
                                .Parameters.AddWithValue("@NetworkName", GuestNic.NetworkName)
                                .Parameters.AddWithValue("@NICType", If(GuestNic.NICType, ""))
                                .ExecuteNonQuery()
                            End With
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' Unlike most MySQL catches in this class, this one raises LogDBError without
                    ' checking DebugDBClass.
                    RaiseEvent LogDBError("vmAddInfrastructureDeviceGuestNic : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If
            ' In a Boolean function Nothing converts to False, so an unknown database type reports
            ' failure.
            Return Nothing
        Catch ex As Exception
            ' Failures outside the branches, such as in the normalisation steps, are reported only
            ' in debug mode.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("vmAddInfrastructureDeviceGuestNic ", ex.Message)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The Nic argument is dereferenced without a null check. A null reference throws, and the
    ''' outer catch returns False. All three key fields are required, because they form the WHERE
    ''' clause.
    ''' </summary>
    Public Function vmDeleteInfrastructureDeviceGuestNic(ByVal Nic As PelbeVel.vmGuestNic) As Boolean
        ' All three checks read fields of Nic directly. A null Nic throws at the first one and
        ' ends in the outer Catch.
        Try
            ' An empty key is refused up front, so the DELETE never runs with a blank key value.
            If String.IsNullOrEmpty(Nic.vmInfrastructureID) = True Then
                Return False
            End If
            If String.IsNullOrEmpty(Nic.vmInstanceUUID) = True Then
                Return False
            End If
            If String.IsNullOrEmpty(Nic.Name) = True Then
                Return False
            End If
            ' The branch is chosen by SelectedDatabaseType, while the other methods here test
            ' mDBDatabaseType.
            If SelectedDatabaseType = DatabaseType.MSSQL Then
                ' Every row matching all three values is removed. If several rows share the same
                ' infrastructure, instance and name, all of them are deleted.
                Dim queryString As String =
                    "Delete from vmInfrastructureDeviceGuestNic where vmInfrastructureID = @vmInfrastructureID and vmInstanceUUID = @vmInstanceUUID and Name = @Name"
                Try
                    Using sqlConnection1 As New SqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using sqlCommand As SqlCommand = New SqlCommand(queryString, sqlConnection1)
                            ' Bound without an empty-string fallback, because the checks above
                            ' guarantee all three values are non-empty.
                            sqlCommand.Parameters.AddWithValue("@vmInfrastructureID", Nic.vmInfrastructureID)
                            sqlCommand.Parameters.AddWithValue("@vmInstanceUUID", Nic.vmInstanceUUID)
                            sqlCommand.Parameters.AddWithValue("@Name", Nic.Name)
                            ' The affected-row count is ignored, so True is returned even when no
                            ' row matched.
                            sqlCommand.ExecuteNonQuery()
                        End Using
                    End Using
                    ' True means the statement ran. It says nothing about whether a row existed.
                    Return True
                Catch ex As Exception
                    ' The MSSQL delete always raises, with only ex.Message.
                    RaiseEvent LogDBError("vmDeleteInfrastructureDeviceGuestNic : Delete data failed ", ex.Message)
                    Return False
                End Try
            End If

            ' Uses the same SelectedDatabaseType test as the MSSQL branch above.
            If SelectedDatabaseType = DatabaseType.MYSQL Then
                Dim queryString As String =
                    "Delete from vmInfrastructureDeviceGuestNic where vmInfrastructureID = @vmInfrastructureID and vmInstanceUUID = @vmInstanceUUID and Name = @Name"
                Try
                    Using sqlConnection1 As New MySqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using sqlCommand As MySqlCommand = New MySqlCommand(queryString, sqlConnection1)
                            sqlCommand.Parameters.AddWithValue("@vmInfrastructureID", Nic.vmInfrastructureID)
                            sqlCommand.Parameters.AddWithValue("@vmInstanceUUID", Nic.vmInstanceUUID)
                            sqlCommand.Parameters.AddWithValue("@Name", Nic.Name)
                            ' The MySQL delete also ignores the affected-row count.
                            sqlCommand.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' The MySQL delete reports its failure only when DebugDBClass is True.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("vmDeleteInfrastructureDeviceGuestNic", ex.Message)
                    End If
                    Return False
                End Try

            End If
            ' Nothing here becomes False in a Boolean function.
            Return Nothing

        Catch ex As Exception
            ' Outer failures, including a null Nic, return False without raising an event.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' updates information for existing guest network interface
    ''' </summary>
    ''' <param name="GuestNic"></param>
    Public Function vmUpdateInfrastructureDeviceGuestNic(ByVal GuestNic As PelbeVel.vmGuestNic) As Boolean
        ' Holds 1 or 0, worked out from Connected. Both update branches bind it.
        Dim bConnected As Integer
        Try
            ' A null argument returns False with no event raised.
            If IsNothing(GuestNic) = True Then
                Return False
            End If
            ' Name is the only key that is checked. A null vmInfrastructureID or vmInstanceUUID is
            ' bound as an empty string and simply matches no row unless stored rows hold empty
            ' values.
            If String.IsNullOrEmpty(GuestNic.Name) = True Then
                Return False
            End If
            ' As in the add method, these empty-string defaults are written back onto the GuestNic
            ' passed in.
            If String.IsNullOrEmpty(GuestNic.IPAddress) = True Then
                GuestNic.IPAddress = ""
            End If
            If String.IsNullOrEmpty(GuestNic.IPv6Address) = True Then
                GuestNic.IPv6Address = ""
            End If
            If String.IsNullOrEmpty(GuestNic.MacAddress) = True Then
                GuestNic.MacAddress = ""
            End If
            ' Both branches bind bConnected, so Connected is written as 1 or 0 for either
            ' database.
            Select Case GuestNic.Connected
                Case True
                    bConnected = 1
                Case False
                    bConnected = 0
            End Select

            ' The MSSQL statement differs from the MySQL one only by the ROWLOCK table hint, which
            ' is SQL Server syntax.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Dim queryString As String =
                    "UPDATE vmInfrastructureDeviceGuestNic with (ROWLOCK) set Connected = @Connected, IPAddress = @IPAddress, " &
                    "IPv6Address = @IPv6Address, MacAddress = @MacAddress, NetworkName = @NetworkName, " &
                    "NicType = @NicType, SwitchPort = @SwitchPort where vmInfrastructureID = @vmInfrastructureID and vmInstanceUUID = @vmInstanceUUID " &
                    "and Name = @Name"
                Try
                    Using sqlConnection1 As New SqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using sqlCommand As New SqlCommand()
                            With sqlCommand
                                .Connection = sqlConnection1
                                .CommandText = queryString
                                ' Connected is written as 1 or 0 from bConnected.
                                .Parameters.AddWithValue("@Connected", bConnected)
                                .Parameters.AddWithValue("@IPAddress", GuestNic.IPAddress)
                                .Parameters.AddWithValue("@IPv6Address", GuestNic.IPv6Address)
                                .Parameters.AddWithValue("@MacAddress", GuestNic.MacAddress)
                                ' A null NetworkName is written as an empty string here, whereas
                                ' the add method refuses to run without one.
                                .Parameters.AddWithValue("@NetworkName", If(GuestNic.NetworkName, ""))
                                .Parameters.AddWithValue("@NicType", If(GuestNic.NICType, ""))
                                ' SwitchPort is written here and is absent from the insert, so
                                ' this method is the one in this file that sets it.
                                .Parameters.AddWithValue("@SwitchPort", GuestNic.SwitchPort)
                                .Parameters.AddWithValue("@vmInfrastructureID", If(GuestNic.vmInfrastructureID, ""))
                                .Parameters.AddWithValue("@vmInstanceUUID", If(GuestNic.vmInstanceUUID, ""))
                                ' Name appears only in the WHERE clause, so an update can never
                                ' rename a NIC. It finds the row by name and changes the other
                                ' columns.
                                .Parameters.AddWithValue("@Name", GuestNic.Name)
                                ' As with delete, True is returned even if zero rows were updated.
                                .ExecuteNonQuery()
                            End With
                        End Using
                    End Using
                    ' True means the statement ran without throwing.
                    Return True
                Catch ex As Exception
                    ' The log text says vmUpdateInfrastructureNetwork, not this method's name. Log
                    ' searches must use that text.
                    RaiseEvent LogDBError("vmUpdateInfrastructureNetwork : Writing Data failed ", ex.Message)
                    Return False
                End Try
            End If

            ' Reached only when the type is not MSSQL.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' The same columns and keys as the MSSQL update, without the ROWLOCK hint.
                Dim queryString As String =
                    "UPDATE vmInfrastructureDeviceGuestNic set Connected = @Connected, IPAddress = @IPAddress, " &
                    "IPv6Address = @IPv6Address, MacAddress = @MacAddress, NetworkName = @NetworkName, " &
                    "NicType = @NicType, SwitchPort = @SwitchPort where vmInfrastructureID = @vmInfrastructureID and vmInstanceUUID = @vmInstanceUUID " &
                    "and Name = @Name"

                Try
                    Using sqlConnection1 As New MySqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using sqlCommand As New MySqlCommand()
                            With sqlCommand
                                .Connection = sqlConnection1
                                .CommandText = queryString
                                .Parameters.AddWithValue("@Connected", bConnected)
                                .Parameters.AddWithValue("@IPAddress", GuestNic.IPAddress)
                                .Parameters.AddWithValue("@IPv6Address", GuestNic.IPv6Address)
                                .Parameters.AddWithValue("@MacAddress", GuestNic.MacAddress)
                                .Parameters.AddWithValue("@NetworkName", If(GuestNic.NetworkName, ""))
                                .Parameters.AddWithValue("@NicType", If(GuestNic.NICType, ""))
                                .Parameters.AddWithValue("@SwitchPort", GuestNic.SwitchPort)
                                .Parameters.AddWithValue("@vmInfrastructureID", If(GuestNic.vmInfrastructureID, ""))
                                .Parameters.AddWithValue("@vmInstanceUUID", If(GuestNic.vmInstanceUUID, ""))
                                .Parameters.AddWithValue("@Name", GuestNic.Name)
                                ' The affected-row count is ignored here as well.
                                .ExecuteNonQuery()
                            End With
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' Raised in every case, with the same vmUpdateInfrastructureNetwork text as
                    ' the MSSQL branch.
                    RaiseEvent LogDBError("vmUpdateInfrastructureNetwork : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If

            ' Nothing becomes False here.
            Return Nothing
        Catch ex As Exception
            ' Outer failures are reported only in debug mode, still under the
            ' vmUpdateInfrastructureNetwork name.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("vmUpdateInfrastructureNetwork ", ex.Message)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Status reports whether the query ran. StatusText carries the answer, "TRUE" or "FALSE". A
    ''' False Status with a message means validation or the database failed. Returns Nothing when
    ''' the database type is neither MSSQL nor MYSQL.
    ''' </summary>
    Public Function vmcheckIfExistInfrastructureDeviceGuestNicByNicName(ByVal vmInfrastructureID As String, ByVal Name As String, ByVal vmInstanceUUID As String) As PelbeVel.VMActionResult
        ' Filled by the adapter. Only its row count is read, never the column values.
        Dim mContent As New DataSet
        ' Created before any check, so the validation returns and the outer Catch can all fill in
        ' and return the same object.
        Dim mvmActionResult As New PelbeVel.VMActionResult
        Try
            ' A missing infrastructure id returns Status False with no query run and no event
            ' raised.
            If String.IsNullOrEmpty(vmInfrastructureID) = True Then
                mvmActionResult.Status = False
                mvmActionResult.StatusText = "Missing vmInfrastructureID"
                Return mvmActionResult
            End If

            ' vmInstanceUUID is not required. A null value is sent as an empty string.
            If String.IsNullOrEmpty(Name) = True Then
                mvmActionResult.Status = False
                mvmActionResult.StatusText = "Missing Name"
                Return mvmActionResult
            End If

            ' Every path in this branch returns, so the MySQL block runs only for other database
            ' types.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Three columns are selected, but the code uses only the number of rows returned.
                Dim queryString As String = "Select vmInfrastructureID, vmInstanceUUID, Name from vmInfrastructureDeviceGuestNic where name = @Name" &
                    " and vmInfrastructureID = @vmInfrastructureID and vmInstanceUUID = @vmInstanceUUID"
                Try
                    Using sqlConnection1 As New SqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using sqlCommand As SqlCommand = New SqlCommand(queryString, sqlConnection1)
                            ' Bound as is, because Name was checked for empty above.
                            sqlCommand.Parameters.AddWithValue("@Name", Name)
                            ' Bound as is, because vmInfrastructureID was checked for empty above.
                            sqlCommand.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            sqlCommand.Parameters.AddWithValue("@vmInstanceUUID", If(vmInstanceUUID, ""))
                            Using sqlDataAdapter As SqlDataAdapter = New SqlDataAdapter()
                                sqlDataAdapter.SelectCommand = sqlCommand
                                ' The connection is already open, so Fill leaves it open until the
                                ' Using closes it.
                                sqlDataAdapter.Fill(mContent)

                                ' One or more matching rows count as existing. Only zero rows
                                ' give StatusText "FALSE".
                                If mContent.Tables(0).Rows.Count >= 1 Then
                                    'ok record was found
                                    mvmActionResult.Status = True
                                    ' A duplicate NIC entry (two or more rows) also lands here as
                                    ' "TRUE".
                                    mvmActionResult.StatusText = "TRUE"
                                    Return mvmActionResult
                                Else
                                    ' Status stays True because the query succeeded. Callers must
                                    ' read StatusText, not Status, to learn whether the NIC
                                    ' exists.
                                    mvmActionResult.Status = True
                                    mvmActionResult.StatusText = "FALSE"
                                    Return mvmActionResult
                                End If

                            End Using
                        End Using
                    End Using

                Catch ex As Exception
                    ' The MSSQL branch always raises the event with the full exception text. The
                    ' MySQL branch does so only when DebugDBClass is set.
                    RaiseEvent LogDBError("vmcheckIfExistInfrastructureDeviceGuestNicByNicName : reading data failed ", ex.ToString)

                    ' Status False together with a StatusText that starts with "Failed Database
                    ' Query" marks a database error, as opposed to an answer of "FALSE".
                    mvmActionResult.Status = False
                    mvmActionResult.StatusText = "Failed Database Query - vmcheckIfExistInfrastructureDeviceGuestNicByNicName - " & ex.Message.ToString
                    Return mvmActionResult
                Finally
                    ' Runs after the result object is returned, and has no effect on it.
                    mContent = Nothing
                End Try

            End If

            ' The MySQL check mirrors the MSSQL one, including the "TRUE" and "FALSE" StatusText
            ' values.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Dim queryString As String = "Select vmInfrastructureID, vmInstanceUUID, Name from vmInfrastructureDeviceGuestNic where name = @Name" &
                    " and vmInfrastructureID = @vmInfrastructureID and vmInstanceUUID = @vmInstanceUUID"
                Try
                    Using sqlConnection1 As New MySqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using sqlCommand As MySqlCommand = New MySqlCommand(queryString, sqlConnection1)
                            sqlCommand.Parameters.AddWithValue("@Name", Name)
                            sqlCommand.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            sqlCommand.Parameters.AddWithValue("@vmInstanceUUID", If(vmInstanceUUID, ""))
                            Using sqlDataAdapter As MySqlDataAdapter = New MySqlDataAdapter()
                                sqlDataAdapter.SelectCommand = sqlCommand
                                sqlDataAdapter.Fill(mContent)

                                ' The same rule applies: at least one row means "TRUE", zero rows
                                ' means "FALSE", and Status stays True either way.
                                If mContent.Tables(0).Rows.Count >= 1 Then
                                    'ok record was found
                                    mvmActionResult.Status = True
                                    mvmActionResult.StatusText = "TRUE"
                                    Return mvmActionResult
                                Else
                                    mvmActionResult.Status = True
                                    mvmActionResult.StatusText = "FALSE"
                                    Return mvmActionResult
                                End If

                            End Using
                        End Using
                    End Using


                Catch ex As Exception
                    ' Unlike the MSSQL branch, the event is raised only in debug mode, and only
                    ' with ex.Message.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("vmcheckIfExistInfrastructureDeviceGuestNicByNicName", ex.Message)
                    End If
                    ' The failure is still returned in the result object even when no event was
                    ' raised.
                    mvmActionResult.Status = False
                    mvmActionResult.StatusText = "Failed Database Query - vmcheckIfExistInfrastructureDeviceGuestNicByNicName - " & ex.Message.ToString
                    Return mvmActionResult
                Finally
                    mContent = Nothing
                End Try
            End If
            ' This path returns a null reference, not a result object with Status False. Callers
            ' that read Status directly would throw here.
            Return Nothing
        Catch ex As Exception
            ' Reached only for failures outside the database branches. No event is raised here.
            mvmActionResult.Status = False
            ' The same message format as the branch failures, so callers cannot tell from
            ' StatusText alone where the failure happened.
            mvmActionResult.StatusText = "Failed Database Query - vmcheckIfExistInfrastructureDeviceGuestNicByNicName - " & ex.Message.ToString
            Return mvmActionResult
        End Try
    End Function

End Class
