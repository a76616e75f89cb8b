' Adds, updates, deletes and lists service contract records in the Asset_ServiceContract table,
' running one parameterized statement per call against either SQL Server or MySQL, chosen by the
' class's database type setting. Each call opens its own connection from the shared connection
' string, binds the contract's fields by name and disposes the command and connection before it
' returns. Write methods report their outcome in an ActionResult whose Status flag and StatusText
' carry success or the error text, and failures are also raised through the LogDBError event,
' sometimes only when DebugDBClass is on. Only the SQL Server add hands back the new row's ID.
' Delete tests SelectedDatabaseType while the other methods test mDBDatabaseType. The listing maps
' result columns by position, so the select's column order and the row reads must stay in step.
Imports PelbeVel
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient

Partial Public Class LogDB
    Implements mdInterface.LogDbClass

    #Region "Service Contracts"

    ''' <summary>
    ''' Inserts one contract and returns an ActionResult; on SQL Server the generated ID comes back
    ''' as text in DataString, on MySQL no ID is returned. When the database type matches neither
    ''' branch, control reaches End Function and the caller receives Nothing rather than a result
    ''' object.
    ''' </summary>
    Public Function Add_Asset_ServiceContract(ByVal Asset As Asset_ServiceContract) As ActionResult Implements mdInterface.LogDbClass.Add_Asset_ServiceContract
        Dim writeparameterResult As New ActionResult
        Try
            ' A missing contract is rejected before any connection is opened, so no event is
            ' raised for this case.
            If IsNothing(Asset) Then
                writeparameterResult.Status = False
                writeparameterResult.StatusText = "ServiceContract IsNothing"
                Return writeparameterResult
            End If

            ' Each branch returns from inside itself, so at most one database is written per call.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The OUTPUT Inserted.Id clause makes the INSERT produce a one-row result holding
                ' the generated key, which is why this branch uses ExecuteScalar instead of
                ' ExecuteNonQuery.
                Dim sqlcmd As String = "INSERT INTO Asset_ServiceContract (Number, Name, Description, StartDate, EndDate, Type, Status, CreatedBy, RenewDate, RenewedBy, VendorID) OUTPUT Inserted.Id VALUES (@Number, @Name, @Description, @StartDate, @EndDate, @Type, @Status, @CreatedBy, @RenewDate, @RenewedBy, @VendorID)"

                Dim InsertedID As Guid
                Try
                    Using Connection As New SqlConnection(mConnectionsString)
                        Connection.Open()
                        Using scmd As New SqlCommand
                            With scmd
                                .Connection = Connection
                                .CommandText = sqlcmd
                                ' String fields that are Nothing are sent as empty strings,
                                ' because a parameter whose value is Nothing would be left without
                                ' a value and the statement would fail; stored rows therefore hold
                                ' empty text rather than NULL for these fields.
                                .Parameters.AddWithValue("@Number", If(Asset.Number, ""))
                                .Parameters.AddWithValue("@Name", If(Asset.Name, ""))
                                .Parameters.AddWithValue("@Description", If(Asset.Description, ""))
                                ' Dates and Status go in as they are, with no null substitution;
                                ' the listing later reads the date columns back as Long and Status
                                ' as Integer.
                                .Parameters.AddWithValue("@StartDate", Asset.StartDate)
                                .Parameters.AddWithValue("@EndDate", Asset.EndDate)
                                .Parameters.AddWithValue("@Type", If(Asset.Type, ""))
                                .Parameters.AddWithValue("@Status", Asset.Status)
                                .Parameters.AddWithValue("@CreatedBy", If(Asset.CreatedBy, ""))
                                .Parameters.AddWithValue("@RenewDate", Asset.RenewDate)
                                .Parameters.AddWithValue("@RenewedBy", If(Asset.RenewedBy, ""))
                                .Parameters.AddWithValue("@VendorID", If(Asset.VendorID, ""))
                                ' ExecuteScalar returns the first column of the first row, here
                                ' the Id produced by the OUTPUT clause.
                                Dim result As Object = .ExecuteScalar
                                ' When no value comes back, a default-constructed Guid is used so
                                ' the cast below does not fail on Nothing.
                                If result Is Nothing Then
                                    result = New Guid
                                End If
                                ' The cast expects the Id column to hold a Guid; any other type
                                ' makes CType throw, which the inner Catch turns into a failed
                                ' result.
                                InsertedID = CType(result, Guid)
                            End With
                        End Using
                    End Using
                    With writeparameterResult
                        .Status = True
                        .StatusText = "TRUE"
                        ' The new key is appended to DataString as text, so a caller reads it from
                        ' the first DataString entry after a successful add.
                        .DataString.Add(InsertedID.ToString)
                    End With
                    Return writeparameterResult
                Catch exsql As Exception
                    ' On SQL Server the event carries the exception message while StatusText only
                    ' says FALSE, so the detail is only visible to listeners of LogDBError.
                    RaiseEvent LogDBError("Add_Asset_ServiceContract : Writing Data failed ", exsql.Message)
                    writeparameterResult.StatusText = "FALSE"
                    writeparameterResult.Status = False
                    Return writeparameterResult
                End Try
            End If

            ' Reached only when the SQL Server branch did not run, since that branch always
            ' returns.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' Same columns and parameter names as the SQL Server statement but without an
                ' OUTPUT clause, so this path cannot report the new key.
                Dim sqlCmd As String = "INSERT INTO Asset_ServiceContract (Number, Name, Description, StartDate, EndDate, Type, Status, CreatedBy, RenewDate, RenewedBy, VendorID) VALUES (@Number, @Name, @Description, @StartDate, @EndDate, @Type, @Status, @CreatedBy, @RenewDate, @RenewedBy, @VendorID)"
                Try
                    Using Connection As New MySqlConnection(mConnectionsString)
                        Connection.Open()
                        Using scmd As New MySqlCommand
                            With scmd
                                .Connection = Connection
                                .CommandText = sqlCmd
                                .Parameters.AddWithValue("@Number", If(Asset.Number, ""))
                                .Parameters.AddWithValue("@Name", If(Asset.Name, ""))
                                .Parameters.AddWithValue("@Description", If(Asset.Description, ""))
                                .Parameters.AddWithValue("@StartDate", Asset.StartDate)
                                .Parameters.AddWithValue("@EndDate", Asset.EndDate)
                                .Parameters.AddWithValue("@Type", If(Asset.Type, ""))
                                .Parameters.AddWithValue("@Status", Asset.Status)
                                .Parameters.AddWithValue("@CreatedBy", If(Asset.CreatedBy, ""))
                                .Parameters.AddWithValue("@RenewDate", Asset.RenewDate)
                                .Parameters.AddWithValue("@RenewedBy", If(Asset.RenewedBy, ""))
                                .Parameters.AddWithValue("@VendorID", If(Asset.VendorID, ""))
                                ' The affected row count is ignored; any statement that does not
                                ' throw counts as success.
                                .ExecuteNonQuery()
                            End With
                        End Using
                    End Using
                    ' DataString is left untouched here, so callers that read the ID after an add
                    ' get nothing on MySQL.
                    With writeparameterResult
                        .Status = True
                        .StatusText = "ServiceContract Added Succesfully"
                    End With
                    Return writeparameterResult
                Catch exsql As Exception
                    RaiseEvent LogDBError("Add_Asset_ServiceContract : Writing data failed ", exsql.Message)
                    ' Unlike the SQL Server branch, the error message is copied into StatusText as
                    ' well as raised through the event.
                    writeparameterResult.StatusText = "Add_Asset_ServiceContract : Writing Data failed " & exsql.Message
                    writeparameterResult.Status = False
                    Return writeparameterResult
                End Try
            End If
        Catch ex As Exception
            ' Exceptions outside the database branches are raised through the event only when
            ' DebugDBClass is True, but the message is always placed in StatusText.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("Add_Asset_ServiceContract ", ex.Message)
            End If
            writeparameterResult.StatusText = "Add_Asset_ServiceContract " & ex.Message
            writeparameterResult.Status = False
            Return writeparameterResult
        Finally
            ' Setting the local to Nothing here does not change what the caller receives, because
            ' the Return value was already taken before Finally runs.
            writeparameterResult = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every column of the row whose ID equals ServiceContractID, including Number, so
    ''' the whole contract must be filled in, not only changed fields; fields left as Nothing become
    ''' empty strings.
    ''' </summary>
    Public Function Update_Asset_ServiceContract(ByVal Asset As Asset_ServiceContract) As ActionResult Implements mdInterface.LogDbClass.Update_Asset_ServiceContract
        Dim writeparameterResult As New ActionResult
        Try
            If IsNothing(Asset) Then
                writeparameterResult.Status = False
                writeparameterResult.StatusText = "ServiceContract IsNothing"
                Return writeparameterResult
            End If

            ' Number is required for an update, which is why it is bound below without the
            ' empty-string fallback used for the other text fields.
            If String.IsNullOrEmpty(Asset.Number) = True Then
                writeparameterResult.Status = False
                writeparameterResult.StatusText = "No Service Contract Number is Supplied"
                Return writeparameterResult
            End If


            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The ROWLOCK hint asks SQL Server to lock only the affected row rather than a
                ' wider range; the MySQL statement has no such hint.
                Dim sqlCmd As String = "Update Asset_ServiceContract with (ROWLOCK) set Number = @Number, Name = @Name, Description = @Description, StartDate = @StartDate, EndDate = @EndDate, Type = @Type, Status = @Status, CreatedBy = @CreatedBy, RenewDate = @RenewDate, RenewedBy = @RenewedBy, VendorID = @VendorID where ID = @ID"
                Try
                    Using Connection As New SqlConnection(mConnectionsString)
                        Connection.Open()
                        Using scmd As New SqlCommand
                            With scmd
                                .Connection = Connection
                                .CommandText = sqlCmd
                                ' Asset.Number is known to be non-empty here, so it is passed
                                ' straight through.
                                .Parameters.AddWithValue("@Number", Asset.Number)
                                .Parameters.AddWithValue("@Name", If(Asset.Name, ""))
                                .Parameters.AddWithValue("@Description", If(Asset.Description, ""))
                                .Parameters.AddWithValue("@StartDate", Asset.StartDate)
                                .Parameters.AddWithValue("@EndDate", Asset.EndDate)
                                .Parameters.AddWithValue("@Type", If(Asset.Type, ""))
                                .Parameters.AddWithValue("@Status", Asset.Status)
                                .Parameters.AddWithValue("@CreatedBy", If(Asset.CreatedBy, ""))
                                .Parameters.AddWithValue("@RenewDate", Asset.RenewDate)
                                .Parameters.AddWithValue("@RenewedBy", If(Asset.RenewedBy, ""))
                                .Parameters.AddWithValue("@VendorID", If(Asset.VendorID, ""))
                                ' When ServiceContractID is Nothing, @ID is an empty string. When
                                ' no row matches, the call reports failure.
                                .Parameters.AddWithValue("@ID", If(Asset.ServiceContractID, ""))
                                ' ExecuteNonQuery returns the number of rows changed; zero means
                                ' no row had this ID, for example when ServiceContractID was
                                ' Nothing and the empty string matched nothing.
                                If .ExecuteNonQuery() = 0 Then
                                    writeparameterResult.Status = False
                                    ' Returning from inside the Using blocks still disposes the
                                    ' command and connection; the ID is joined into the text as
                                    ' is, so a Nothing ID shows as a blank.
                                    writeparameterResult.StatusText = "No ServiceContract with ID " & Asset.ServiceContractID & " found"
                                    Return writeparameterResult
                                End If
                            End With
                        End Using
                    End Using
                    With writeparameterResult
                        .Status = True
                        ' The success text names the contract by Number rather than by ID.
                        .StatusText = "Updated ServiceContract " & Asset.Number & " Successfully"
                    End With
                    Return writeparameterResult
                Catch exsql As Exception
                    ' Both update branches raise the event unconditionally on a database error and
                    ' also copy the message into StatusText.
                    RaiseEvent LogDBError("Update_Asset_ServiceContract : Writing Data failed ", exsql.Message)
                    writeparameterResult.StatusText = "Update_Asset_ServiceContract : Writing data failed" & exsql.Message
                    writeparameterResult.Status = False
                    Return writeparameterResult
                End Try
            End If

            ' Mirrors the SQL Server update with the same parameters and the same zero-row check,
            ' minus the lock hint.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Dim sqlCmd As String = "Update Asset_ServiceContract set Number = @Number, Name = @Name, Description = @Description, StartDate = @StartDate, EndDate = @EndDate, Type = @Type, Status = @Status, CreatedBy = @CreatedBy, RenewDate = @RenewDate, RenewedBy = @RenewedBy, VendorID = @VendorID where ID = @ID"
                Try
                    Using Connection As New MySqlConnection(mConnectionsString)
                        Connection.Open()
                        Using scmd As New MySqlCommand
                            With scmd
                                .Connection = Connection
                                .CommandText = sqlCmd
                                .Parameters.AddWithValue("@Number", Asset.Number)
                                .Parameters.AddWithValue("@Name", If(Asset.Name, ""))
                                .Parameters.AddWithValue("@Description", If(Asset.Description, ""))
                                .Parameters.AddWithValue("@StartDate", Asset.StartDate)
                                .Parameters.AddWithValue("@EndDate", Asset.EndDate)
                                .Parameters.AddWithValue("@Type", If(Asset.Type, ""))
                                .Parameters.AddWithValue("@Status", Asset.Status)
                                .Parameters.AddWithValue("@CreatedBy", If(Asset.CreatedBy, ""))
                                .Parameters.AddWithValue("@RenewDate", Asset.RenewDate)
                                .Parameters.AddWithValue("@RenewedBy", If(Asset.RenewedBy, ""))
                                .Parameters.AddWithValue("@VendorID", If(Asset.VendorID, ""))
                                ' The ID is bound last; parameter names, not order, link values to
                                ' placeholders.
                                .Parameters.AddWithValue("@ID", If(Asset.ServiceContractID, ""))
                                ' A zero count reports failure; MySQL may also return zero when
                                ' the row exists but every value is unchanged, so an identical
                                ' resave can read as not found.
                                If .ExecuteNonQuery() = 0 Then
                                    writeparameterResult.Status = False
                                    writeparameterResult.StatusText = "No ServiceContract with ID " & Asset.ServiceContractID & " found"
                                    Return writeparameterResult
                                End If
                            End With
                        End Using
                    End Using
                    With writeparameterResult
                        .Status = True
                        .StatusText = "Updated ServiceContract " & Asset.Number & " Successfully"
                    End With
                    Return writeparameterResult
                Catch exsql As Exception
                    RaiseEvent LogDBError("Update_Asset_ServiceContract : Writing data failed ", exsql.Message)
                    writeparameterResult.StatusText = "Update_Asset_ServiceContract : Writing data failed" & exsql.Message
                    writeparameterResult.Status = False
                    Return writeparameterResult
                End Try
            End If
        Catch ex As Exception
            ' As in the add method, the outer handler raises the event only in debug mode.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("Update_Asset_ServiceContract ", ex.Message)
            End If
            writeparameterResult.StatusText = "Update_Asset_ServiceContract " & ex.Message
            writeparameterResult.Status = False
            Return writeparameterResult
        Finally
            ' Clearing the local after Return leaves the returned object intact.
            writeparameterResult = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Removes the row with the given ID and returns an ActionResult; success is reported whether
    ''' or not a row actually matched.
    ''' </summary>
    Public Function Delete_Asset_ServiceContract(ByVal ServiceContractID As String) As ActionResult Implements mdInterface.LogDbClass.Delete_Asset_ServiceContract
        Dim writeparameterResult As New ActionResult
        Try

            ' Nothing and empty IDs are rejected up front, so no statement ever runs with an empty
            ' key.
            If String.IsNullOrEmpty(ServiceContractID) = True Then
                With writeparameterResult
                    .Status = False
                    .StatusText = "No ServiceContractID supplied"
                End With
                Return writeparameterResult
            End If

            ' This method branches on SelectedDatabaseType, not on mDBDatabaseType as the other
            ' methods do, so both must name the same database for the delete to reach the same
            ' store.
            If SelectedDatabaseType = DatabaseType.MSSQL Then

                Dim sqlCmd As String = "Delete from Asset_ServiceContract where ID = @ID"

                Try

                    Using Connection As New SqlConnection(mConnectionsString)

                        Connection.Open()

                        ' Command text and connection are given in the constructor here, rather
                        ' than set through With as in the add and update methods.
                        Using scmd As New SqlCommand(sqlCmd, Connection)
                            scmd.Parameters.AddWithValue("@ID", ServiceContractID)
                            ' The row count is discarded, so deleting an ID that does not exist
                            ' still reports success.
                            scmd.ExecuteNonQuery()
                        End Using 'CMD
                    End Using 'Connection
                    With writeparameterResult
                        .Status = True
                        ' The ID text is placed into the message as given.
                        .StatusText = "Deleted ServiceContract with " & ServiceContractID & " Successfully"
                    End With
                    Return writeparameterResult
                Catch exsql As Exception
                    ' On SQL Server a failed delete is always raised through the event.
                    RaiseEvent LogDBError("Delete_Asset_ServiceContract : Delete data failed ", exsql.Message)
                    writeparameterResult.StatusText = "Delete_Asset_ServiceContract " & exsql.Message
                    writeparameterResult.Status = False
                    Return writeparameterResult
                End Try
            End If

            ' When neither database type matches, control falls to End Function and the caller
            ' receives Nothing.
            If SelectedDatabaseType = DatabaseType.MYSQL Then

                Dim sqlCmd As String = "Delete from Asset_ServiceContract where ID = @ID"
                Try

                    Using Connection As New MySqlConnection(mConnectionsString)
                        Connection.Open()

                        Using scmd As New MySqlCommand(sqlCmd, Connection)
                            scmd.Parameters.AddWithValue("@ID", ServiceContractID)
                            scmd.ExecuteNonQuery()
                        End Using
                    End Using
                    With writeparameterResult
                        .Status = True
                        .StatusText = "Deleted ServiceContract with " & ServiceContractID & " Successfully"
                    End With
                    Return writeparameterResult
                Catch ex As Exception
                    ' On MySQL a failed delete is raised through the event only when DebugDBClass
                    ' is True, unlike the SQL Server branch.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("Delete_Asset_ServiceContract", ex.Message)
                    End If
                    writeparameterResult.StatusText = "Delete_Asset_ServiceContract " & ex.Message
                    writeparameterResult.Status = False
                    Return writeparameterResult
                End Try
            End If

        Catch ex As Exception
            ' The outer handler fills in the result but raises no event in any mode.
            writeparameterResult.StatusText = "Delete_Asset_ServiceContract " & ex.Message
            writeparameterResult.Status = False
            Return writeparameterResult

        End Try
    End Function

    ''' <summary>
    ''' Reads every contract row and maps each one to an Asset_ServiceContract, returning Nothing
    ''' rather than an empty list when there are no rows, on any error, or when the database type
    ''' matches neither branch, so callers must test for Nothing.
    ''' </summary>
    Function Get_Asset_ServiceContracts() As List(Of Asset_ServiceContract) Implements mdInterface.LogDbClass.Get_Asset_ServiceContracts
        ' Each branch fills this DataSet, whose first table holds the query's rows.
        Dim DBds As New DataSet
        Dim ServiceContractsList As New List(Of Asset_ServiceContract)
        Try

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Columns are read below by index, 0 for ID through 11 for VendorID, so adding or
                ' reordering columns here requires changing every row(n) read to match.
                Dim SelectQuery As String = "Select ID, Number, Name, Description, StartDate, EndDate, Type, Status, CreatedBy, RenewDate, RenewedBy, VendorID from Asset_ServiceContract"
                Try
                    Using Connection As New SqlConnection(mConnectionsString)
                        Connection.Open()

                        Using SQLCmd As New SqlCommand(SelectQuery, Connection)
                            Using SQLDA As New SqlDataAdapter
                                SQLDA.SelectCommand = SQLCmd
                                ' Fill opens no extra connection because this one is already open,
                                ' and adds a table to the DataSet.
                                SQLDA.Fill(DBds)
                                ' After a Fill the first table exists, so Tables(0) is reached
                                ' rather than this test failing; an error there would throw and be
                                ' caught below.
                                If IsNothing(DBds.Tables(0)) = False Then
                                    ' An empty table yields Nothing, not an empty list.
                                    If DBds.Tables(0).Rows.Count > 0 Then
                                        For Each row As DataRow In DBds.Tables(0).Rows
                                            If IsNothing(row) = False Then
                                                Dim CurrentServiceContract As New Asset_ServiceContract
                                                ' The ID is converted with ToString without a DBNull
                                                ' check; a Guid key becomes its standard text form,
                                                ' which is what update and delete expect as
                                                ' ServiceContractID.
                                                CurrentServiceContract.ServiceContractID = row(0).ToString
                                                ' Each nullable column maps DBNull to a neutral
                                                ' value: empty string for text, 0 for the numeric
                                                ' fields; for example a row whose Description is
                                                ' NULL gives Description equal to "".
                                                If IsDBNull(row(1)) = False Then
                                                    CurrentServiceContract.Number = row(1).ToString
                                                Else
                                                    CurrentServiceContract.Number = ""
                                                End If
                                                If IsDBNull(row(2)) = False Then
                                                    CurrentServiceContract.Name = row(2).ToString
                                                Else
                                                    CurrentServiceContract.Name = ""
                                                End If
                                                If IsDBNull(row(3)) = False Then
                                                    CurrentServiceContract.Description = row(3).ToString
                                                Else
                                                    CurrentServiceContract.Description = ""
                                                End If
                                                If IsDBNull(row(4)) = False Then
                                                    ' Dates are stored as numbers; CType to Long throws
                                                    ' if the column holds a value that cannot convert,
                                                    ' which aborts the whole read and returns Nothing
                                                    ' instead of skipping the row.
                                                    CurrentServiceContract.StartDate = CType(row(4), Long)
                                                Else
                                                    CurrentServiceContract.StartDate = 0
                                                End If
                                                If IsDBNull(row(5)) = False Then
                                                    CurrentServiceContract.EndDate = CType(row(5), Long)
                                                Else
                                                    CurrentServiceContract.EndDate = 0
                                                End If
                                                If IsDBNull(row(6)) = False Then
                                                    CurrentServiceContract.Type = row(6).ToString
                                                Else
                                                    CurrentServiceContract.Type = ""
                                                End If
                                                If IsDBNull(row(7)) = False Then
                                                    ' Status is converted to Integer; a value outside
                                                    ' the Integer range would throw and end the read the
                                                    ' same way.
                                                    CurrentServiceContract.Status = CType(row(7), Integer)
                                                Else
                                                    CurrentServiceContract.Status = 0
                                                End If
                                                If IsDBNull(row(8)) = False Then
                                                    CurrentServiceContract.CreatedBy = row(8).ToString
                                                Else
                                                    CurrentServiceContract.CreatedBy = ""
                                                End If
                                                If IsDBNull(row(9)) = False Then
                                                    CurrentServiceContract.RenewDate = CType(row(9), Long)
                                                Else
                                                    CurrentServiceContract.RenewDate = 0
                                                End If
                                                If IsDBNull(row(10)) = False Then
                                                    CurrentServiceContract.RenewedBy = row(10).ToString
                                                Else
                                                    CurrentServiceContract.RenewedBy = ""
                                                End If
                                                If IsDBNull(row(11)) = False Then
                                                    CurrentServiceContract.VendorID = row(11).ToString
                                                Else
                                                    CurrentServiceContract.VendorID = ""
                                                End If
                                                ' Only rows that convert cleanly are added; a
                                                ' failure on any row discards the rows already
                                                ' built.
                                                ServiceContractsList.Add(CurrentServiceContract)
                                            End If
                                        Next
                                        ' Returning from inside the Using blocks still closes the
                                        ' adapter, command and connection.
                                        Return ServiceContractsList
                                    Else
                                        Return Nothing
                                    End If
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                Catch exsql As Exception
                    ' The SQL Server branch logs the full exception text including the stack
                    ' trace, and does so whether or not DebugDBClass is set.
                    RaiseEvent LogDBError("Get_Asset_ServiceContracts : reading data failed ", exsql.ToString)
                    Return Nothing
                Finally
                    ' Clearing the DataSet reference in Finally does not affect the list already
                    ' chosen for return.
                    DBds = Nothing
                End Try
            End If

            ' Same query, column order and null defaults as the SQL Server branch, read through
            ' the MySQL adapter.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Dim SelectQuery As String = "Select ID, Number, Name, Description, StartDate, EndDate, Type, Status, CreatedBy, RenewDate, RenewedBy, VendorID from Asset_ServiceContract"
                Try
                    Using Connection As New MySqlConnection(mConnectionsString)
                        Connection.Open()

                        Using SQLCmd As New MySqlCommand(SelectQuery, Connection)
                            Using SQLDA As New MySqlDataAdapter
                                SQLDA.SelectCommand = SQLCmd
                                ' The MySQL adapter likewise places the results in the first table
                                ' of the DataSet.
                                SQLDA.Fill(DBds)

                                If IsNothing(DBds.Tables(0)) = False Then
                                    If DBds.Tables(0).Rows.Count > 0 Then
                                        For Each row As DataRow In DBds.Tables(0).Rows
                                            If IsNothing(row) = False Then
                                                Dim CurrentServiceContract As New Asset_ServiceContract
                                                CurrentServiceContract.ServiceContractID = row(0).ToString
                                                If IsDBNull(row(1)) = False Then
                                                    CurrentServiceContract.Number = row(1).ToString
                                                Else
                                                    CurrentServiceContract.Number = ""
                                                End If
                                                If IsDBNull(row(2)) = False Then
                                                    CurrentServiceContract.Name = row(2).ToString
                                                Else
                                                    CurrentServiceContract.Name = ""
                                                End If
                                                If IsDBNull(row(3)) = False Then
                                                    CurrentServiceContract.Description = row(3).ToString
                                                Else
                                                    CurrentServiceContract.Description = ""
                                                End If
                                                If IsDBNull(row(4)) = False Then
                                                    ' The MySQL date columns must also convert to Long,
                                                    ' matching what the add and update methods write.
                                                    CurrentServiceContract.StartDate = CType(row(4), Long)
                                                Else
                                                    CurrentServiceContract.StartDate = 0
                                                End If
                                                If IsDBNull(row(5)) = False Then
                                                    CurrentServiceContract.EndDate = CType(row(5), Long)
                                                Else
                                                    CurrentServiceContract.EndDate = 0
                                                End If
                                                If IsDBNull(row(6)) = False Then
                                                    CurrentServiceContract.Type = row(6).ToString
                                                Else
                                                    CurrentServiceContract.Type = ""
                                                End If
                                                If IsDBNull(row(7)) = False Then
                                                    ' Status is read as Integer here too, so both
                                                    ' databases must store it in a type that converts
                                                    ' cleanly.
                                                    CurrentServiceContract.Status = CType(row(7), Integer)
                                                Else
                                                    CurrentServiceContract.Status = 0
                                                End If
                                                If IsDBNull(row(8)) = False Then
                                                    CurrentServiceContract.CreatedBy = row(8).ToString
                                                Else
                                                    CurrentServiceContract.CreatedBy = ""
                                                End If
                                                If IsDBNull(row(9)) = False Then
                                                    CurrentServiceContract.RenewDate = CType(row(9), Long)
                                                Else
                                                    CurrentServiceContract.RenewDate = 0
                                                End If
                                                If IsDBNull(row(10)) = False Then
                                                    CurrentServiceContract.RenewedBy = row(10).ToString
                                                Else
                                                    CurrentServiceContract.RenewedBy = ""
                                                End If
                                                If IsDBNull(row(11)) = False Then
                                                    CurrentServiceContract.VendorID = row(11).ToString
                                                Else
                                                    CurrentServiceContract.VendorID = ""
                                                End If
                                                ServiceContractsList.Add(CurrentServiceContract)
                                            End If
                                        Next
                                        ' A non-empty table returns the filled list, possibly with
                                        ' fewer entries than rows if some were Nothing.
                                        Return ServiceContractsList
                                    Else
                                        Return Nothing
                                    End If
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' Unlike the SQL Server branch, read errors here reach the event only in debug
                    ' mode, and then only the message.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("Get_Asset_ServiceContracts", ex.Message)
                    End If
                    Return Nothing
                End Try
            End If

            ' Reached when the database type matches neither branch.
            Return Nothing
        Catch ex As Exception
            ' Errors outside the branches are swallowed without any event, leaving callers with
            ' only a Nothing result.
            Return Nothing
        End Try
    End Function

#End Region


End Class
