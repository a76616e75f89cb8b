' Reads the logical disks recorded for one device and adds, updates, deletes or looks up physical
' disk rows, for a SQL Server or a MySQL database. Each method picks its branch from the
' configured database type, opens a new connection from mConnectionsString, runs one parameterized
' command and disposes everything through Using blocks before returning. The SQL Server and MySQL
' branches run the same statements with their own client classes, and only the SQL Server update
' adds a ROWLOCK hint. Failures are not thrown to the caller: they become Nothing or False,
' sometimes after a LogDBError event.
Option Strict On

Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient


Partial Public Class LogDB
    Implements mdInterface.LogDbClass

#Region "Asset_HW_LogicalDisk"

    ''' <summary>
    ''' Returns one Asset_HW_LogicalDisk for each row whose DeviceID matches, or an empty list when
    ''' none match. Nothing means a read failure or an unrecognised database type, so callers should
    ''' treat Nothing differently from an empty list.
    ''' </summary>
    Public Function Get_Asset_HW_LogicalDisksAsList(DeviceID As String) As List(Of PelbeVel.Asset_HW_LogicalDisk) Implements mdInterface.LogDbClass.Get_Asset_HW_LogicalDisksAsList
        Dim sql As String
        Dim dt As New DataSet
        Dim _ReturnValue As New List(Of PelbeVel.Asset_HW_LogicalDisk)
        Try

            ' Each database type has its own branch. When mDBDatabaseType matches neither MSSQL
            ' nor MYSQL, both branches are skipped and the method reaches the final Return
            ' Nothing.
            If mDBDatabaseType = DatabaseType.MSSQL Then

                ' The row mapping below reads columns by position (0 = DeviceID through 8 =
                ' Description). Reordering, inserting or removing a column in this SELECT shifts
                ' every index, so both branches' mappings must change with it.
                sql = "Select DeviceID, Name, totalSize, FreeSpace, UsedSpace,Filesystem, MediaType, SerialNumber, Description from Asset_HW_LogicalDisk where DeviceID = @DeviceID"
                Try
                    Using mClientDB = New SqlClient.SqlConnection(mConnectionsString)
                        mClientDB.Open()
                        Using mCommand As SqlCommand = New SqlCommand(sql, mClientDB)
                            ' A Nothing DeviceID is sent as an empty string, so it matches only
                            ' rows whose DeviceID is empty rather than raising an error.
                            mCommand.Parameters.AddWithValue("@DeviceID", If(DeviceID, String.Empty))
                            Using mDataAdp As SqlDataAdapter = New SqlDataAdapter
                                mDataAdp.SelectCommand = mCommand
                                ' Fill adds a table to the DataSet even when the query returns no
                                ' rows, so Tables(0) exists with zero rows and the loop below
                                ' yields an empty list.
                                mDataAdp.Fill(dt)


                                ' If Fill had added no table, Tables(0) would throw before
                                ' IsNothing is evaluated. That exception reaches the Catch below,
                                ' which also returns Nothing.
                                If IsNothing(dt.Tables(0)) = False Then
                                    For Each row As DataRow In dt.Tables(0).Rows
                                        If IsNothing(row) = False Then
                                            Dim mAsset As New PelbeVel.Asset_HW_LogicalDisk
                                            ' DeviceID has no DBNull check. A DBNull value becomes
                                            ' an empty string here because DBNull.ToString returns
                                            ' "".
                                            mAsset.deviceID = row(0).ToString
                                            If IsDBNull(row(1)) = False Then
                                                mAsset.Name = row(1).ToString
                                            Else
                                                mAsset.Name = ""
                                            End If
                                            If IsDBNull(row(2)) = False Then
                                                ' NULL numeric columns become 0 and NULL text
                                                ' columns become "". For example, a row with
                                                ' totalSize 500 and FreeSpace NULL gives Totalsize =
                                                ' 500 and FreeSpace = 0. A stored value that CType
                                                ' cannot convert to Long throws, and the whole call
                                                ' returns Nothing instead of a partial list.
                                                mAsset.Totalsize = CType(row(2), Long)
                                            Else
                                                mAsset.Totalsize = 0
                                            End If
                                            If IsDBNull(row(3)) = False Then
                                                mAsset.FreeSpace = CType(row(3), Long)
                                            Else
                                                mAsset.FreeSpace = 0
                                            End If
                                            If IsDBNull(row(4)) = False Then
                                                mAsset.UsedSpace = CType(row(4), Long)
                                            Else
                                                mAsset.UsedSpace = 0
                                            End If
                                            If IsDBNull(row(5)) = False Then
                                                mAsset.FileSystem = row(5).ToString
                                            Else
                                                mAsset.FileSystem = ""
                                            End If
                                            If IsDBNull(row(6)) = False Then
                                                ' MediaType is converted to Integer, not Long like
                                                ' the size columns, so a stored value outside the
                                                ' Integer range throws and lands in the Catch.
                                                mAsset.MediaType = CType(row(6), Integer)
                                            Else
                                                mAsset.MediaType = 0
                                            End If
                                            If IsDBNull(row(7)) = False Then
                                                mAsset.SerialNumber = row(7).ToString
                                            Else
                                                mAsset.SerialNumber = ""
                                            End If
                                            If IsDBNull(row(8)) = False Then
                                                mAsset.Description = row(8).ToString
                                            Else
                                                mAsset.Description = ""
                                            End If
                                            _ReturnValue.Add(mAsset)
                                        End If
                                    Next

                                    ' A successful read returns here, so the MYSQL check below
                                    ' runs only when this branch was not taken.
                                    Return _ReturnValue
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' The SQL Server branch raises LogDBError with the full exception text every
                    ' time. The MySQL branch raises it only when DebugDBClass is set, and then
                    ' with the message only.
                    RaiseEvent LogDBError("Get_Asset_HW_LogicalDisksAsList : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    dt = Nothing
                End Try
            End If

            ' Runs the same SELECT with the MySQL client classes. The Long and Integer casts below
            ' depend on the column types that provider returns.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                sql = "Select DeviceID, Name, totalSize, FreeSpace, UsedSpace,Filesystem, MediaType, SerialNumber, Description from Asset_HW_LogicalDisk where DeviceID = @DeviceID"
                Try
                    Using mClientDB = New MySqlConnection(mConnectionsString)
                        mClientDB.Open()
                        Using mCommand As MySqlCommand = New MySqlCommand(sql, mClientDB)
                            ' The @DeviceID name works here because the MySQL provider accepts the
                            ' @ prefix for parameters.
                            mCommand.Parameters.AddWithValue("@DeviceID", If(DeviceID, String.Empty))
                            Using mDataAdp As MySqlDataAdapter = New MySqlDataAdapter
                                mDataAdp.SelectCommand = mCommand

                                mDataAdp.Fill(dt)


                                If IsNothing(dt.Tables(0)) = False Then
                                    For Each row As DataRow In dt.Tables(0).Rows
                                        If IsNothing(row) = False Then
                                            Dim mAsset As New PelbeVel.Asset_HW_LogicalDisk
                                            mAsset.deviceID = row(0).ToString
                                            If IsDBNull(row(1)) = False Then
                                                mAsset.Name = row(1).ToString
                                            Else
                                                mAsset.Name = ""
                                            End If
                                            If IsDBNull(row(2)) = False Then
                                                mAsset.Totalsize = CType(row(2), Long)
                                            Else
                                                mAsset.Totalsize = 0
                                            End If
                                            If IsDBNull(row(3)) = False Then
                                                mAsset.FreeSpace = CType(row(3), Long)
                                            Else
                                                mAsset.FreeSpace = 0
                                            End If
                                            If IsDBNull(row(4)) = False Then
                                                mAsset.UsedSpace = CType(row(4), Long)
                                            Else
                                                mAsset.UsedSpace = 0
                                            End If
                                            If IsDBNull(row(5)) = False Then
                                                mAsset.FileSystem = row(5).ToString
                                            Else
                                                mAsset.FileSystem = ""
                                            End If
                                            If IsDBNull(row(6)) = False Then
                                                mAsset.MediaType = CType(row(6), Integer)
                                            Else
                                                mAsset.MediaType = 0
                                            End If
                                            If IsDBNull(row(7)) = False Then
                                                mAsset.SerialNumber = row(7).ToString
                                            Else
                                                mAsset.SerialNumber = ""
                                            End If
                                            If IsDBNull(row(8)) = False Then
                                                mAsset.Description = row(8).ToString
                                            Else
                                                mAsset.Description = ""
                                            End If
                                            _ReturnValue.Add(mAsset)
                                        End If
                                    Next

                                    Return _ReturnValue
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' With DebugDBClass off, a MySQL read failure returns Nothing without raising
                    ' any event.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("Get_Asset_HW_LogicalDisksAsList", ex.Message)
                    End If
                    Return Nothing
                End Try
            End If
            ' Reached only when the database type matched neither branch.
            Return Nothing
        Catch ex As Exception
            ' Catches anything thrown outside the inner Try blocks. It returns Nothing without
            ' raising LogDBError.
            Return Nothing
        End Try
    End Function

#End Region

#Region "Asset_HW_PhysicalDisk"

    ''' <summary>
    ''' Inserts a single row and returns True once ExecuteNonQuery completes. It does not check for
    ''' an existing row with the same DeviceID and Name. CheckIfExist_Asset_HW_PhysicalDisk is the
    ''' lookup a caller can use to avoid a duplicate.
    ''' </summary>
    Public Function Add_Asset_HW_PhysicalDisk(Asset As PelbeVel.Asset_HW_PhysicalDisk) As Boolean Implements mdInterface.LogDbClass.Add_Asset_HW_PhysicalDisk
        Dim Sql As String

        Try
            ' A Nothing asset or an empty deviceID is rejected before any connection is opened. A
            ' blank DeviceID is never inserted here.
            If IsNothing(Asset) = True Then
                Return False
            End If

            If String.IsNullOrEmpty(Asset.deviceID) Then
                Return False
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                Sql = "INSERT INTO Asset_HW_PhysicalDisk (DeviceID, Name, Description, SerialNumber, Size) VALUES (@DeviceID,@Name,@Description,@SerialNumber,@Size)"
                Try
                    Using mClientDB = New SqlClient.SqlConnection(mConnectionsString)
                        mClientDB.Open()
                        Using mCommand As SqlCommand = New SqlCommand
                            mCommand.Connection = mClientDB
                            mCommand.CommandText = Sql
                            mCommand.Parameters.AddWithValue("@DeviceID", Asset.deviceID)
                            ' Nothing values for Name, Description and SerialNumber are stored as
                            ' empty strings, so these columns never receive NULL from this method.
                            ' Name is part of the key used by Update, Delete and CheckIfExist.
                            mCommand.Parameters.AddWithValue("@Name", If(Asset.Name, String.Empty))
                            mCommand.Parameters.AddWithValue("@Description", If(Asset.Description, String.Empty))
                            mCommand.Parameters.AddWithValue("@SerialNumber", If(Asset.SerialNumber, String.Empty))
                            ' Size is passed without a fallback, so its value goes into the Size
                            ' column unchanged.
                            mCommand.Parameters.AddWithValue("@Size", Asset.Size)
                            mCommand.ExecuteNonQuery()
                        End Using
                    End Using

                    ' True means only that no exception occurred. The affected row count from
                    ' ExecuteNonQuery is not checked.
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("Add_Asset_HW_PhysicalDisk : Writing Data failed ", ex.Message)
                    Return False
                End Try
            End If

            ' When neither type matches, the function ends without an explicit Return and VB
            ' returns the Boolean default, False.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Sql = "INSERT INTO Asset_HW_PhysicalDisk (DeviceID, Name, Description, SerialNumber, Size) VALUES (@DeviceID,@Name,@Description,@SerialNumber,@Size)"
                Try
                    Using mClientDB = New MySqlConnection(mConnectionsString)
                        mClientDB.Open()
                        Using mCommand As MySqlCommand = New MySqlCommand
                            mCommand.Connection = mClientDB
                            mCommand.CommandText = Sql
                            mCommand.Parameters.AddWithValue("@DeviceID", Asset.deviceID)
                            mCommand.Parameters.AddWithValue("@Name", If(Asset.Name, String.Empty))
                            mCommand.Parameters.AddWithValue("@Description", If(Asset.Description, String.Empty))
                            mCommand.Parameters.AddWithValue("@SerialNumber", If(Asset.SerialNumber, String.Empty))
                            mCommand.Parameters.AddWithValue("@Size", Asset.Size)
                            mCommand.ExecuteNonQuery()
                        End Using
                    End Using

                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("Add_Asset_HW_PhysicalDisk : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If
        Catch ex As Exception
            ' Catches errors outside the inner Try blocks. It raises LogDBError only when
            ' DebugDBClass is set.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("Add_Asset_HW_PhysicalDisk ", ex.Message)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the rows matching both DeviceID and Name. The result is True after any successful
    ''' execution, including when zero rows matched.
    ''' </summary>
    Public Function Delete_Asset_HW_PhysicalDisk(DeviceID As String, Name As String) As Boolean Implements mdInterface.LogDbClass.Delete_Asset_HW_PhysicalDisk
        Dim sql As String
        Try
            ' An empty DeviceID is refused. A Nothing Name is turned into an empty string below,
            ' so it deletes only rows whose Name is empty.
            If String.IsNullOrEmpty(DeviceID) Then
                Return False
            End If
            ' The branch here is chosen from SelectedDatabaseType, while the other methods in this
            ' file read mDBDatabaseType.
            If SelectedDatabaseType = DatabaseType.MSSQL Then

                sql = "Delete from Asset_HW_PhysicalDisk where DeviceID = @DeviceID and Name = @Name"
                Try
                    Using mClientDB = New SqlClient.SqlConnection(mConnectionsString)
                        mClientDB.Open()
                        Using mCommand As SqlCommand = New SqlCommand(sql, mClientDB)
                            mCommand.Parameters.AddWithValue("@DeviceID", DeviceID)
                            mCommand.Parameters.AddWithValue("@Name", If(Name, String.Empty))
                            mCommand.ExecuteNonQuery()
                        End Using
                    End Using

                    ' Returns True even when zero rows were deleted, because ExecuteNonQuery's row
                    ' count is ignored.
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("Delete_Asset_HW_PhysicalDisk : Delete data failed ", ex.Message)
                    Return False
                End Try
            End If
            If SelectedDatabaseType = DatabaseType.MYSQL Then

                sql = "Delete from Asset_HW_PhysicalDisk where DeviceID = @DeviceID and Name = @Name"
                Try
                    Using mClientDB = New MySqlConnection(mConnectionsString)
                        mClientDB.Open()
                        Using mCommand As MySqlCommand = New MySqlCommand(sql, mClientDB)
                            mCommand.Parameters.AddWithValue("@DeviceID", DeviceID)
                            mCommand.Parameters.AddWithValue("@Name", If(Name, String.Empty))
                            mCommand.ExecuteNonQuery()
                        End Using
                    End Using

                    Return True
                Catch ex As Exception
                    ' On MySQL a delete failure is logged only when DebugDBClass is set. The SQL
                    ' Server branch above logs every failure.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("Delete_Asset_HW_PhysicalDisk", ex.Message)
                    End If
                    Return False
                End Try
            End If
        Catch ex As Exception
            ' Reached only for exceptions outside the inner blocks, and returns False without
            ' logging.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites Size, Description and SerialNumber on the rows keyed by DeviceID and Name.
    ''' Neither key column can be changed through this method. It returns True when the statement
    ''' runs, whether or not any row matched.
    ''' </summary>
    Public Function Update_Asset_HW_PhysicalDisk(Asset As PelbeVel.Asset_HW_PhysicalDisk) As Boolean Implements mdInterface.LogDbClass.Update_Asset_HW_PhysicalDisk
        Dim Sql As String
        Try
            ' Only a Nothing asset is rejected. Unlike Add, an empty or Nothing deviceID passes
            ' this check and is sent as an empty string, so the update then targets rows with an
            ' empty DeviceID.
            If IsNothing(Asset) = True Then
                Return False
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The ROWLOCK table hint asks SQL Server to lock only the affected rows. The MySQL
                ' statement below has no equivalent hint.
                Sql = "UPDATE Asset_HW_PhysicalDisk with (ROWLOCK) set Size = @Size, Description = @Description, SerialNumber = @SerialNumber where DeviceID = @DeviceID and Name = @Name"
                Try
                    Using mClientDB = New SqlClient.SqlConnection(mConnectionsString)
                        mClientDB.Open()
                        Using mCommand As SqlCommand = New SqlCommand
                            mCommand.Connection = mClientDB
                            mCommand.CommandText = Sql
                            mCommand.Parameters.AddWithValue("@Size", Asset.Size)
                            mCommand.Parameters.AddWithValue("@Description", If(Asset.Description, String.Empty))
                            mCommand.Parameters.AddWithValue("@SerialNumber", If(Asset.SerialNumber, String.Empty))
                            ' Parameters are matched by name, so adding them in a different order
                            ' from the placeholders in the SQL does not change the result.
                            mCommand.Parameters.AddWithValue("@DeviceID", If(Asset.deviceID, String.Empty))
                            mCommand.Parameters.AddWithValue("@Name", If(Asset.Name, String.Empty))
                            mCommand.ExecuteNonQuery()
                        End Using
                    End Using

                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("Update_Asset_HW_PhysicalDisk : Writing Data failed ", ex.Message)
                    Return False
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' Apart from the missing ROWLOCK hint, this is the same UPDATE with the same
                ' parameters as the SQL Server branch.
                Sql = "UPDATE Asset_HW_PhysicalDisk set Size = @Size, Description = @Description, SerialNumber = @SerialNumber where DeviceID = @DeviceID and Name = @Name"
                Try
                    Using mClientDB = New MySqlConnection(mConnectionsString)
                        mClientDB.Open()
                        Using mCommand As MySqlCommand = New MySqlCommand
                            mCommand.Connection = mClientDB
                            mCommand.CommandText = Sql
                            mCommand.Parameters.AddWithValue("@Size", Asset.Size)
                            mCommand.Parameters.AddWithValue("@Description", If(Asset.Description, String.Empty))
                            mCommand.Parameters.AddWithValue("@SerialNumber", If(Asset.SerialNumber, String.Empty))
                            mCommand.Parameters.AddWithValue("@DeviceID", If(Asset.deviceID, String.Empty))
                            mCommand.Parameters.AddWithValue("@Name", If(Asset.Name, String.Empty))
                            mCommand.ExecuteNonQuery()
                        End Using
                    End Using

                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("Update_Asset_HW_PhysicalDisk : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If
        Catch ex As Exception
            ' Catches errors outside the inner blocks and raises LogDBError only when DebugDBClass
            ' is set.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("Update_Asset_HW_PhysicalDisk ", ex.Message)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks whether a physical disk row exists for the DeviceID and Name pair. Both values must
    ''' be non-empty: an empty DeviceID or Name returns False without querying.
    ''' </summary>
    Public Function CheckIfExist_Asset_HW_PhysicalDisk(DeviceID As String, Name As String) As Boolean Implements mdInterface.LogDbClass.CheckIfExist_Asset_HW_PhysicalDisk
        Dim sql As String
        Dim dt As New DataSet
        Try
            If String.IsNullOrEmpty(DeviceID) Then
                Return False
            End If
            If String.IsNullOrEmpty(Name) Then
                Return False
            End If
            ' Only DeviceID is selected, because the method needs the row count, not the row data.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                sql = "Select DeviceID from Asset_HW_PhysicalDisk where DeviceID = @DeviceID and Name = @Name"
                Try
                    Using mClientDB = New SqlClient.SqlConnection(mConnectionsString)
                        mClientDB.Open()
                        Using mCommand As SqlCommand = New SqlCommand(sql, mClientDB)
                            mCommand.Parameters.AddWithValue("@DeviceID", DeviceID)
                            mCommand.Parameters.AddWithValue("@Name", Name)
                            Using mDataAdp As SqlDataAdapter = New SqlDataAdapter
                                mDataAdp.SelectCommand = mCommand
                                mDataAdp.Fill(dt)

                                ' True when one or more rows match, duplicates included. Only
                                ' zero rows give False.
                                If dt.Tables(0).Rows.Count >= 1 Then
                                    Return True
                                Else
                                    Return False
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' A read failure also returns False, so a caller cannot tell a missing row
                    ' from a failed query. Using the result to decide between Add and Update can
                    ' therefore lead to an insert after a failed check.
                    RaiseEvent LogDBError("CheckIfExist_Asset_HW_PhysicalDisk : reading data failed ", ex.ToString)
                    Return False
                Finally
                    dt = Nothing
                End Try
            End If

            ' The MySQL branch uses the same row-count test as the SQL Server branch.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                sql = "Select DeviceID from Asset_HW_PhysicalDisk where DeviceID = @DeviceID and Name = @Name"
                Try
                    Using mClientDB = New MySqlConnection(mConnectionsString)
                        mClientDB.Open()
                        Using mCommand As MySqlCommand = New MySqlCommand(sql, mClientDB)
                            mCommand.Parameters.AddWithValue("@DeviceID", DeviceID)
                            mCommand.Parameters.AddWithValue("@Name", Name)
                            Using mDataAdp As MySqlDataAdapter = New MySqlDataAdapter
                                mDataAdp.SelectCommand = mCommand

                                mDataAdp.Fill(dt)

                                If dt.Tables(0).Rows.Count >= 1 Then
                                    Return True
                                Else
                                    Return False
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' Unlike the other MySQL catch blocks in this file, this one raises LogDBError
                    ' whether or not DebugDBClass is set.
                    RaiseEvent LogDBError("CheckIfExist_Asset_HW_PhysicalDisk", ex.Message)
                    Return False
                End Try
            End If
            ' Reached when the database type matches neither branch.
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

End Class
