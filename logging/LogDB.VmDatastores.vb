Imports System.Data.SqlClient
Imports MySql.Data
Imports PelbeVel

Partial Public Class LogDB
    Implements mdInterface.LogDbClass

#Region "Variables Declare"


#End Region

    ''' <summary>
    ''' Inserts one row for the datastore with Version set to 0. Returns False for Nothing input, an
    ''' empty vmID or a failed write. When the database type is neither MSSQL nor MYSQL, nothing
    ''' runs and the function ends with False.
    ''' </summary>
    Public Function vmAddInfrastructureDatastore(ByVal Datastore As vmDatastore) As Boolean

        ' Holds the statement text for whichever provider branch runs. Both branches build
        ' identical text, because SqlClient and the MySQL connector both accept named placeholders
        ' written with a leading @.
        Dim SQLStr As String
        ' The Accessable flag is turned into an integer once here and passed to the shared
        ' parameter helper, so both providers receive the same 1 or 0 value.
        Dim accesabletoInt As Integer

        ' Anything thrown outside the inner Try blocks, such as in the checks before them, reaches
        ' the outer Catch at the end. That Catch raises LogDBError only when DebugDBClass is set.
        Try


            ' Checked before Datastore.vmID is read, since reading a member through Nothing would
            ' throw and end in the outer Catch.
            If IsNothing(Datastore) Then
                Return False
            End If

            ' Only vmID is required, because it becomes the vmMoref key. A missing
            ' vmInfrastructureID is stored as an empty string.
            If String.IsNullOrEmpty(Datastore.vmID) Then
                Return False
            End If

            ' The Accessable column holds 1 or 0, and the readers below map 1 back to True and 0
            ' to False.
            If Datastore.Accessable Then
                accesabletoInt = 1
            Else
                accesabletoInt = 0
            End If

            ' Each branch opens its own connection from mConnectionsString and closes it through
            ' Using. No connection is kept between calls, so every call pays for one open.
            If mDBDatabaseType = DatabaseType.MSSQL Then

                ' The literal 0 fills the Version column and is not taken from Datastore.
                SQLStr = "INSERT INTO vmInfrastructureDatastore " _
                      & "(vmInfrastructureID, vmMoref, Name, TotalStorage, FreeStorage, UsedStorage, DatastoreType, Version, datastoreURL, Accessable) VALUES (" _
                      & "@vmInfrastructureID, @vmMoref, @Name" _
                      & ", @TotalStorage, @FreeStorage" _
                      & ", @UsedStorage, @DatastoreType" _
                      & ",0" _
                      & ", @datastoreURL" _
                      & ", @Accessable" _
                      & ")"

                ' The inner Try reports open and write failures under this method's own message
                ' and returns False, so they never reach the outer Catch.
                Try

                    ' Using disposes the connection even when Open or ExecuteNonQuery throws. The
                    ' Catch below therefore runs with the connection already released.
                    Using DBConnection As New SqlClient.SqlConnection(mConnectionsString)
                        DBConnection.Open()

                        Using CMD As New SqlClient.SqlCommand

                            CMD.Connection = DBConnection
                            CMD.CommandText = SQLStr
                            ' Adds nine parameters for the nine @ placeholders in SQLStr. For
                            ' example, a datastore with Accessable True and Name Nothing is sent
                            ' with @Accessable = 1 and @Name = "".
                            AddDatastoreSqlParameters(CMD, Datastore, accesabletoInt)
                            ' The affected-row count is ignored. If the database rejects the row,
                            ' the provider throws and the Catch turns that into False.
                            CMD.ExecuteNonQuery()

                        End Using

                    End Using

                    ' Reached only when ExecuteNonQuery returned without throwing.
                    Return True

                Catch ex As Exception
                    ' Raised regardless of DebugDBClass, and the caller only sees False.
                    RaiseEvent LogDBError("vmAddInfrastructureDatastore : Writing Data failed ", ex.Message)
                    Return False

                End Try

            End If

            ' This is a separate If and not an ElseIf. Because every path in the MSSQL branch
            ' returns, this test only matters when the type is not MSSQL.
            If mDBDatabaseType = DatabaseType.MYSQL Then

                ' Same text as the SQL Server statement, so a column added to one must be added to
                ' the other and to AddDatastoreSqlParameters.
                SQLStr = "INSERT INTO vmInfrastructureDatastore " _
                      & "(vmInfrastructureID, vmMoref, Name, TotalStorage, FreeStorage, UsedStorage, DatastoreType, Version, datastoreURL, Accessable) VALUES (" _
                      & "@vmInfrastructureID, @vmMoref, @Name" _
                      & ", @TotalStorage, @FreeStorage" _
                      & ", @UsedStorage, @DatastoreType" _
                      & ",0" _
                      & ", @datastoreURL" _
                      & ", @Accessable" _
                      & ")"

                Try

                    ' The MySQL connection and command types differ from SqlClient's, but both
                    ' derive from the common DbCommand base that the parameter helpers accept.
                    Using DBConnection As New MySqlClient.MySqlConnection(mConnectionsString)
                        DBConnection.Open()

                        Using CMD As New MySqlClient.MySqlCommand

                            CMD.Connection = DBConnection
                            CMD.CommandText = SQLStr
                            ' Uses the same helper as the SQL Server branch, so both databases
                            ' receive identical parameter names and values.
                            AddDatastoreSqlParameters(CMD, Datastore, accesabletoInt)
                            CMD.ExecuteNonQuery()

                        End Using

                    End Using

                    Return True

                Catch ex As Exception
                    ' Raised whether or not DebugDBClass is set, like the SQL Server branch of
                    ' this method.
                    RaiseEvent LogDBError("vmAddInfrastructureDatastore : Writing data failed ", ex.Message)
                    Return False

                End Try

            End If

        Catch ex As Exception

            ' Only this outer handler depends on DebugDBClass. With it off, an unexpected failure
            ' returns False and raises nothing.
            If DebugDBClass Then RaiseEvent LogDBError("vmAddInfrastructureDatastore ", ex.Message)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Deletes the row matching both keys. True means the statement ran, including when no row
    ''' matched.
    ''' </summary>
    Public Function vmDeleteInfrastructureDatastore(ByVal vmInfrastructureID As String, ByVal vmMoref As String) As Boolean

        ' Unlike insert and update, the keys arrive as separate strings, and there is no datastore
        ' object to map through AddDatastoreSqlParameters.
        Dim SQLStr As String
        Try

            ' Both keys are required, and an empty string is rejected the same way as Nothing. The
            ' statement therefore never runs with only one key.
            If String.IsNullOrEmpty(vmInfrastructureID) Then
                Return False
            End If

            If String.IsNullOrEmpty(vmMoref) Then
                Return False
            End If

            ' Branches on SelectedDatabaseType, not mDBDatabaseType. If it holds neither type,
            ' nothing runs and the function ends with False.
            If SelectedDatabaseType = DatabaseType.MSSQL Then

                ' Both conditions must hold. Every row carrying that exact pair is removed, and
                ' rows that share only one of the keys are left alone.
                SQLStr = "Delete from vmInfrastructureDatastore where vmInfrastructureID = @vmInfrastructureID and vmMoref = @vmMoref"

                Try

                    Using DBConnection As New SqlClient.SqlConnection(mConnectionsString)
                        DBConnection.Open()
                        ' This constructor overload sets the text and the connection in one step,
                        ' whereas insert and update assign them after construction.
                        Using CMD As New SqlClient.SqlCommand(SQLStr, DBConnection)
                            ' The parameters are named, so the order in which they are added does
                            ' not have to follow their order in the WHERE clause.
                            AddDatastoreSqlParameter(CMD, "@vmInfrastructureID", vmInfrastructureID)
                            AddDatastoreSqlParameter(CMD, "@vmMoref", vmMoref)
                            CMD.ExecuteNonQuery()
                        End Using
                    End Using

                    ' Reached once the delete executed without throwing, whatever number of rows
                    ' it removed.
                    Return True

                Catch ex As Exception
                    ' In the SQL Server branch the failure is raised unconditionally, and the
                    ' caller still sees only False.
                    RaiseEvent LogDBError("vmDeleteInfrastructureDatastore : Delete data failed ", ex.Message)
                    Return False

                End Try
            End If

            ' Compared again because the SQL Server branch returns on every path. Reaching this
            ' line means SelectedDatabaseType was not MSSQL.
            If SelectedDatabaseType = DatabaseType.MYSQL Then

                SQLStr = "Delete from vmInfrastructureDatastore where vmInfrastructureID = @vmInfrastructureID and vmMoref = @vmMoref"

                Try

                    Using DBConnection As New MySqlClient.MySqlConnection(mConnectionsString)
                        DBConnection.Open()
                        ' The MySQL command is built the same way as the SQL Server one, and the
                        ' same helper adds both keys.
                        Using CMD As New MySqlClient.MySqlCommand(SQLStr, DBConnection)
                            AddDatastoreSqlParameter(CMD, "@vmInfrastructureID", vmInfrastructureID)
                            AddDatastoreSqlParameter(CMD, "@vmMoref", vmMoref)
                            CMD.ExecuteNonQuery()
                        End Using
                    End Using

                    Return True

                Catch ex As Exception
                    ' In this branch the error is raised only when DebugDBClass is set, while the
                    ' SQL Server branch always raises it.
                    If DebugDBClass Then RaiseEvent LogDBError("vmDeleteInfrastructureDatastore", ex.Message)
                    Return False

                End Try
            End If

        Catch ex As Exception

            ' Failures outside the branch handlers return False without raising LogDBError.
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Updates the row keyed by vmInfrastructureID and vmMoref, where vmMoref is taken from
    ''' Datastore.vmID. Name, the storage figures, type, URL and Accessable are overwritten, but
    ''' Version and the keys are not. Returns True even when no row matches, because the
    ''' affected-row count is not checked. Falls through to False when the database type is neither
    ''' MSSQL nor MYSQL.
    ''' </summary>
    Public Function vmUpdateInfrastructureDatastore(ByVal Datastore As vmDatastore) As Boolean

        ' Holds the UPDATE text chosen for the provider. The two texts differ only in the table
        ' hint.
        Dim SQLStr As String
        Dim accesabletoInt As Integer
        Try

            If IsNothing(Datastore) Then
                Return False
            End If

            ' vmID is required because it fills @vmMoref in the WHERE clause. An empty
            ' vmInfrastructureID is not rejected. The helper sends it as "", so only rows whose
            ' vmInfrastructureID is an empty string can match.
            If String.IsNullOrEmpty(Datastore.vmID) Then
                Return False
            End If

            ' Uses the same 1/0 mapping as the insert, so a row written by either method reads
            ' back the same way.
            If Datastore.Accessable Then
                accesabletoInt = 1
            Else
                accesabletoInt = 0
            End If

            ' Only mDBDatabaseType decides the branch here. The ROWLOCK text is used only when it
            ' is MSSQL.
            If mDBDatabaseType = DatabaseType.MSSQL Then

                ' ROWLOCK is a SQL Server table hint. The MySQL text below is the same statement
                ' without it.
                SQLStr = "UPDATE vmInfrastructureDatastore with (ROWLOCK) set " _
                      & "Name = @Name" _
                      & ", TotalStorage = @TotalStorage" _
                      & ", FreeStorage = @FreeStorage" _
                      & ", UsedStorage = @UsedStorage" _
                      & ", DatastoreType = @DatastoreType" _
                      & ", datastoreURL = @datastoreURL" _
                      & ", Accessable = @Accessable" _
                      & " where vmInfrastructureID = @vmInfrastructureID and vmMoref = @vmMoref"

                Try

                    Using DBConnection As New SqlClient.SqlConnection(mConnectionsString)
                        DBConnection.Open()

                        Using CMD As New SqlClient.SqlCommand

                            CMD.Connection = DBConnection
                            CMD.CommandText = SQLStr
                            ' Adds the seven SET values together with @vmInfrastructureID and
                            ' @vmMoref for the WHERE clause. That is nine parameters for nine
                            ' placeholders, the same set the insert uses.
                            AddDatastoreSqlParameters(CMD, Datastore, accesabletoInt)
                            ' Executes the statement. Values that match the row's current ones
                            ' still run the full update.
                            CMD.ExecuteNonQuery()

                        End Using

                    End Using

                    Return True

                Catch ex As Exception
                    RaiseEvent LogDBError("vmUpdateInfrastructureDatastore : Writing Data failed ", ex.Message)
                    Return False

                End Try

            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then

                ' The MySQL text must keep the same placeholder names as the SQL Server text,
                ' because both are filled by AddDatastoreSqlParameters.
                SQLStr = "UPDATE vmInfrastructureDatastore set " _
                      & "Name = @Name" _
                      & ", TotalStorage = @TotalStorage" _
                      & ", FreeStorage = @FreeStorage" _
                      & ", UsedStorage = @UsedStorage" _
                      & ", DatastoreType = @DatastoreType" _
                      & ", datastoreURL = @datastoreURL" _
                      & ", Accessable = @Accessable" _
                      & " where vmInfrastructureID = @vmInfrastructureID and vmMoref = @vmMoref"

                Try

                    Using DBConnection As New MySqlClient.MySqlConnection(mConnectionsString)
                        DBConnection.Open()

                        Using CMD As New MySqlClient.MySqlCommand

                            CMD.Connection = DBConnection
                            CMD.CommandText = SQLStr
                            AddDatastoreSqlParameters(CMD, Datastore, accesabletoInt)
                            CMD.ExecuteNonQuery()

                        End Using

                    End Using

                    Return True

                Catch ex As Exception
                    ' The message differs from the SQL Server branch only in the case of "data",
                    ' so log filters should not depend on that word.
                    RaiseEvent LogDBError("vmUpdateInfrastructureDatastore : Writing data failed ", ex.Message)
                    Return False

                End Try

            End If


        Catch ex As Exception
            ' Covers failures before either branch, for example while reading the Datastore
            ' properties, and raises only when DebugDBClass is set.
            If DebugDBClass Then RaiseEvent LogDBError("vmUpdateInfrastructureDatastore ", ex.Message)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Returns Status False with a reason when a key is missing or the query fails. Otherwise it
    ''' returns Status True with StatusText "TRUE" or "FALSE". Returns Nothing when the database
    ''' type is neither MSSQL nor MYSQL.
    ''' </summary>
    Public Function vmcheckIfExistInfrastructureDatastoreByvmMoref(ByVal vmInfrastructureID As String, ByVal vmMoref As String) As VMActionResult

        ' Both branches select only the two key columns, because only the number of returned rows
        ' is used.
        Dim SQLStr As String
        ' Filled by the data adapter. The result table is then read by index 0, not by name.
        Dim subDset As New DataSet
        ' Built up and returned on every path except the final Return Nothing. Callers must
        ' therefore handle Nothing as well as Status False.
        Dim actionresult As New VMActionResult

        Try

            ' Missing keys are reported through Status False and StatusText, before any connection
            ' is opened.
            If String.IsNullOrEmpty(vmInfrastructureID) Then
                actionresult.Status = False
                actionresult.StatusText = "Missing vmInfrastructureID"
                Return actionresult
            End If

            If String.IsNullOrEmpty(vmMoref) Then
                actionresult.Status = False
                actionresult.StatusText = "Missing vmMoref"
                Return actionresult
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then

                SQLStr = "Select vmInfrastructureID, vmMoref from vmInfrastructureDatastore where vmMoref = @vmMoref and vmInfrastructureID = @vmInfrastructureID"

                Try

                    Using DBConnection As New SqlClient.SqlConnection(mConnectionsString)
                        DBConnection.Open()

                        Using CMD As New SqlClient.SqlCommand(SQLStr, DBConnection)
                            ' The keys are bound by name, so the order in which they are added
                            ' does not have to match their order in the WHERE clause.
                            AddDatastoreSqlParameter(CMD, "@vmMoref", vmMoref)
                            AddDatastoreSqlParameter(CMD, "@vmInfrastructureID", vmInfrastructureID)
                            Using DAMsdb As New SqlClient.SqlDataAdapter
                                DAMsdb.SelectCommand = CMD
                                ' Fill creates the result table from the query schema even when no
                                ' row matches. Tables(0) therefore exists for a query that runs.
                                DAMsdb.Fill(subDset)
                                ' Status True only says the query ran, and the answer is in
                                ' StatusText. Two or more matching rows count as "TRUE", like one.
                                If Not IsNothing(subDset.Tables(0).Rows) Then
                                    ' we need to find one row only to get true
                                    If subDset.Tables(0).Rows.Count >= 1 Then
                                        ' For example, one matching row gives Count 1, so Status
                                        ' is True and StatusText is "TRUE". Callers must read
                                        ' StatusText to learn whether the row exists.
                                        actionresult.Status = True
                                        actionresult.StatusText = "TRUE"
                                        Return actionresult
                                    Else
                                        ' Zero rows mean the query succeeded and the row is
                                        ' absent, so Status stays True.
                                        actionresult.Status = True
                                        actionresult.StatusText = "FALSE"
                                        Return actionresult
                                    End If
                                Else
                                    actionresult.Status = True
                                    actionresult.StatusText = "FALSE"
                                    Return actionresult

                                End If
                            End Using
                        End Using
                    End Using

                Catch ex As Exception
                    ' ex.ToString includes the stack trace, whereas the MySQL branch passes only
                    ' ex.Message.
                    RaiseEvent LogDBError("vmcheckIfExistInfrastructureDatastoreByvmMoref : reading data failed ", ex.ToString)
                    ' Status False here marks a failed query. This is how a caller tells a failure
                    ' apart from the "FALSE" answer above.
                    actionresult.Status = False
                    ' The StatusText carries the exception message after a fixed prefix, so
                    ' callers can show it directly.
                    actionresult.StatusText = "Failed Database Query - vmcheckIfExistInfrastructureDatastoreByvmMoref " & ex.Message.ToString
                    Return actionresult

                Finally
                    ' Runs after the Return value is set, so the returned actionresult is not
                    ' affected.
                    subDset = Nothing

                End Try

            End If

            ' Reached only when the type is not MSSQL, because every path of the SQL Server branch
            ' returns.
            If mDBDatabaseType = DatabaseType.MYSQL Then

                SQLStr = "Select vmInfrastructureID, vmMoref from vmInfrastructureDatastore where vmMoref = @vmMoref and vmInfrastructureID = @vmInfrastructureID"

                Try

                    Using DBConnection As New MySqlClient.MySqlConnection(mConnectionsString)
                        DBConnection.Open()

                        Using CMD As New MySqlClient.MySqlCommand(SQLStr, DBConnection)
                            AddDatastoreSqlParameter(CMD, "@vmMoref", vmMoref)
                            AddDatastoreSqlParameter(CMD, "@vmInfrastructureID", vmInfrastructureID)
                            Using DAMsdb As New MySqlClient.MySqlDataAdapter
                                DAMsdb.SelectCommand = CMD
                                ' Fills the same subDset object. The two branches never both run
                                ' in one call, so the DataSet is never filled twice.
                                DAMsdb.Fill(subDset)
                                If Not IsNothing(subDset.Tables(0).Rows) Then
                                    ' we need to find one row only to get true
                                    If subDset.Tables(0).Rows.Count >= 1 Then
                                        actionresult.Status = True
                                        actionresult.StatusText = "TRUE"
                                        Return actionresult
                                    Else
                                        actionresult.Status = True
                                        actionresult.StatusText = "FALSE"
                                        Return actionresult
                                    End If
                                Else
                                    actionresult.Status = True
                                    actionresult.StatusText = "FALSE"
                                    Return actionresult

                                End If
                            End Using
                        End Using
                    End Using


                Catch ex As Exception
                    ' Unlike the SQL Server branch, this handler raises only under DebugDBClass.
                    ' It still returns the failure details in StatusText either way.
                    If DebugDBClass Then RaiseEvent LogDBError("vmcheckIfExistInfrastructureDatastoreByvmMoref", ex.Message)
                    actionresult.Status = False
                    actionresult.StatusText = "Failed Database Query - vmcheckIfExistInfrastructureDatastoreByvmMoref " & ex.Message.ToString
                    Return actionresult

                End Try

            End If


            ' Reached only when the database type is neither MSSQL nor MYSQL.
            Return Nothing

        Catch ex As Exception
            ' The outer handler uses the prefix "Error in" instead of "Failed Database Query", and
            ' it raises no LogDBError event.
            actionresult.Status = False
            actionresult.StatusText = "Error in vmcheckIfExistInfrastructureDatastoreByvmMoref " & ex.Message.ToString
            Return actionresult

        End Try

    End Function


    ''' <summary>
    ''' Returns an empty list when no row matches. Returns Nothing when the read fails or the
    ''' database type is neither MSSQL nor MYSQL. Database NULLs become empty strings, 0 or False.
    ''' </summary>
    Public Function vmgetInfrastructureDatastoresByVirtualInfrastructureID(vmInfrastructureID As String) As List(Of vmInfrastructureDatastore)

        ' Holds the SELECT text. Its column order fixes the ordinals 0 to 9 that the row mapping
        ' below reads.
        Dim SQLStr As String
        Dim Dset As New DataSet
        ' Created before either branch runs, so a query with no matching row returns this list
        ' still empty.
        Dim Results As New List(Of vmInfrastructureDatastore)


        Try

            ' Unlike the other methods here, there is no early return for a missing
            ' vmInfrastructureID. The query runs with "" instead.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                SQLStr = "Select vmInfrastructureID, vmMoref, Name, TotalStorage, FreeStorage, UsedStorage, DatastoreType, Version, datastoreURL, Accessable from vmInfrastructureDatastore where vmInfrastructureID = @vmInfrastructureID"

                Try

                    Using DBConnection As New SqlClient.SqlConnection(mConnectionsString)
                        DBConnection.Open()

                        Using CMD As New SqlClient.SqlCommand(SQLStr, DBConnection)
                            ' Nothing becomes an empty string, so the query then matches only rows
                            ' whose vmInfrastructureID is empty. An empty ID is not rejected here.
                            AddDatastoreSqlParameter(CMD, "@vmInfrastructureID", If(vmInfrastructureID, ""))
                            Using DAMsdb As New SqlClient.SqlDataAdapter
                                DAMsdb.SelectCommand = CMD
                                ' Fills a fresh DataSet on each call. All rows are loaded into
                                ' memory before any of them is mapped.
                                DAMsdb.Fill(Dset)
                                ' Fill adds the result table even when no row matches, so zero
                                ' rows give an empty list.
                                If Not IsNothing(Dset.Tables(0)) Then
                                    ' Columns are read by ordinal, so indexes 0 to 9 must follow
                                    ' the SELECT list above. Reordering that list without changing
                                    ' these indexes shifts every field.
                                    For Each row As DataRow In Dset.Tables(0).Rows
                                        ' A new object is created for each row, so the list
                                        ' entries share no state.
                                        Dim infDatastore As New vmInfrastructureDatastore

                                        ' The two key columns are not checked for DBNull. Calling
                                        ' ToString on DBNull.Value gives an empty string, so a
                                        ' NULL key still becomes "".
                                        infDatastore.vmInfrastructureID = row.Item(0).ToString
                                        infDatastore.vmMoref = row.Item(1).ToString

                                        If Not IsDBNull(row.Item(2)) Then
                                            infDatastore.Name = row.Item(2).ToString
                                        Else
                                            infDatastore.Name = ""
                                        End If

                                        If Not IsDBNull(row.Item(3)) Then
                                            ' If a value cannot convert, CLng throws and the whole
                                            ' read ends in the Catch, which returns Nothing rather
                                            ' than a partial list.
                                            infDatastore.TotalStorage = CLng(row.Item(3))
                                        Else
                                            infDatastore.TotalStorage = 0
                                        End If

                                        If Not IsDBNull(row.Item(4)) Then
                                            ' FreeStorage and UsedStorage are read as stored and
                                            ' are not checked against TotalStorage. A row with
                                            ' Total 100 and Free 150 is returned as it is.
                                            infDatastore.FreeStorage = CLng(row.Item(4))
                                        Else
                                            infDatastore.FreeStorage = 0
                                        End If

                                        If Not IsDBNull(row.Item(5)) Then
                                            infDatastore.UsedStorage = CLng(row.Item(5))
                                        Else
                                            infDatastore.UsedStorage = 0
                                        End If

                                        If Not IsDBNull(row.Item(6)) Then
                                            infDatastore.DatastoreType = row.Item(6).ToString
                                        Else
                                            infDatastore.DatastoreType = ""
                                        End If

                                        If Not IsDBNull(row.Item(7)) Then
                                            ' Version is written as the literal 0 on insert and
                                            ' never set by update, so rows written by this class
                                            ' read back as 0. A value beyond the Integer range
                                            ' makes CInt throw, and the read then returns Nothing.
                                            infDatastore.Version = CInt(row.Item(7))
                                        Else
                                            infDatastore.Version = 0
                                        End If

                                        If Not IsDBNull(row.Item(8)) Then
                                            infDatastore.DatastoreURL = row.Item(8).ToString
                                        Else
                                            infDatastore.DatastoreURL = ""
                                        End If

                                        If Not IsDBNull(row.Item(9)) Then
                                            ' Values other than 0 and 1 match no case and leave
                                            ' Accessable as the new object holds it.
                                            Select Case CInt(row.Item(9))
                                                ' Reads back the 1/0 encoding written by insert and
                                                ' update. For example, a stored 1 gives True.
                                                Case 0
                                                    infDatastore.Accessable = False
                                                Case 1
                                                    infDatastore.Accessable = True
                                            End Select
                                        Else
                                            ' A NULL column is read as not accessible, the same as
                                            ' a stored 0.
                                            infDatastore.Accessable = False
                                        End If


                                        ' Rows are added in the order the database returned them.
                                        ' The query has no ORDER BY, so that order is not fixed.
                                        Results.Add(infDatastore)

                                    Next
                                Else
                                    Return Nothing

                                End If
                            End Using
                        End Using
                    End Using

                    ' Returned after every row has been mapped. A failure in any row ends in the
                    ' Catch, so the caller never receives a partial list.
                    Return Results

                Catch ex As Exception
                    ' Passes ex.ToString, which includes the stack trace, and raises the event
                    ' unconditionally.
                    RaiseEvent LogDBError("vmgetInfrastructureDatastoresByVirtualInfrastructureID : reading data failed ", ex.ToString)
                    Return Nothing

                Finally
                    ' Runs after Results is set for return, and Results keeps its own objects, so
                    ' clearing Dset does not affect it.
                    Dset = Nothing

                End Try

            End If


            ' Reached only when the type is not MSSQL. This branch repeats the mapping above, so a
            ' change to one ordinal must be made in both loops.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                SQLStr = "Select vmInfrastructureID, vmMoref, Name, TotalStorage, FreeStorage, UsedStorage, DatastoreType, Version, datastoreURL, Accessable from vmInfrastructureDatastore where vmInfrastructureID = @vmInfrastructureID"

                Try

                    Using DBConnection As New MySqlClient.MySqlConnection(mConnectionsString)
                        DBConnection.Open()

                        Using CMD As New MySqlClient.MySqlCommand(SQLStr, DBConnection)
                            ' Nothing becomes "", the same as in the SQL Server branch.
                            AddDatastoreSqlParameter(CMD, "@vmInfrastructureID", If(vmInfrastructureID, ""))
                            Using DAMsdb As New MySqlClient.MySqlDataAdapter
                                DAMsdb.SelectCommand = CMD
                                DAMsdb.Fill(Dset)
                                If Not IsNothing(Dset.Tables(0)) Then
                                    For Each row As DataRow In Dset.Tables(0).Rows
                                        ' Each row is mapped field by field with the same DBNull
                                        ' defaults as the SQL Server branch.
                                        Dim infDatastore As New vmInfrastructureDatastore

                                        infDatastore.vmInfrastructureID = row.Item(0).ToString
                                        infDatastore.vmMoref = row.Item(1).ToString

                                        If Not IsDBNull(row.Item(2)) Then
                                            infDatastore.Name = row.Item(2).ToString
                                        Else
                                            infDatastore.Name = ""
                                        End If

                                        If Not IsDBNull(row.Item(3)) Then
                                            ' A failed CLng here is handled like the SQL Server
                                            ' branch: the whole read returns Nothing.
                                            infDatastore.TotalStorage = CLng(row.Item(3))
                                        Else
                                            infDatastore.TotalStorage = 0
                                        End If

                                        If Not IsDBNull(row.Item(4)) Then
                                            infDatastore.FreeStorage = CLng(row.Item(4))
                                        Else
                                            infDatastore.FreeStorage = 0
                                        End If

                                        If Not IsDBNull(row.Item(5)) Then
                                            infDatastore.UsedStorage = CLng(row.Item(5))
                                        Else
                                            infDatastore.UsedStorage = 0
                                        End If

                                        If Not IsDBNull(row.Item(6)) Then
                                            infDatastore.DatastoreType = row.Item(6).ToString
                                        Else
                                            infDatastore.DatastoreType = ""
                                        End If

                                        If Not IsDBNull(row.Item(7)) Then
                                            infDatastore.Version = CInt(row.Item(7))
                                        Else
                                            infDatastore.Version = 0
                                        End If

                                        If Not IsDBNull(row.Item(8)) Then
                                            infDatastore.DatastoreURL = row.Item(8).ToString
                                        Else
                                            infDatastore.DatastoreURL = ""
                                        End If

                                        If Not IsDBNull(row.Item(9)) Then
                                            ' Values other than 0 and 1 are ignored here too,
                                            ' leaving Accessable as the new object holds it.
                                            Select Case CInt(row.Item(9))
                                                Case 0
                                                    infDatastore.Accessable = False
                                                Case 1
                                                    infDatastore.Accessable = True
                                            End Select
                                        Else
                                            infDatastore.Accessable = False
                                        End If


                                        Results.Add(infDatastore)

                                    Next
                                Else
                                    Return Nothing

                                End If
                            End Using
                        End Using
                    End Using

                    ' An empty list means the query ran and no row carries this
                    ' vmInfrastructureID. Nothing means the read failed.
                    Return Results

                Catch ex As Exception
                    ' Raised only under DebugDBClass, with ex.Message and not ex.ToString.
                    If DebugDBClass Then RaiseEvent LogDBError("vmgetInfrastructureDatastoresByVirtualInfrastructureID", ex.Message)
                    Return Nothing

                End Try

            End If

            ' Reached only when the database type is neither MSSQL nor MYSQL.
            Return Nothing

        Catch ex As Exception
            ' Failures outside the branch handlers return Nothing without raising LogDBError.
            Return Nothing

        End Try

    End Function

    Private Shared Sub AddDatastoreSqlParameters(ByVal CMD As System.Data.Common.DbCommand, ByVal Datastore As vmDatastore, ByVal accesabletoInt As Integer)
        AddDatastoreSqlParameter(CMD, "@vmInfrastructureID", If(Datastore.vmInfrastructureID, ""))
        AddDatastoreSqlParameter(CMD, "@vmMoref", If(Datastore.vmID, ""))
        AddDatastoreSqlParameter(CMD, "@Name", If(Datastore.Name, ""))
        AddDatastoreSqlParameter(CMD, "@TotalStorage", Datastore.TotalStorage)
        AddDatastoreSqlParameter(CMD, "@FreeStorage", Datastore.FreeStorage)
        AddDatastoreSqlParameter(CMD, "@UsedStorage", Datastore.UsedStorage)
        AddDatastoreSqlParameter(CMD, "@DatastoreType", If(Datastore.DatastoreType, ""))
        AddDatastoreSqlParameter(CMD, "@datastoreURL", If(Datastore.DatastoreURL, ""))
        AddDatastoreSqlParameter(CMD, "@Accessable", accesabletoInt)
    End Sub

    ''' <summary>
    ''' Uses DbCommand.CreateParameter so one helper serves both SqlCommand and MySqlCommand. The
    ''' parameter comes from the command's own provider.
    ''' </summary>
    Private Shared Sub AddDatastoreSqlParameter(ByVal CMD As System.Data.Common.DbCommand, ByVal ParameterName As String, ByVal Value As Object)
        ' No DbType or size is set, so the provider infers both from Value. For example, the
        ' Integer 1 given for @Accessable is sent as an integer.
        Dim Parameter As System.Data.Common.DbParameter = CMD.CreateParameter()
        Parameter.ParameterName = ParameterName
        Parameter.Value = Value
        ' The name, including the leading @, must match the placeholder in CommandText exactly, or
        ' the provider cannot bind the value.
        CMD.Parameters.Add(Parameter)
    End Sub

End Class
