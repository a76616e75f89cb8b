' Reads and writes the datastore and network records of a virtual infrastructure in the
' vmInfrastructureDatastore and vmInfrastructureNetwork tables, keyed by an infrastructure ID and
' a moref. Every method does the same work twice, once through SqlClient and once through the
' MySQL connector, and picks the branch from the database type the class holds. Each branch opens
' its own connection from mConnectionsString and disposes of it before returning. Callers get
' plain results instead of exceptions: lookups return an object, a list or Nothing, writes return
' True or False, and the existence check returns a VMActionResult. Failures are reported through
' the LogDBError event, and some branches raise it only when DebugDBClass is True. Add, update,
' delete and the existence check all key on the pair of infrastructure ID and moref, so a row
' added here is later found, renamed or removed by that same pair.
Option Strict Off
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports PelbeVel

Partial Public Class LogDB
    Implements mdInterface.LogDbClass

    ''' <summary>
    ''' Looks up one datastore by the pair of infrastructure ID and datastore moref and maps its row
    ''' into a vmInfrastructureDatastore. The result is Nothing when no row matches, when more than
    ''' one row matches, when the database type is neither MSSQL nor MYSQL, or when the query or any
    ''' column conversion throws. A Nothing argument is sent as an empty string, so it matches only
    ''' rows whose key column holds an empty string.
    ''' </summary>
    Public Function vmgetInfrastructureDatastoreByVirtualInfrastructureIDAndMoref(ByVal vmInfrastructureID As String, ByVal DatastoreMoref As String) As PelbeVel.vmInfrastructureDatastore
        Dim ds As DataSet
        Dim SQLString As String

        ' A fresh DataSet is used for each call, so Tables(0) below holds only this query's rows.
        ds = New DataSet()

        Try
            ' The two branches run identical SQL; any change to the query or to the row mapping
            ' has to be made in both, or the result will depend on which database is configured.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The column order in this SELECT fixes the indexes dr(0) through dr(9) used
                ' below; adding or reordering columns needs the same change in the mapping and in
                ' the MySQL copy.
                SQLString = "Select vmInfrastructureID, vmMoref, Name, TotalStorage, FreeStorage, UsedStorage, DatastoreType, Version, datastoreURL, Accessable from vmInfrastructureDatastore where vmInfrastructureID = @vmInfrastructureID and vmMoref = @vmMoref"
                Try
                    ' Using disposes of the connection on every exit path, including the Return
                    ' statements inside and an exception thrown by Fill.
                    Using MyConn As SqlConnection = New SqlConnection(mConnectionsString)
                        MyConn.Open()
                        Using selectCMD As SqlCommand = New SqlCommand(SQLString, MyConn)
                            ' If(x, "") replaces a Nothing argument with an empty string, so each
                            ' parameter always carries a string value.
                            selectCMD.Parameters.AddWithValue("@vmInfrastructureID", If(vmInfrastructureID, ""))
                            selectCMD.Parameters.AddWithValue("@vmMoref", If(DatastoreMoref, ""))
                            Using sqlDA As SqlDataAdapter = New SqlDataAdapter()
                                sqlDA.SelectCommand = selectCMD
                                sqlDA.Fill(ds)
                                If (Not IsNothing(ds.Tables(0).Rows)) Then
                                    ' Exactly one row is required. If the pair (A, B) is stored
                                    ' twice, Count is 2 and the method returns Nothing instead of
                                    ' choosing one of the rows.
                                    If (ds.Tables(0).Rows.Count = 1) Then
                                        Dim dr As DataRow = ds.Tables(0).Rows(0)
                                        Dim LocalvmInfrastructureDatastores As vmInfrastructureDatastore
                                        LocalvmInfrastructureDatastores = New vmInfrastructureDatastore()

                                        ' The two key columns are read without a DBNull check;
                                        ' ToString on DBNull gives an empty string.
                                        LocalvmInfrastructureDatastores.vmInfrastructureID = dr(0).ToString
                                        LocalvmInfrastructureDatastores.vmMoref = dr(1).ToString

                                        ' Each nullable column falls back to a neutral value on
                                        ' DBNull: an empty string for text, 0 for numbers and
                                        ' False for Accessable.
                                        If IsDBNull(dr(2)) = False Then
                                            LocalvmInfrastructureDatastores.Name = dr(2).ToString
                                        Else
                                            LocalvmInfrastructureDatastores.Name = ""
                                        End If
                                        If IsDBNull(dr(3)) = False Then
                                            ' CLng throws on a value it cannot convert. The
                                            ' exception lands in the Catch, and the whole lookup
                                            ' returns Nothing instead of a partly filled object.
                                            LocalvmInfrastructureDatastores.TotalStorage = CLng(dr(3))
                                        Else
                                            LocalvmInfrastructureDatastores.TotalStorage = 0
                                        End If
                                        If IsDBNull(dr(4)) = False Then
                                            LocalvmInfrastructureDatastores.FreeStorage = CLng(dr(4))
                                        Else
                                            LocalvmInfrastructureDatastores.FreeStorage = 0
                                        End If
                                        If IsDBNull(dr(5)) = False Then
                                            LocalvmInfrastructureDatastores.UsedStorage = CLng(dr(5))
                                        Else
                                            LocalvmInfrastructureDatastores.UsedStorage = 0
                                        End If
                                        If IsDBNull(dr(6)) = False Then
                                            LocalvmInfrastructureDatastores.DatastoreType = dr(6).ToString
                                        Else
                                            LocalvmInfrastructureDatastores.DatastoreType = ""
                                        End If
                                        If IsDBNull(dr(7)) = False Then
                                            ' CInt overflows for a Version outside the Int32
                                            ' range, for example 3000000000. That also ends in the
                                            ' Catch with a Nothing result.
                                            LocalvmInfrastructureDatastores.Version = CInt(dr(7))
                                        Else
                                            LocalvmInfrastructureDatastores.Version = 0
                                        End If
                                        If IsDBNull(dr(8)) = False Then
                                            LocalvmInfrastructureDatastores.DatastoreURL = dr(8).ToString
                                        Else
                                            LocalvmInfrastructureDatastores.DatastoreURL = ""
                                        End If
                                        If IsDBNull(dr(9)) = False Then
                                            ' Only 0 and 1 are mapped. Any other number, such as
                                            ' 2, matches no Case, so no assignment is made and
                                            ' Accessable keeps the value the new object started
                                            ' with.
                                            Select Case CInt(dr(9))
                                                Case 0
                                                    LocalvmInfrastructureDatastores.Accessable = False
                                                Case 1
                                                    LocalvmInfrastructureDatastores.Accessable = True
                                            End Select
                                        Else
                                            LocalvmInfrastructureDatastores.Accessable = False
                                        End If

                                        ' The Return runs inside the Using blocks, which still
                                        ' dispose of the adapter, command and connection on the
                                        ' way out.
                                        Return LocalvmInfrastructureDatastores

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
                    ' The MSSQL branch always raises LogDBError and passes ex.ToString, which
                    ' includes the stack trace. The MySQL branch raises only when DebugDBClass is
                    ' True and passes only the message.
                    RaiseEvent LogDBError("vmgetInfrastructureDatastoreByVirtualInfrastructureIDAndMoref : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    ' Finally runs after every Return in the Try, the successful one included.
                    ds = Nothing
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                ' MySQL accepts the same @-prefixed parameter names, so this query text matches
                ' the MSSQL one word for word.
                SQLString = "Select vmInfrastructureID, vmMoref, Name, TotalStorage, FreeStorage, UsedStorage, DatastoreType, Version, datastoreURL, Accessable from vmInfrastructureDatastore where vmInfrastructureID = @vmInfrastructureID and vmMoref = @vmMoref"
                Try
                    Using MyConn As MySqlConnection = New MySqlConnection(mConnectionsString)
                        MyConn.Open()
                        Using selectCMD As MySqlCommand = New MySqlCommand(SQLString, MyConn)
                            selectCMD.Parameters.AddWithValue("@vmInfrastructureID", If(vmInfrastructureID, ""))
                            selectCMD.Parameters.AddWithValue("@vmMoref", If(DatastoreMoref, ""))
                            Using sqlDA As MySqlDataAdapter = New MySqlDataAdapter()
                                sqlDA.SelectCommand = selectCMD
                                sqlDA.Fill(ds)
                                If (Not IsNothing(ds.Tables(0).Rows)) Then
                                    If (ds.Tables(0).Rows.Count = 1) Then
                                        Dim dr As DataRow = ds.Tables(0).Rows(0)
                                        Dim LocalvmInfrastructureDatastores As vmInfrastructureDatastore
                                        LocalvmInfrastructureDatastores = New vmInfrastructureDatastore()

                                        LocalvmInfrastructureDatastores.vmInfrastructureID = dr(0).ToString
                                        LocalvmInfrastructureDatastores.vmMoref = dr(1).ToString

                                        If IsDBNull(dr(2)) = False Then
                                            LocalvmInfrastructureDatastores.Name = dr(2).ToString
                                        Else
                                            LocalvmInfrastructureDatastores.Name = ""
                                        End If
                                        If IsDBNull(dr(3)) = False Then
                                            LocalvmInfrastructureDatastores.TotalStorage = CLng(dr(3))
                                        Else
                                            LocalvmInfrastructureDatastores.TotalStorage = 0
                                        End If
                                        If IsDBNull(dr(4)) = False Then
                                            LocalvmInfrastructureDatastores.FreeStorage = CLng(dr(4))
                                        Else
                                            LocalvmInfrastructureDatastores.FreeStorage = 0
                                        End If
                                        If IsDBNull(dr(5)) = False Then
                                            LocalvmInfrastructureDatastores.UsedStorage = CLng(dr(5))
                                        Else
                                            LocalvmInfrastructureDatastores.UsedStorage = 0
                                        End If
                                        If IsDBNull(dr(6)) = False Then
                                            LocalvmInfrastructureDatastores.DatastoreType = dr(6).ToString
                                        Else
                                            LocalvmInfrastructureDatastores.DatastoreType = ""
                                        End If
                                        If IsDBNull(dr(7)) = False Then
                                            LocalvmInfrastructureDatastores.Version = CInt(dr(7))
                                        Else
                                            LocalvmInfrastructureDatastores.Version = 0
                                        End If
                                        If IsDBNull(dr(8)) = False Then
                                            LocalvmInfrastructureDatastores.DatastoreURL = dr(8).ToString
                                        Else
                                            LocalvmInfrastructureDatastores.DatastoreURL = ""
                                        End If
                                        If IsDBNull(dr(9)) = False Then
                                            Select Case CInt(dr(9))
                                                Case 0
                                                    LocalvmInfrastructureDatastores.Accessable = False
                                                Case 1
                                                    LocalvmInfrastructureDatastores.Accessable = True
                                            End Select
                                        Else
                                            LocalvmInfrastructureDatastores.Accessable = False
                                        End If

                                        Return LocalvmInfrastructureDatastores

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
                    ' Unless debug mode is on, a MySQL failure gives the caller a Nothing that
                    ' looks the same as a lookup that found no row.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("vmgetInfrastructureDatastoreByVirtualInfrastructureIDAndMoref", ex.Message)
                    End If
                    Return Nothing
                End Try
            End If
            ' Reached only when the database type matches neither branch.
            Return Nothing
        Catch ex As Exception
            ' An exception that escapes both inner branches ends here with no event raised.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Inserts one network row. It returns False without touching the database when Network is
    ''' Nothing or its NetworkName is empty, and False when the insert throws; True means
    ''' ExecuteNonQuery completed. No duplicate check is made here, so two calls with the same
    ''' infrastructure ID and moref attempt two inserts.
    ''' vmcheckIfExistInfrastructureNetworkByvmMoref answers whether a pair is already stored.
    ''' </summary>
    Public Function vmAddInfrastructureNetwork(ByVal Network As PelbeVel.vmNetwork) As Boolean
        Try
            If IsNothing(Network) = True Then
                Return False
            End If
            ' NetworkName is the only required field. vmInfrastructureID, vmMoref and SwitchType
            ' may be Nothing and are then stored as empty strings.
            If String.IsNullOrEmpty(Network.NetworkName) = True Then
                Return False
            End If

            ' When the database type matches neither branch, execution runs off the end of the
            ' function, and VB returns the default Boolean, which is False.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Dim sqlString As String = "INSERT INTO vmInfrastructureNetwork (vmInfrastructureID, vmMoref, NetworkName, SwitchType) VALUES (@vmInfrastructureID, @vmMoref, @NetworkName, @SwitchType)"
                Try
                    Using MyConn As SqlConnection = New SqlConnection(mConnectionsString)
                        MyConn.Open()
                        Using InsertCMD As SqlCommand = New SqlCommand()
                            InsertCMD.Connection = MyConn
                            InsertCMD.CommandText = sqlString
                            InsertCMD.Parameters.AddWithValue("@vmInfrastructureID", If(Network.vmInfrastructureID, ""))
                            InsertCMD.Parameters.AddWithValue("@vmMoref", If(Network.vmMoref, ""))
                            InsertCMD.Parameters.AddWithValue("@NetworkName", If(Network.NetworkName, ""))
                            InsertCMD.Parameters.AddWithValue("@SwitchType", If(Network.SwitchType, ""))
                            ' The affected row count is ignored; success is judged only by the
                            ' absence of an exception.
                            InsertCMD.ExecuteNonQuery()
                        End Using
                    End Using
                    ' True is returned after the Using blocks have closed, so the connection has
                    ' been disposed of before the caller sees success.
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("vmAddInfrastructureNetwork : Writing Data failed ", ex.Message)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                Dim sqlString As String = "INSERT INTO vmInfrastructureNetwork (vmInfrastructureID, vmMoref, NetworkName, SwitchType) VALUES (@vmInfrastructureID, @vmMoref, @NetworkName, @SwitchType)"
                Try
                    Using MyConn As MySqlConnection = New MySqlConnection(mConnectionsString)
                        MyConn.Open()
                        Using InsertCMD As MySqlCommand = New MySqlCommand()
                            InsertCMD.Connection = MyConn
                            InsertCMD.CommandText = sqlString
                            InsertCMD.Parameters.AddWithValue("@vmInfrastructureID", If(Network.vmInfrastructureID, ""))
                            InsertCMD.Parameters.AddWithValue("@vmMoref", If(Network.vmMoref, ""))
                            InsertCMD.Parameters.AddWithValue("@NetworkName", If(Network.NetworkName, ""))
                            InsertCMD.Parameters.AddWithValue("@SwitchType", If(Network.SwitchType, ""))
                            InsertCMD.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("vmAddInfrastructureNetwork : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If
        Catch ex As Exception
            ' The outer Catch reports only in debug mode; the inner Catch blocks of this method
            ' raise LogDBError in both branches regardless of DebugDBClass.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("vmAddInfrastructureNetwork ", ex.Message)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes every network row that matches both the infrastructure ID and the moref. Both must
    ''' be non-empty, so the method never deletes by one key alone. It returns True whenever the
    ''' statement runs, even when no row matched, and False on empty input, on a failed statement,
    ''' or when neither branch applies.
    ''' </summary>
    Public Function vmDeleteInfrastructureNetwork(ByVal vmInfrastructureID As String, ByVal vmMoref As String) As Boolean
        Try
            If String.IsNullOrEmpty(vmInfrastructureID) = True Then
                Return False
            End If
            If String.IsNullOrEmpty(vmMoref) = True Then
                Return False
            End If
            ' This method chooses its branch through SelectedDatabaseType, while the other methods
            ' in this file test mDBDatabaseType.
            If SelectedDatabaseType = DatabaseType.MSSQL Then
                Dim sqlString As String = "Delete from vmInfrastructureNetwork where vmInfrastructureID = @vmInfrastructureID and vmMoref = @vmMoref"
                Try
                    Using MyConn As SqlConnection = New SqlConnection(mConnectionsString)
                        MyConn.Open()
                        Using InsertCMD As SqlCommand = New SqlCommand(sqlString, MyConn)
                            ' The values are passed unchanged, with no If(...) fallback, because
                            ' both were checked as non-empty above.
                            InsertCMD.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            InsertCMD.Parameters.AddWithValue("@vmMoref", vmMoref)
                            ' ExecuteNonQuery's count of deleted rows is discarded, so deleting a
                            ' pair that is not stored still reports True.
                            InsertCMD.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("vmDeleteInfrastructureNetwork : Delete data failed ", ex.Message)
                    Return False
                End Try
            ElseIf SelectedDatabaseType = DatabaseType.MYSQL Then
                Dim sqlString As String = "Delete from vmInfrastructureNetwork where vmInfrastructureID = @vmInfrastructureID and vmMoref = @vmMoref"
                Try
                    Using MyConn As MySqlConnection = New MySqlConnection(mConnectionsString)
                        MyConn.Open()
                        Using InsertCMD As MySqlCommand = New MySqlCommand(sqlString, MyConn)
                            InsertCMD.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            InsertCMD.Parameters.AddWithValue("@vmMoref", vmMoref)
                            InsertCMD.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' Unlike the MSSQL branch, a failure here raises LogDBError only in debug
                    ' mode.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("vmDeleteInfrastructureNetwork", ex.Message)
                    End If
                    Return False
                End Try
            End If
        Catch ex As Exception
            ' An outer failure returns False without raising any event.
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Renames a network. Only NetworkName is written, matched on infrastructure ID and moref, and
    ''' SwitchType keeps its stored value. vmMoref must be non-empty, but a Nothing
    ''' vmInfrastructureID is sent as an empty string and so matches only rows stored with an empty
    ''' ID. True means the statement ran, even if it matched no row.
    ''' </summary>
    Public Function vmUpdateInfrastructureNetwork(ByVal Network As PelbeVel.vmNetwork) As Boolean
        Try
            If IsNothing(Network) = True Then
                Return False
            End If
            If String.IsNullOrEmpty(Network.vmMoref) = True Then
                Return False
            End If
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' WITH (ROWLOCK) is a SQL Server table hint that asks for row-level locks. The
                ' MySQL statement leaves it out because MySQL does not accept that syntax.
                Dim sqlString As String = "UPDATE vmInfrastructureNetwork with (ROWLOCK) set NetworkName = @NetworkName where vmInfrastructureID = @vmInfrastructureID and vmMoref = @vmMoref"
                Try
                    Using MyConn As SqlConnection = New SqlConnection(mConnectionsString)
                        MyConn.Open()
                        Using InsertCMD As SqlCommand = New SqlCommand()
                            InsertCMD.Connection = MyConn
                            InsertCMD.CommandText = sqlString
                            ' A Nothing NetworkName is stored as an empty string; unlike
                            ' vmAddInfrastructureNetwork, an empty name is not rejected here.
                            InsertCMD.Parameters.AddWithValue("@NetworkName", If(Network.NetworkName, ""))
                            InsertCMD.Parameters.AddWithValue("@vmInfrastructureID", If(Network.vmInfrastructureID, ""))
                            InsertCMD.Parameters.AddWithValue("@vmMoref", If(Network.vmMoref, ""))
                            InsertCMD.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("vmUpdateInfrastructureNetwork : Writing Data failed ", ex.Message)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                Dim sqlString As String = "UPDATE vmInfrastructureNetwork set NetworkName = @NetworkName where vmInfrastructureID = @vmInfrastructureID and vmMoref = @vmMoref"
                Try
                    Using MyConn As MySqlConnection = New MySqlConnection(mConnectionsString)
                        MyConn.Open()
                        Using InsertCMD As MySqlCommand = New MySqlCommand()
                            InsertCMD.Connection = MyConn
                            InsertCMD.CommandText = sqlString
                            InsertCMD.Parameters.AddWithValue("@NetworkName", If(Network.NetworkName, ""))
                            InsertCMD.Parameters.AddWithValue("@vmInfrastructureID", If(Network.vmInfrastructureID, ""))
                            InsertCMD.Parameters.AddWithValue("@vmMoref", If(Network.vmMoref, ""))
                            InsertCMD.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' Both branches of this method raise LogDBError without a debug check; only
                    ' the outer Catch depends on DebugDBClass.
                    RaiseEvent LogDBError("vmUpdateInfrastructureNetwork : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If
        Catch ex As Exception
            ' When neither branch applies, the function runs off its end and returns the default
            ' False, the same value a failed update gives.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("vmUpdateInfrastructureNetwork ", ex.Message)
            End If
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reports whether at least one network row has the given infrastructure ID and moref. Status
    ''' tells whether the check could be made, and StatusText carries the answer. Status is False
    ''' with a reason for empty input or a failed query, and True with "TRUE" or "FALSE" otherwise.
    ''' Callers must read StatusText for the answer, since a missing row also returns Status True.
    ''' </summary>
    Public Function vmcheckIfExistInfrastructureNetworkByvmMoref(ByVal vmInfrastructureID As String, ByVal vmMoref As String) As VMActionResult
        Dim ds As DataSet
        Dim SQLString As String

        ds = New DataSet()

        ' The result object is created before the Try so that the outer Catch can still fill it
        ' and return it.
        Dim myAnswer As VMActionResult = New VMActionResult

        Try
            ' Empty input is answered without a database call, and StatusText names the missing
            ' argument.
            If String.IsNullOrEmpty(vmInfrastructureID) = True Then
                myAnswer.Status = False
                myAnswer.StatusText = "Missing vmInfrastructureID"
                Return myAnswer
            End If
            If String.IsNullOrEmpty(vmMoref) = True Then
                myAnswer.Status = False
                myAnswer.StatusText = "Missing vmMoref"
                Return myAnswer
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                SQLString = "Select vmInfrastructureID, vmMoref from vmInfrastructureNetwork where vmMoref = @vmMoref and vmInfrastructureID = @vmInfrastructureID"
                Try
                    Using MyConn As SqlConnection = New SqlConnection(mConnectionsString)
                        MyConn.Open()
                        Using selectCMD As SqlCommand = New SqlCommand(SQLString, MyConn)
                            ' The parameters are added in a different order than they appear in
                            ' the WHERE clause. Both providers bind them by name, so the order of
                            ' the AddWithValue calls does not matter.
                            selectCMD.Parameters.AddWithValue("@vmMoref", vmMoref)
                            selectCMD.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            Using sqlDA As SqlDataAdapter = New SqlDataAdapter()
                                sqlDA.SelectCommand = selectCMD
                                sqlDA.Fill(ds)

                                ' One or more matching rows count as existing; only zero rows
                                ' give "FALSE" with Status True.
                                If (ds.Tables(0).Rows.Count >= 1) Then
                                    myAnswer.Status = True
                                    myAnswer.StatusText = "TRUE"
                                    Return myAnswer
                                Else
                                    myAnswer.Status = True
                                    myAnswer.StatusText = "FALSE"
                                    Return myAnswer
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    RaiseEvent LogDBError("vmcheckIfExistInfrastructureNetworkByvmMoref : reading data failed ", ex.ToString)
                    myAnswer.Status = False
                    ' On failure, StatusText embeds the exception message, so it never equals the
                    ' fixed "TRUE" or "FALSE" strings that callers compare against.
                    myAnswer.StatusText = "Failed Database Query - vmcheckIfExistInfrastructureNetworkByvmMoref - " & ex.Message.ToString
                    Return myAnswer
                Finally
                    ' Finally clears ds after every Return, whether the query succeeded or failed.
                    ds = Nothing
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                SQLString = "Select vmInfrastructureID, vmMoref from vmInfrastructureNetwork where vmMoref = @vmMoref and vmInfrastructureID = @vmInfrastructureID"
                Try
                    Using MyConn As MySqlConnection = New MySqlConnection(mConnectionsString)
                        MyConn.Open()
                        Using selectCMD As MySqlCommand = New MySqlCommand(SQLString, MyConn)
                            selectCMD.Parameters.AddWithValue("@vmMoref", vmMoref)
                            selectCMD.Parameters.AddWithValue("@vmInfrastructureID", vmInfrastructureID)
                            Using sqlDA As MySqlDataAdapter = New MySqlDataAdapter()
                                sqlDA.SelectCommand = selectCMD
                                sqlDA.Fill(ds)

                                If (ds.Tables(0).Rows.Count >= 1) Then
                                    myAnswer.Status = True
                                    myAnswer.StatusText = "TRUE"
                                    Return myAnswer
                                Else
                                    myAnswer.Status = True
                                    myAnswer.StatusText = "FALSE"
                                    Return myAnswer
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' The MySQL branch logs only in debug mode, but it still returns the failure
                    ' with its message in StatusText, so the caller learns of it either way.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("vmcheckIfExistInfrastructureNetworkByvmMoref", ex.Message)
                    End If
                    myAnswer.Status = False
                    myAnswer.StatusText = "Failed Database Query - vmcheckIfExistInfrastructureNetworkByvmMoref - " & ex.Message.ToString
                    Return myAnswer
                Finally
                    ds = Nothing
                End Try
            End If
            ' Reached only when the database type matches neither branch. The caller then gets
            ' Nothing instead of a VMActionResult, so code that reads .Status must allow for it.
            Return Nothing
        Catch ex As Exception
            ' The outer Catch fills the same failure text but raises no event.
            myAnswer.Status = False
            myAnswer.StatusText = "Failed Database Query - vmcheckIfExistInfrastructureNetworkByvmMoref - " & ex.Message.ToString
            Return myAnswer
        End Try
    End Function
    ''' <summary>
    ''' Returns all networks stored under one infrastructure ID, in whatever order the database
    ''' yields them, since the query has no ORDER BY. An ID with no rows gives an empty list.
    ''' Nothing means the query failed, the database type matched neither branch, or something else
    ''' threw, so callers can tell no networks from an unknown result.
    ''' </summary>
    Public Function vmgetInfrastructureNetworksByVirtualInfrastructureID(ByVal vmInfrastructureID As String) As List(Of PelbeVel.vmNetwork)
        Dim ds As DataSet
        Dim SQLString As String

        ds = New DataSet()

        Dim myAnswer As List(Of PelbeVel.vmNetwork)

        ' VB names are case-insensitive, so Myanswer below is this same myAnswer list.
        Myanswer = New List(Of PelbeVel.vmNetwork)

        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                SQLString = "Select vmInfrastructureID, vmMoref, NetworkName, SwitchType from vmInfrastructureNetwork where vmInfrastructureID = @vmInfrastructureID"
                Try
                    Using MyConn As SqlConnection = New SqlConnection(mConnectionsString)
                        MyConn.Open()
                        Using selectCMD As SqlCommand = New SqlCommand(SQLString, MyConn)
                            ' A Nothing ID is sent as an empty string, which returns only rows
                            ' stored with an empty infrastructure ID.
                            selectCMD.Parameters.AddWithValue("@vmInfrastructureID", If(vmInfrastructureID, ""))
                            Using sqlDA As SqlDataAdapter = New SqlDataAdapter()
                                sqlDA.SelectCommand = selectCMD
                                sqlDA.Fill(ds)
                                If (Not IsNothing(ds.Tables(0))) Then
                                    ' Each row becomes a new vmNetwork. With three rows stored
                                    ' under the ID, the list holds three entries in the order the
                                    ' rows came back.
                                    For Each dr As DataRow In ds.Tables(0).Rows
                                        Dim LocalvmNetwork As PelbeVel.vmNetwork
                                        LocalvmNetwork = New PelbeVel.vmNetwork()

                                        ' The key columns are read without a DBNull check;
                                        ' DBNull.ToString gives an empty string.
                                        LocalvmNetwork.vmInfrastructureID = dr(0).ToString
                                        LocalvmNetwork.vmMoref = dr(1).ToString

                                        ' NetworkName and SwitchType become empty strings on
                                        ' DBNull, the same value vmAddInfrastructureNetwork stores
                                        ' for a Nothing field, so both cases read back alike.
                                        If Not IsDBNull(dr(2)) Then
                                            LocalvmNetwork.NetworkName = dr(2).ToString
                                        Else
                                            LocalvmNetwork.NetworkName = ""
                                        End If
                                        If Not IsDBNull(dr(3)) Then
                                            LocalvmNetwork.SwitchType = dr(3).ToString
                                        Else
                                            LocalvmNetwork.SwitchType = ""
                                        End If
                                        Myanswer.Add(LocalvmNetwork)
                                    Next
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                    ' The list is returned only after the loop has finished. A conversion error
                    ' partway through discards the partial list and returns Nothing from the
                    ' Catch.
                    Return Myanswer
                Catch ex As Exception
                    ' As in the other methods, the MSSQL branch always raises the event with the
                    ' full exception text.
                    RaiseEvent LogDBError("vmgetInfrastructureNetworksByVirtualInfrastructureID : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    ds = Nothing
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                SQLString = "Select vmInfrastructureID, vmMoref, NetworkName, SwitchType from vmInfrastructureNetwork where vmInfrastructureID = @vmInfrastructureID"
                Try
                    Using MyConn As MySqlConnection = New MySqlConnection(mConnectionsString)
                        MyConn.Open()
                        Using selectCMD As MySqlCommand = New MySqlCommand(SQLString, MyConn)
                            selectCMD.Parameters.AddWithValue("@vmInfrastructureID", If(vmInfrastructureID, ""))
                            Using sqlDA As MySqlDataAdapter = New MySqlDataAdapter()
                                sqlDA.SelectCommand = selectCMD
                                sqlDA.Fill(ds)
                                If (Not IsNothing(ds.Tables(0))) Then
                                    For Each dr As DataRow In ds.Tables(0).Rows
                                        Dim LocalvmNetwork As PelbeVel.vmNetwork
                                        LocalvmNetwork = New PelbeVel.vmNetwork()

                                        LocalvmNetwork.vmInfrastructureID = dr(0).ToString
                                        LocalvmNetwork.vmMoref = dr(1).ToString

                                        If Not IsDBNull(dr(2)) Then
                                            LocalvmNetwork.NetworkName = dr(2).ToString
                                        Else
                                            LocalvmNetwork.NetworkName = ""
                                        End If
                                        If Not IsDBNull(dr(3)) Then
                                            LocalvmNetwork.SwitchType = dr(3).ToString
                                        Else
                                            LocalvmNetwork.SwitchType = ""
                                        End If
                                        Myanswer.Add(LocalvmNetwork)
                                    Next
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                    Return Myanswer
                Catch ex As Exception
                    ' The MySQL failure is reported only in debug mode, and the caller gets
                    ' Nothing in either case.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("vmgetInfrastructureNetworksByVirtualInfrastructureID", ex.Message)
                    End If
                    Return Nothing
                End Try
            End If
            ' Reached only when the database type matches neither branch.
            Return Nothing
        Catch ex As Exception
            ' Any other exception returns Nothing without raising an event.
            Return Nothing
        End Try
    End Function

End Class
