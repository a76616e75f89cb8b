' Reads and writes device hardware rows in two tables, physical disks (read only) and processors
' (insert, update, delete, existence check and read), against either SQL Server or MySQL. Each
' method picks its branch from the class's database type setting and runs the same SQL through the
' matching client library. Every call opens its own connection from the shared connection string,
' binds values as named parameters, and releases connection, command and adapter through Using
' blocks, so no connection state carries between calls. Failures become False or Nothing instead
' of exceptions; some are also reported through the LogDBError event. Processor rows are matched
' by the DeviceID and Name pair, which CheckIfExist_Asset_HW_Processor can test before choosing
' between Add and Update.
Imports System.Data.OleDb
Imports pelbeVel
Imports System.Data.SqlClient
Imports MySql.Data
Imports MySql.Data.MySqlClient

Partial Public Class LogDB
    Implements mdInterface.LogDbClass


#Region "Asset_HW_PhysicalDisks"



    ''' <summary>
    ''' Builds one Asset_HW_PhysicalDisk per row whose DeviceID matches. An empty list means the
    ''' query ran and matched nothing. Nothing means the query failed, or the database type was
    ''' neither MSSQL nor MYSQL. Callers must tell these two cases apart.
    ''' </summary>
    Public Function Get_Asset_HW_PhysicalDisksAsList(DeviceID As String) As List(Of Asset_HW_PhysicalDisk)
        Dim strSQL As String
        Dim ds As New DataSet
        Dim mPhysicalDisk As Asset_HW_PhysicalDisk
        Dim mArray As New List(Of Asset_HW_PhysicalDisk)
        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                strSQL = "Select DeviceID, Name, Description, SerialNumber, Size from Asset_HW_PhysicalDisk where DeviceID = @DeviceID"
                Try
                    Using SQLConn As New SqlConnection(mConnectionsString)
                        SQLConn.Open()
                        Using command As SqlCommand = New SqlCommand(strSQL, SQLConn)
                            ' A Nothing DeviceID is sent as an empty string, so the parameter
                            ' always has a value. The query then matches only rows whose DeviceID
                            ' is empty.
                            command.Parameters.AddWithValue("@DeviceID", If(DeviceID, ""))
                            Using da As New SqlDataAdapter
                                da.SelectCommand = command
                                da.Fill(ds)
                                Dim row As DataRow
                                ' Filling from a SELECT creates a result table even when no rows
                                ' match. For zero matches the loop runs no times and the empty
                                ' list is returned.
                                If Not IsNothing(ds.Tables.Item(0)) Then
                                    For Each row In ds.Tables.Item(0).Rows
                                        If Not IsNothing(row) Then
                                            mPhysicalDisk = New Asset_HW_PhysicalDisk
                                            ' Columns are read by position, so indexes 0 to 4 must
                                            ' stay in the same order as the SELECT list. DeviceID
                                            ' has no DBNull check, but DBNull.ToString yields an
                                            ' empty string, so the result is the same as the
                                            ' guarded columns.
                                            mPhysicalDisk.deviceID = row.Item(0).ToString

                                            ' Each nullable text column falls back to an empty
                                            ' string. Callers never receive Nothing in these
                                            ' properties, and a stored NULL looks the same as a
                                            ' stored empty string.
                                            If Not IsDBNull(row.Item(1)) Then mPhysicalDisk.Name = row.Item(1).ToString Else mPhysicalDisk.Name = ""
                                            If Not IsDBNull(row.Item(2)) Then mPhysicalDisk.Description = row.Item(2).ToString Else mPhysicalDisk.Description = ""
                                            If Not IsDBNull(row.Item(3)) Then mPhysicalDisk.SerialNumber = row.Item(3).ToString Else mPhysicalDisk.SerialNumber = ""
                                            ' CLng keeps values beyond the Integer limit of
                                            ' 2,147,483,647; for example, 500107862016 converts
                                            ' intact. A NULL size becomes 0, so 0 stands for both
                                            ' a missing and a zero value.
                                            If Not IsDBNull(row.Item(4)) Then mPhysicalDisk.Size = CLng(row.Item(4)) Else mPhysicalDisk.Size = 0

                                            mArray.Add(mPhysicalDisk)
                                        End If
                                    Next
                                    Return mArray
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    RaiseEvent LogDBError("Get_Asset_HW_PhysicalDisksAsList : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    ' The Finally runs after the Return value has been taken, so clearing ds does
                    ' not affect the list already being returned.
                    ds = Nothing
                End Try
            End If
            ' Same query and row mapping as the SQL Server branch, using MySqlClient. MySqlClient
            ' also accepts the @DeviceID parameter name. Only this branch's errors depend on
            ' DebugDBClass before LogDBError is raised.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                strSQL = "Select DeviceID, Name, Description, SerialNumber, Size from Asset_HW_PhysicalDisk where DeviceID = @DeviceID"
                Try
                    Using SQLConn As New MySqlConnection(mConnectionsString)
                        SQLConn.Open()
                        Using command As MySqlCommand = New MySqlCommand(strSQL, SQLConn)
                            command.Parameters.AddWithValue("@DeviceID", If(DeviceID, ""))
                            Using da As New MySqlDataAdapter
                                da.SelectCommand = command
                                da.Fill(ds)
                                Dim row As DataRow

                                If Not IsNothing(ds.Tables.Item(0)) Then
                                    For Each row In ds.Tables.Item(0).Rows
                                        If Not IsNothing(row) Then
                                            mPhysicalDisk = New Asset_HW_PhysicalDisk
                                            mPhysicalDisk.deviceID = row.Item(0).ToString
                                            If Not IsDBNull(row.Item(1)) Then mPhysicalDisk.Name = row.Item(1).ToString Else mPhysicalDisk.Name = ""
                                            If Not IsDBNull(row.Item(2)) Then mPhysicalDisk.Description = row.Item(2).ToString Else mPhysicalDisk.Description = ""
                                            If Not IsDBNull(row.Item(3)) Then mPhysicalDisk.SerialNumber = row.Item(3).ToString Else mPhysicalDisk.SerialNumber = ""
                                            If Not IsDBNull(row.Item(4)) Then mPhysicalDisk.Size = CLng(row.Item(4)) Else mPhysicalDisk.Size = 0
                                            mArray.Add(mPhysicalDisk)
                                        End If
                                    Next
                                    Return mArray
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' Unlike the SQL Server branch, which always raises the event with the full
                    ' exception text, this one raises it only in debug mode and passes just the
                    ' message.
                    If DebugDBClass = True Then RaiseEvent LogDBError("Get_Asset_HW_PhysicalDisksAsList", ex.Message)
                    Return Nothing
                End Try
            End If

            ' Reached only when mDBDatabaseType is neither MSSQL nor MYSQL, because both branches
            ' return from every path.
            Return Nothing

        Catch ex As Exception

            ' Catches anything thrown outside the inner Try blocks and returns Nothing without
            ' raising LogDBError.
            Return Nothing
        End Try
    End Function

#End Region

#Region "Asset_HW_Processor"
    ''' <summary>
    ''' Inserts one processor row and returns True when the statement runs without an exception. It
    ''' does not check for an existing row with the same DeviceID and Name, so repeated calls
    ''' attempt repeated inserts.
    ''' </summary>
    Public Function Add_Asset_HW_Processor(Asset As Asset_HW_Processor) As Boolean Implements mdInterface.LogDbClass.Add_Asset_HW_Processor
        Dim strSQL As String

        Try
            ' A missing asset or an empty deviceID returns False before any connection is opened,
            ' and no event is raised for it.
            If IsNothing(Asset) Then
                Return False
            End If

            If String.IsNullOrEmpty(Asset.deviceID) Then
                Return False
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                strSQL = "INSERT INTO Asset_HW_Processor (DeviceID, Name, Description, DataWidth, Cores, Clockspeed) VALUES (@DeviceID, @Name, @Description, @DataWidth, @Cores, @ClockSpeed)"

                Try
                    Using cn As New SqlConnection(Me.mConnectionsString)
                        cn.Open()
                        Using myCmd As New SqlCommand()
                            myCmd.Connection = cn
                            myCmd.CommandText = strSQL
                            myCmd.Parameters.AddWithValue("@DeviceID", Asset.deviceID)
                            ' Text fields are coalesced to empty strings. DataWidth, Cores and
                            ' ClockSpeed are passed as they are, and AddWithValue infers each
                            ' parameter's database type from the .NET type of the value.
                            myCmd.Parameters.AddWithValue("@Name", If(Asset.Name, ""))
                            myCmd.Parameters.AddWithValue("@Description", If(Asset.Description, ""))
                            myCmd.Parameters.AddWithValue("@DataWidth", Asset.DataWidth)
                            myCmd.Parameters.AddWithValue("@Cores", Asset.Cores)
                            myCmd.Parameters.AddWithValue("@ClockSpeed", Asset.ClockSpeed)
                            ' The affected-row count is discarded. Success means only that the
                            ' INSERT did not throw.
                            myCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True

                Catch ex As Exception
                    RaiseEvent LogDBError("Add_Asset_HW_Processor : Writing Data failed ", ex.Message)
                    Return False
                End Try
            End If

            ' If neither branch applies, the function ends without a Return and yields the Boolean
            ' default, False.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                strSQL = "INSERT INTO Asset_HW_Processor (DeviceID, Name, Description, DataWidth, Cores, Clockspeed) VALUES (@DeviceID, @Name, @Description, @DataWidth, @Cores, @ClockSpeed)"

                Try
                    Using cn As New MySqlConnection(Me.mConnectionsString)
                        cn.Open()
                        Using myCmd As New MySqlCommand()
                            myCmd.Connection = cn
                            myCmd.CommandText = strSQL
                            myCmd.Parameters.AddWithValue("@DeviceID", Asset.deviceID)
                            myCmd.Parameters.AddWithValue("@Name", If(Asset.Name, ""))
                            myCmd.Parameters.AddWithValue("@Description", If(Asset.Description, ""))
                            myCmd.Parameters.AddWithValue("@DataWidth", Asset.DataWidth)
                            myCmd.Parameters.AddWithValue("@Cores", Asset.Cores)
                            myCmd.Parameters.AddWithValue("@ClockSpeed", Asset.ClockSpeed)
                            myCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True

                Catch ex As Exception
                    RaiseEvent LogDBError("Add_Asset_HW_Processor : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If

        Catch ex As Exception
            If DebugDBClass = True Then RaiseEvent LogDBError("Add_Asset_HW_Processor ", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every processor row matching both DeviceID and Name. It returns True whenever the
    ''' statement runs, including when no row matched. A Nothing Name is sent as an empty string and
    ''' so matches only rows with an empty Name.
    ''' </summary>
    Public Function Delete_Asset_HW_Processor(DeviceID As String, Name As String) As Boolean Implements mdInterface.LogDbClass.Delete_Asset_HW_Processor
        Dim strSQL As String

        Try
            If String.IsNullOrEmpty(DeviceID) Then
                Return False
            End If

            ' Branch selection here reads SelectedDatabaseType, whereas the other methods in this
            ' file read mDBDatabaseType.
            If SelectedDatabaseType = DatabaseType.MSSQL Then
                strSQL = "Delete from Asset_HW_Processor where DeviceID = @DeviceID and Name = @Name"

                Try
                    Using cn As New SqlConnection(Me.mConnectionsString)
                        cn.Open()
                        Using myCmd As New SqlCommand(strSQL, cn)
                            myCmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                            myCmd.Parameters.AddWithValue("@Name", If(Name, ""))
                            myCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True

                Catch ex As Exception
                    RaiseEvent LogDBError("Delete_Asset_HW_Processor : Delete data failed ", ex.Message)
                    Return False
                End Try
            End If

            ' If neither type matches, execution falls through to the end of the function, which
            ' returns the Boolean default, False.
            If SelectedDatabaseType = DatabaseType.MYSQL Then
                strSQL = "Delete from Asset_HW_Processor where DeviceID = @DeviceID and Name = @Name"

                Try
                    Using cn As New MySqlConnection(Me.mConnectionsString)
                        cn.Open()
                        Using myCmd As New MySqlCommand(strSQL, cn)
                            myCmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                            myCmd.Parameters.AddWithValue("@Name", If(Name, ""))
                            myCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True

                Catch ex As Exception
                    ' In this branch a failure is reported only when DebugDBClass is True; the SQL
                    ' Server branch always reports it.
                    If DebugDBClass = True Then RaiseEvent LogDBError("Delete_Asset_HW_Processor", ex.Message)
                    Return False
                End Try
            End If

        Catch ex As Exception

            ' Errors outside the inner Try blocks return False without raising LogDBError.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes Description, DataWidth, Cores and ClockSpeed on rows keyed by DeviceID and Name. The
    ''' key columns themselves are never changed, so renaming a processor needs a delete and an add.
    ''' It returns True even when no row matched, and unlike Add it accepts an empty deviceID.
    ''' </summary>
    Public Function Update_Asset_HW_Processor(Asset As Asset_HW_Processor) As Boolean Implements mdInterface.LogDbClass.Update_Asset_HW_Processor
        Dim strSQL As String

        Try

            If IsNothing(Asset) Then
                Return False
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' WITH (ROWLOCK) is a SQL Server table hint requesting row-level locks for the
                ' update. MySQL does not accept this syntax, so the MySQL statement below leaves
                ' it out.
                strSQL = "UPDATE Asset_HW_Processor with (ROWLOCK) set Description = @Description, DataWidth = @DataWidth, Cores = @Cores, ClockSpeed = @ClockSpeed where DeviceID = @DeviceID and Name = @Name"
                Try
                    Using cn As New SqlConnection(Me.mConnectionsString)
                        cn.Open()
                        Using myCmd As New SqlCommand()
                            myCmd.Connection = cn
                            myCmd.CommandText = strSQL
                            myCmd.Parameters.AddWithValue("@Description", If(Asset.Description, ""))
                            myCmd.Parameters.AddWithValue("@DataWidth", Asset.DataWidth)
                            myCmd.Parameters.AddWithValue("@Cores", Asset.Cores)
                            myCmd.Parameters.AddWithValue("@ClockSpeed", Asset.ClockSpeed)
                            ' The key values are coalesced to empty strings. An asset with Nothing
                            ' in deviceID or Name therefore updates only rows whose stored key is
                            ' empty.
                            myCmd.Parameters.AddWithValue("@DeviceID", If(Asset.deviceID, ""))
                            myCmd.Parameters.AddWithValue("@Name", If(Asset.Name, ""))
                            myCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True

                Catch ex As Exception
                    RaiseEvent LogDBError("Update_Asset_HW_Processor : Writing Data failed ", ex.Message)
                    Return False
                End Try
            End If

            ' Parameters are bound by name, so their order here does not need to follow the order
            ' in the SQL text.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                strSQL = "UPDATE Asset_HW_Processor set Description = @Description, DataWidth = @DataWidth, Cores = @Cores, ClockSpeed = @ClockSpeed where DeviceID = @DeviceID and Name = @Name"

                Try
                    Using cn As New MySqlConnection(Me.mConnectionsString)
                        cn.Open()
                        Using myCmd As New MySqlCommand()
                            myCmd.Connection = cn
                            myCmd.CommandText = strSQL
                            myCmd.Parameters.AddWithValue("@Description", If(Asset.Description, ""))
                            myCmd.Parameters.AddWithValue("@DataWidth", Asset.DataWidth)
                            myCmd.Parameters.AddWithValue("@Cores", Asset.Cores)
                            myCmd.Parameters.AddWithValue("@ClockSpeed", Asset.ClockSpeed)
                            myCmd.Parameters.AddWithValue("@DeviceID", If(Asset.deviceID, ""))
                            myCmd.Parameters.AddWithValue("@Name", If(Asset.Name, ""))
                            myCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True

                Catch ex As Exception
                    RaiseEvent LogDBError("Update_Asset_HW_Processor : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If

        Catch ex As Exception
            ' Only failures outside the inner Try blocks depend on DebugDBClass; the inner catches
            ' always raise LogDBError.
            If DebugDBClass = True Then RaiseEvent LogDBError("Update_Asset_HW_Processor ", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' One or more matching rows count as existing. Only zero rows for the DeviceID and Name
    ''' return False.
    ''' </summary>
    Public Function CheckIfExist_Asset_HW_Processor(DeviceID As String, Name As String) As Boolean Implements mdInterface.LogDbClass.CheckIfExist_Asset_HW_Processor
        Dim strSQL As String
        Dim ds As New DataSet

        Try
            ' An empty DeviceID or Name returns False without querying. False can therefore mean
            ' no match, invalid input or a failed query.
            If String.IsNullOrEmpty(DeviceID) Then
                Return False
            End If

            If String.IsNullOrEmpty(Name) Then
                Return False
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Only DeviceID is selected, since the method needs just the row count and not the
                ' row contents.
                strSQL = "Select DeviceID from Asset_HW_Processor where DeviceID = @DeviceID and Name = @Name"
                Try
                    Using SQLConn As New SqlConnection(Me.mConnectionsString)
                        SQLConn.Open()
                        Using command As SqlCommand = New SqlCommand(strSQL, SQLConn)
                            command.Parameters.AddWithValue("@DeviceID", DeviceID)
                            command.Parameters.AddWithValue("@Name", Name)
                            Using da As New SqlDataAdapter
                                da.SelectCommand = command
                                da.Fill(ds)
                                If ds.Tables(0).Rows.Count >= 1 Then
                                    Return True
                                Else
                                    Return False
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    RaiseEvent LogDBError("CheckIfExist_Asset_HW_Processor : reading data failed ", ex.ToString)
                    Return False
                Finally
                    ' Applies to the SQL Server branch only. It runs after the Boolean has already
                    ' been chosen, so clearing ds cannot change the result.
                    ds = Nothing
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                strSQL = "Select DeviceID from Asset_HW_Processor where DeviceID = @DeviceID and Name = @Name"
                Try
                    Using SQLConn As New MySqlConnection(Me.mConnectionsString)
                        SQLConn.Open()
                        Using command As MySqlCommand = New MySqlCommand(strSQL, SQLConn)
                            command.Parameters.AddWithValue("@DeviceID", DeviceID)
                            command.Parameters.AddWithValue("@Name", Name)
                            Using da As New MySqlDataAdapter
                                da.SelectCommand = command
                                da.Fill(ds)
                                If ds.Tables(0).Rows.Count >= 1 Then
                                    Return True
                                Else
                                    Return False
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    RaiseEvent LogDBError("CheckIfExist_Asset_HW_Processor", ex.Message)
                    Return False
                End Try
            End If
            ' Reached when the database type is neither MSSQL nor MYSQL.
            Return False
        Catch ex As Exception

            Return False

        End Try
    End Function

    ''' <summary>
    ''' Same shape as the physical disk reader: an empty list means no matches, and Nothing means a
    ''' failure or an unrecognised database type. Every matching row becomes one Asset_HW_Processor,
    ''' read by the column positions of the SELECT.
    ''' </summary>
    Public Function Get_Asset_HW_ProcessorsAsList(DeviceID As String) As List(Of Asset_HW_Processor)
        Dim strSQL As String
        Dim ds As New DataSet
        Dim mProcessor As Asset_HW_Processor
        Dim mArray As New List(Of Asset_HW_Processor)
        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                strSQL = "Select DeviceID, Name, Description, DataWidth, Cores, Clockspeed from Asset_HW_Processor where DeviceID = @DeviceID"
                Try
                    Using SQLConn As New SqlConnection(mConnectionsString)
                        SQLConn.Open()
                        Using command As SqlCommand = New SqlCommand(strSQL, SQLConn)
                            ' Coalescing a Nothing DeviceID to an empty string keeps the parameter
                            ' bound and limits the match to rows with an empty DeviceID.
                            command.Parameters.AddWithValue("@DeviceID", If(DeviceID, ""))
                            Using da As New SqlDataAdapter
                                da.SelectCommand = command
                                da.Fill(ds)
                                Dim row As DataRow
                                If Not IsNothing(ds.Tables.Item(0)) Then
                                    For Each row In ds.Tables.Item(0).Rows
                                        If Not IsNothing(row) Then
                                            mProcessor = New Asset_HW_Processor
                                            mProcessor.deviceID = row.Item(0).ToString
                                            If Not IsDBNull(row.Item(1)) Then mProcessor.Name = row.Item(1).ToString Else mProcessor.Name = ""
                                            If Not IsDBNull(row.Item(2)) Then mProcessor.Description = row.Item(2).ToString Else mProcessor.Description = ""
                                            ' CInt follows Visual Basic conversion rules. A
                                            ' decimal or numeric-text value is rounded to the
                                            ' nearest even integer (2.5 becomes 2, 3.5 becomes 4),
                                            ' and a value above 2,147,483,647 throws. That throw
                                            ' lands in the catch below, so it returns Nothing
                                            ' instead of a partial list. A NULL becomes 0.
                                            If Not IsDBNull(row.Item(3)) Then mProcessor.DataWidth = CInt(row.Item(3)) Else mProcessor.DataWidth = 0
                                            If Not IsDBNull(row.Item(4)) Then mProcessor.Cores = CInt(row.Item(4)) Else mProcessor.Cores = 0
                                            If Not IsDBNull(row.Item(5)) Then mProcessor.ClockSpeed = CInt(row.Item(5)) Else mProcessor.ClockSpeed = 0
                                            mArray.Add(mProcessor)
                                        End If
                                    Next
                                    Return mArray
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    RaiseEvent LogDBError("Get_Asset_HW_ProcessorsAsList : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    ' Clearing ds happens after the return value is fixed and covers only the SQL
                    ' Server branch.
                    ds = Nothing
                End Try
            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then
                strSQL = "Select DeviceID, Name, Description, DataWidth, Cores, Clockspeed from Asset_HW_Processor where DeviceID = @DeviceID"
                Try
                    Using SQLConn As New MySqlConnection(mConnectionsString)
                        SQLConn.Open()
                        Using command As MySqlCommand = New MySqlCommand(strSQL, SQLConn)
                            command.Parameters.AddWithValue("@DeviceID", If(DeviceID, ""))
                            Using da As New MySqlDataAdapter
                                da.SelectCommand = command
                                da.Fill(ds)
                                Dim row As DataRow
                                If Not IsNothing(ds.Tables.Item(0)) Then
                                    For Each row In ds.Tables.Item(0).Rows
                                        If Not IsNothing(row) Then
                                            mProcessor = New Asset_HW_Processor
                                            mProcessor.deviceID = row.Item(0).ToString
                                            If Not IsDBNull(row.Item(1)) Then mProcessor.Name = row.Item(1).ToString Else mProcessor.Name = ""
                                            If Not IsDBNull(row.Item(2)) Then mProcessor.Description = row.Item(2).ToString Else mProcessor.Description = ""
                                            ' This branch converts DataWidth, Cores and ClockSpeed
                                            ' with CLng rather than CInt. The values still land in
                                            ' the same properties as in the SQL Server branch.
                                            If Not IsDBNull(row.Item(3)) Then mProcessor.DataWidth = CLng(row.Item(3)) Else mProcessor.DataWidth = 0
                                            If Not IsDBNull(row.Item(4)) Then mProcessor.Cores = CLng(row.Item(4)) Else mProcessor.Cores = 0
                                            If Not IsDBNull(row.Item(5)) Then mProcessor.ClockSpeed = CLng(row.Item(5)) Else mProcessor.ClockSpeed = 0
                                            mArray.Add(mProcessor)
                                        End If
                                    Next
                                    Return mArray
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' The failure is reported only in debug mode, and then with just the exception
                    ' message. Either way the method returns Nothing.
                    If DebugDBClass = True Then RaiseEvent LogDBError("Get_Asset_HW_ProcessorsAsList", ex.Message)
                    Return Nothing
                End Try
            End If

            ' Reached only when mDBDatabaseType matches neither supported database.
            Return Nothing

        Catch ex As Exception

            ' Catches anything thrown outside the inner Try blocks and returns Nothing without
            ' raising an event.
            Return Nothing
        End Try
    End Function
#End Region


End Class
