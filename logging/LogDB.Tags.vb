' Database access for SNMP interface VLAN rows and for tags, run against either SQL Server or
' MySQL depending on the configured database type. Every method follows the same pattern: choose a
' branch from the database type, open a fresh connection from mConnectionsString, run one
' parameterised statement, and close everything through Using blocks. Failures are reported
' through the LogDBError event and never thrown to the caller. The VLAN methods return a plain
' Boolean. The tag methods return an ActionResult: Status says whether the statement ran, and
' StatusText carries the message or, for the existence checks, the answer "TRUE" or "FALSE".
Imports PelbeVel
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports mdInterface

Partial Public Class LogDB
    Implements LogDbClass


    ''' <summary>
    ''' Answers whether exactly one SNMPInterfaceVLAN row matches the device and interface index
    ''' pair. Any error, and any database type other than the two handled, gives False, so a caller
    ''' cannot tell "missing" apart from "lookup failed".
    ''' </summary>
    Public Function CheckIfExistSNMPInterfaceVlan(DeviceID As String, IfIndex As Long) As Boolean
        Dim Sql As String
        Dim ds As New DataSet
        Try
            ' Each branch ends in a Return on every path, so at most one branch runs per call. The
            ' later MySQL test is only reached when the type is not MSSQL.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Sql = "Select DeviceID, IfIndex from SNMPInterfaceVLAN where DeviceID = @DeviceID and IfIndex = @IfIndex"
                Try
                    Using Connection = New SqlConnection(mConnectionsString)
                        Connection.Open()
                        Using command As SqlCommand = New SqlCommand(Sql, Connection)
                            ' A Nothing DeviceID is sent as an empty string, so the query still
                            ' runs; it then only matches rows stored with an empty DeviceID.
                            command.Parameters.AddWithValue("@DeviceID", If(DeviceID, ""))
                            command.Parameters.AddWithValue("@IfIndex", IfIndex)
                            Using da As SqlDataAdapter = New SqlDataAdapter
                                da.SelectCommand = command
                                da.Fill(ds)


                                If Not IsNothing(ds.Tables(0).Rows.Count) Then
                                    ' Only a count of exactly one means "exists". For example,
                                    ' zero rows gives False, and two duplicate rows for the same
                                    ' DeviceID and IfIndex also give False.
                                    If ds.Tables(0).Rows.Count = 1 Then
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
                    ' The SQL Server branch always raises the event and passes the full exception
                    ' text, stack trace included.
                    RaiseEvent LogDBError("CheckIfExistSNMPInterfaceVlan : reading data failed ", ex.ToString())
                    Return False
                Finally
                    ' This runs after the return value is already fixed, so clearing the local
                    ' reference does not affect the result.
                    ds = Nothing
                End Try
            End If

            ' This is the same lookup as above, but through the MySQL client classes. The
            ' parameter names are identical, so the SQL text is shared unchanged.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Sql = "Select DeviceID, IfIndex from SNMPInterfaceVLAN where DeviceID = @DeviceID and IfIndex = @IfIndex"

                Try
                    Using Connection = New MySqlConnection(mConnectionsString)

                        Connection.Open()

                        Using command As MySqlCommand = New MySqlCommand(Sql, Connection)
                            command.Parameters.AddWithValue("@DeviceID", If(DeviceID, ""))
                            command.Parameters.AddWithValue("@IfIndex", IfIndex)

                            Using da As MySqlDataAdapter = New MySqlDataAdapter()


                                da.SelectCommand = command
                                da.Fill(ds)


                                If Not IsNothing(ds.Tables(0).Rows.Count) Then
                                    If ds.Tables(0).Rows.Count = 1 Then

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
                    ' Unlike the SQL Server branch, a MySQL failure is only reported when
                    ' DebugDBClass is set, and only the exception message is passed.
                    If DebugDBClass Then RaiseEvent LogDBError("CheckIfExistSNMPInterfaceVlan", ex.Message)
                    Return False
                End Try
            End If
            ' Reached only when the database type is neither MSSQL nor MYSQL.
            Return False

        Catch ex As Exception
            ' The outer handler swallows anything thrown outside the inner blocks without raising
            ' LogDBError.
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Overwrites the Vlan and VLanType of an existing SNMPInterfaceVLAN row identified by DeviceID
    ''' and IfIndex. It never inserts a row, so a pair with no row stays absent. The existence check
    ''' above can be used to decide whether a row is there. The branch is chosen from
    ''' SelectedDatabaseType, while the other VLAN method reads mDBDatabaseType. For any other type,
    ''' the function ends without a Return and yields False.
    ''' </summary>
    Public Function SNMPInterfaceVlanUpdate(DeviceID As String, IfIndex As Long, Vlan As Long, VlanType As Interface_TrunkState) As Boolean


        Try


            If SelectedDatabaseType = DatabaseType.MSSQL Then
                Dim sqlString As String
                ' The ROWLOCK hint asks SQL Server to lock only the affected rows. DeviceID and
                ' IfIndex are written back with the same values they are matched on, so the key
                ' columns stay unchanged.
                sqlString = "Update SNMPInterfaceVLAN with (ROWLOCK) set DeviceID = @DeviceID, IfIndex = @IfIndex, Vlan = @Vlan, VLanType = @VlanType where DeviceID = @DeviceID and IfIndex = @IfIndex"

                Try

                    Using mConnection As New SqlConnection(mConnectionsString)
                        mConnection.Open()
                        Using command As SqlCommand = New SqlCommand(sqlString, mConnection)
                            command.Parameters.AddWithValue("@DeviceID", If(DeviceID, ""))
                            command.Parameters.AddWithValue("@IfIndex", IfIndex)
                            command.Parameters.AddWithValue("@Vlan", Vlan)
                            ' The enum is stored as its underlying integer value, so renumbering
                            ' Interface_TrunkState members would change the meaning of rows
                            ' already stored.
                            command.Parameters.AddWithValue("@VlanType", CInt(VlanType))
                            ' The affected-row count is not checked. Matching zero rows still
                            ' returns True.
                            command.ExecuteNonQuery()

                        End Using


                    End Using
                    Return True

                Catch ex As Exception
                    RaiseEvent LogDBError("SNMPInterfaceVlanUpdate : Writing data failed ", ex.ToString)
                    Return False
                End Try
            End If

            If SelectedDatabaseType = DatabaseType.MYSQL Then
                Dim sqlString As String
                ' MySQL has no table hint, so the statement is the SQL Server one without WITH
                ' (ROWLOCK).
                sqlString = "Update SNMPInterfaceVLAN set DeviceID = @DeviceID, IfIndex = @IfIndex, Vlan = @Vlan, VLanType = @VlanType where DeviceID = @DeviceID and IfIndex = @IfIndex"

                Try

                    Using mConnection As New MySqlConnection(mConnectionsString)
                        mConnection.Open()
                        Using command As MySqlCommand = New MySqlCommand(sqlString, mConnection)
                            command.Parameters.AddWithValue("@DeviceID", If(DeviceID, ""))
                            command.Parameters.AddWithValue("@IfIndex", IfIndex)
                            command.Parameters.AddWithValue("@Vlan", Vlan)
                            command.Parameters.AddWithValue("@VlanType", CInt(VlanType))
                            command.ExecuteNonQuery()

                        End Using


                    End Using
                    Return True

                Catch ex As Exception
                    ' When debugging is on, the logged text also includes the SQL string. Values
                    ' are parameters, so no input data appears in it.
                    If DebugDBClass Then RaiseEvent LogDBError("SNMPInterfaceVlanUpdate", ex.ToString & " sqlString " & sqlString)
                    Return False
                End Try
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function




    ''' <summary>
    ''' Inserts one row into Tags with a name and an optional description. StatusText is
    ''' "Tags_Add_Tag Success" or a failure message. No duplicate check is made here, so a repeated
    ''' name is inserted unless the table itself refuses it, in which case the catch reports it.
    ''' Tags_CheckIfExist_TagName can be called first. For a database type other than the two
    ''' handled, the function ends without a Return and yields Nothing.
    ''' </summary>
    Public Function Tags_Add_Tag(TagName As String, TagDescription As String) As ActionResult

        Dim ReturnValue As New ActionResult
        Try


            ' The name is required. Nothing or an empty string stops here with Status False and no
            ' database call.
            If String.IsNullOrEmpty(TagName) Then
                ReturnValue.Status = False
                ReturnValue.StatusText = "No TagName supplied"
                Return ReturnValue
            End If

            ' A missing description becomes an empty string, so the parameter always carries a
            ' string value.
            If String.IsNullOrEmpty(TagDescription) Then
                TagDescription = ""
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then


                Dim sqlString As String
                ' TagId is not in the column list, so its value is left to the table definition.
                sqlString = "INSERT INTO Tags (TagName, TagDescription) VALUES (@TagName, @TagDescription)"


                Try
                    Using mConnection As New SqlConnection(mConnectionsString)
                        mConnection.Open()

                        Using command As SqlCommand = New SqlCommand()
                            command.Connection = mConnection
                            command.CommandText = sqlString
                            command.Parameters.AddWithValue("@TagName", TagName)
                            command.Parameters.AddWithValue("@TagDescription", TagDescription)

                            command.ExecuteNonQuery()

                        End Using
                    End Using


                    ReturnValue.Status = True
                    ReturnValue.StatusText = "Tags_Add_Tag Success"

                    Return ReturnValue
                Catch ex As Exception
                    ' The SQL Server branch always raises LogDBError, but passes only the
                    ' exception message.
                    RaiseEvent LogDBError("Tags_Add_Tag : Writing Data failed ", ex.Message)
                    ReturnValue.Status = False
                    ReturnValue.StatusText = "Tags_Add_Tag : Writing Data failed " & ex.Message.ToString
                    Return ReturnValue
                End Try

            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then


                Dim sqlString As String
                sqlString = "INSERT INTO Tags (TagName, TagDescription) VALUES (@TagName, @TagDescription)"


                Try
                    Using mConnection As New MySqlConnection(mConnectionsString)
                        mConnection.Open()

                        Using command As MySqlCommand = New MySqlCommand()
                            command.Connection = mConnection
                            command.CommandText = sqlString
                            command.Parameters.AddWithValue("@TagName", TagName)
                            command.Parameters.AddWithValue("@TagDescription", TagDescription)

                            command.ExecuteNonQuery()

                        End Using
                    End Using


                    ReturnValue.Status = True
                    ReturnValue.StatusText = "Tags_Add_Tag Success"

                    Return ReturnValue
                Catch ex As Exception
                    ' Unlike the other MySQL branches, this one raises LogDBError without checking
                    ' DebugDBClass.
                    RaiseEvent LogDBError("Tags_Add_Tag : Writing Data failed ", ex.Message)
                    ReturnValue.Status = False
                    ReturnValue.StatusText = "Tags_Add_Tag : Writing Data failed " & ex.Message.ToString
                    Return ReturnValue
                End Try

            End If


        Catch ex As Exception
            ' Catches anything thrown outside the inner blocks. StatusText then holds only the
            ' bare exception message, with no method prefix.
            If DebugDBClass Then RaiseEvent LogDBError("Tags_Add_Tag ", ex.Message)
            ReturnValue.Status = False
            ReturnValue.StatusText = ex.Message.ToString
            Return ReturnValue
        End Try
    End Function

    ''' <summary>
    ''' Deletes the Tags row with the given TagId. It does not touch Tags_DeviceId, so any links for
    ''' the tag need a separate call to Tags_Delete_Tag_From_Tags_DeviceId. The branch follows
    ''' SelectedDatabaseType. Any other type falls through and yields Nothing.
    ''' </summary>
    Public Function Tags_Delete_Tag(TagId As String) As ActionResult
        Dim ReturnValue As New ActionResult
        Try


            ' TagId arrives as a string and is passed through as is. An empty or Nothing id is
            ' rejected before any connection opens.
            If String.IsNullOrEmpty(TagId) Then
                ReturnValue.Status = False
                ReturnValue.StatusText = "No TagId supplied"
                Return ReturnValue
            End If

            If SelectedDatabaseType = DatabaseType.MSSQL Then


                Dim sqlString As String
                sqlString = "Delete from Tags where TagId = @TagId"

                Try

                    Using mConnection As New SqlConnection(mConnectionsString)
                        mConnection.Open()

                        Using command As SqlCommand = New SqlCommand(sqlString, mConnection)
                            command.Parameters.AddWithValue("@TagId", TagId)
                            command.ExecuteNonQuery()

                        End Using


                    End Using
                    ' Success is reported as "TRUE" whenever the statement runs. A TagId that
                    ' matches no row gives the same result as a real delete.
                    ReturnValue.Status = True
                    ReturnValue.StatusText = "TRUE"
                    Return ReturnValue

                Catch ex As Exception
                    RaiseEvent LogDBError("Tags_Delete_Tag : Delete data failed ", ex.Message)
                    ReturnValue.Status = False
                    ' The exception message is appended directly after the method name, with no
                    ' separator.
                    ReturnValue.StatusText = "Tags_Delete_Tag" & ex.Message
                    Return ReturnValue

                End Try
            End If


            If SelectedDatabaseType = DatabaseType.MYSQL Then

                Dim sqlString As String

                sqlString = "Delete from Tags where TagId = @TagId"

                Try

                    Using mConnection As New MySqlConnection(mConnectionsString)
                        mConnection.Open()
                        Using Command As MySqlCommand = New MySqlCommand(sqlString, mConnection)
                            Command.Parameters.AddWithValue("@TagId", TagId)
                            Command.ExecuteNonQuery()

                        End Using

                    End Using
                    ReturnValue.Status = True
                    ReturnValue.StatusText = "TRUE"
                    Return ReturnValue

                Catch ex As Exception
                    ' As elsewhere, MySQL errors are raised as events only in debug mode. The
                    ' caller still gets Status False and the message.
                    If DebugDBClass Then RaiseEvent LogDBError("Tags_Delete_Tag", ex.Message)
                    ReturnValue.Status = False
                    ReturnValue.StatusText = "Tags_Delete_Tag" & ex.Message
                    Return ReturnValue

                End Try
            End If

        Catch ex As Exception
            ' The outer handler covers failures outside the inner Try blocks and does not raise
            ' LogDBError.
            ReturnValue.Status = False
            ReturnValue.StatusText = "Error in Tags_Delete_Tag " & ex.Message
            Return ReturnValue
        End Try


    End Function

    ''' <summary>
    ''' Removes every Tags_DeviceId row for one tag, in effect detaching the tag from all devices in
    ''' one statement. The Tags row itself is left in place. The branch follows
    ''' SelectedDatabaseType, and any other type yields Nothing.
    ''' </summary>
    Public Function Tags_Delete_Tag_From_Tags_DeviceId(TagId As String) As ActionResult
        Dim ReturnValue As New ActionResult
        Try


            If String.IsNullOrEmpty(TagId) Then
                ReturnValue.Status = False
                ReturnValue.StatusText = "No TagId supplied"
                Return ReturnValue
            End If

            If SelectedDatabaseType = DatabaseType.MSSQL Then


                Dim sqlString As String
                ' One TagId may link to many rows here. All of them are deleted, and zero matches
                ' still counts as success.
                sqlString = "Delete from Tags_DeviceId where TagId = @TagId"

                Try

                    Using mConnection As New SqlConnection(mConnectionsString)
                        mConnection.Open()

                        Using command As SqlCommand = New SqlCommand(sqlString, mConnection)
                            command.Parameters.AddWithValue("@TagId", TagId)
                            command.ExecuteNonQuery()

                        End Using


                    End Using
                    ' The deleted-row count is discarded, so "TRUE" means only that the statement
                    ' executed without error.
                    ReturnValue.Status = True
                    ReturnValue.StatusText = "TRUE"
                    Return ReturnValue

                Catch ex As Exception
                    ' The SQL Server branch logs unconditionally. The MySQL branch below logs only
                    ' when DebugDBClass is set.
                    RaiseEvent LogDBError("Tags_Delete_Tag_From_Tags_DeviceId: Delete data failed ", ex.Message.ToString)
                    ReturnValue.Status = False
                    ReturnValue.StatusText = "Tags_Delete_Tag_From_Tags_DeviceId " & ex.Message.ToString
                    Return ReturnValue

                End Try
            End If


            If SelectedDatabaseType = DatabaseType.MYSQL Then

                Dim sqlString As String

                sqlString = "Delete from Tags_DeviceId where TagId = @TagId"

                Try

                    Using mConnection As New MySqlConnection(mConnectionsString)
                        mConnection.Open()
                        Using Command As MySqlCommand = New MySqlCommand(sqlString, mConnection)
                            Command.Parameters.AddWithValue("@TagId", TagId)
                            Command.ExecuteNonQuery()

                        End Using

                    End Using
                    ReturnValue.Status = True
                    ReturnValue.StatusText = "TRUE"
                    Return ReturnValue

                Catch ex As Exception
                    If DebugDBClass Then RaiseEvent LogDBError("Tags_Delete_Tag_From_Tags_DeviceId", ex.Message.ToString)
                    ReturnValue.Status = False
                    ReturnValue.StatusText = "Tags_Delete_Tag_From_Tags_DeviceId" & ex.Message.ToString

                    Return ReturnValue

                End Try
            End If

        Catch ex As Exception
            ReturnValue.Status = False
            ReturnValue.StatusText = "Error in Tags_Delete_Tag_From_Tags_DeviceId " & ex.Message.ToString
            Return ReturnValue
        End Try


    End Function

    ''' <summary>
    ''' Looks up a tag by exact name. Status True only means the query ran. The answer is in
    ''' StatusText: "TRUE" when exactly one row matches, "FALSE" otherwise. Status False means no
    ''' name was given or the query failed. Callers must therefore read StatusText, not Status, to
    ''' learn whether the tag exists. For a database type other than the two handled, the result is
    ''' Nothing rather than an ActionResult.
    ''' </summary>
    Public Function Tags_CheckIfExist_TagName(TagName As String) As ActionResult


        Dim ReturnValue As New ActionResult
        Try
            Dim sql As String
            Dim ds As New DataSet
            ' The empty-name check runs before any branch, so Status False here carries "No
            ' TagName Supplied" instead of a lookup answer.
            If String.IsNullOrEmpty(TagName) Then
                ReturnValue.Status = False
                ReturnValue.StatusText = "No TagName Supplied"
                Return ReturnValue
            End If



            If mDBDatabaseType = DatabaseType.MSSQL Then
                sql = "Select TagName from Tags where TagName = @TagName"
                Try
                    Using Connection = New SqlConnection(mConnectionsString)
                        Connection.Open()
                        Using command As SqlCommand = New SqlCommand(sql, Connection)
                            command.Parameters.AddWithValue("@TagName", TagName)
                            Using da As SqlDataAdapter = New SqlDataAdapter
                                da.SelectCommand = command
                                da.Fill(ds)


                                If Not IsNothing(ds) Then
                                    ' Exactly one matching row is required. For example, if two
                                    ' tags share the name, Rows.Count is 2 and StatusText becomes
                                    ' "FALSE", just as when none exists.
                                    If ds.Tables(0).Rows.Count = 1 Then
                                        ReturnValue.Status = True
                                        ReturnValue.StatusText = "TRUE"
                                        Return ReturnValue

                                    Else

                                        ReturnValue.Status = True
                                        ReturnValue.StatusText = "FALSE"
                                        Return ReturnValue
                                    End If
                                Else
                                    ReturnValue.Status = True
                                    ReturnValue.StatusText = "FALSE"
                                    Return ReturnValue

                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' The full exception text goes to the event, while the caller receives only
                    ' the message in StatusText.
                    RaiseEvent LogDBError("CheckIfExist_TagName : reading data failed ", ex.ToString())
                    ReturnValue.Status = False
                    ReturnValue.StatusText = ex.Message.ToString
                    Return ReturnValue
                Finally
                    ' Both branches return on every path, so clearing ds here never leaves the
                    ' MySQL branch with a cleared DataSet in the same call.
                    ds = Nothing
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                sql = "Select TagName from Tags where TagName = @TagName"

                Try
                    Using Connection = New MySqlConnection(mConnectionsString)
                        Connection.Open()

                        Using command As MySqlCommand = New MySqlCommand(sql, Connection)
                            command.Parameters.AddWithValue("@TagName", TagName)

                            Using da As MySqlDataAdapter = New MySqlDataAdapter()


                                da.SelectCommand = command
                                da.Fill(ds)


                                If Not IsNothing(ds) Then
                                    If ds.Tables(0).Rows.Count = 1 Then
                                        ReturnValue.Status = True
                                        ReturnValue.StatusText = "TRUE"
                                        Return ReturnValue

                                    Else

                                        ReturnValue.Status = True
                                        ReturnValue.StatusText = "FALSE"
                                        Return ReturnValue
                                    End If
                                Else
                                    ReturnValue.Status = True
                                    ReturnValue.StatusText = "FALSE"
                                    Return ReturnValue
                                End If

                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' In the MySQL branch the error only reaches LogDBError in debug mode. The
                    ' ActionResult still reports it with Status False.
                    If DebugDBClass Then RaiseEvent LogDBError("Tags_CheckIfExist_TagName", ex.Message)
                    ReturnValue.Status = False
                    ReturnValue.StatusText = ex.Message.ToString
                    Return ReturnValue
                Finally
                    ds = Nothing
                End Try
            End If
            'everything else
            Return Nothing
        Catch ex As Exception
            ' This path is only hit by an exception outside the inner blocks. A normal lookup
            ' never reaches it.
            ReturnValue.Status = False
            ReturnValue.StatusText = "Failed in CheckIfExit_TagName " & ex.Message.ToString
            Return ReturnValue
        End Try

    End Function

    ''' <summary>
    ''' Looks up a tag by its id, with the same result convention as the name check: Status tells
    ''' whether the query ran, and StatusText "TRUE" or "FALSE" tells whether exactly one Tags row
    ''' has that TagId. Any other database type returns Nothing.
    ''' </summary>
    Public Function Tags_CheckIfExist_TagId(TagId As String) As ActionResult


        Dim ReturnValue As New ActionResult
        Try
            Dim sql As String
            Dim ds As New DataSet
            If String.IsNullOrEmpty(TagId) Then
                ReturnValue.Status = False
                ReturnValue.StatusText = "No TagId Supplied"
                Return ReturnValue
            End If


            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Only TagName is selected, because only the row count matters. The column values
                ' themselves are never read.
                sql = "Select TagName from Tags where TagId = @TagId"
                Try
                    Using Connection = New SqlConnection(mConnectionsString)
                        Connection.Open()
                        Using command As SqlCommand = New SqlCommand(sql, Connection)
                            command.Parameters.AddWithValue("@TagId", TagId)
                            Using da As SqlDataAdapter = New SqlDataAdapter
                                da.SelectCommand = command
                                da.Fill(ds)


                                If Not IsNothing(ds) Then
                                    ' One row means found. Zero rows, or more than one if the id
                                    ' were ever repeated, give "FALSE".
                                    If ds.Tables(0).Rows.Count = 1 Then
                                        ReturnValue.Status = True
                                        ReturnValue.StatusText = "TRUE"
                                        Return ReturnValue

                                    Else
                                        ReturnValue.Status = True
                                        ReturnValue.StatusText = "FALSE"
                                        Return ReturnValue
                                    End If
                                Else
                                    ReturnValue.Status = True
                                    ReturnValue.StatusText = "FALSE"
                                    Return ReturnValue
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    RaiseEvent LogDBError("Tags_CheckIfExist_TagId : reading data failed ", ex.ToString())
                    ReturnValue.Status = False
                    ReturnValue.StatusText = ex.Message.ToString
                    Return ReturnValue
                Finally
                    ds = Nothing
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                sql = "Select TagName from Tags where TagId = @TagId"

                Try
                    Using Connection = New MySqlConnection(mConnectionsString)
                        Connection.Open()

                        Using command As MySqlCommand = New MySqlCommand(sql, Connection)
                            command.Parameters.AddWithValue("@TagId", TagId)

                            Using da As MySqlDataAdapter = New MySqlDataAdapter()


                                da.SelectCommand = command
                                da.Fill(ds)


                                If Not IsNothing(ds) Then
                                    If ds.Tables(0).Rows.Count = 1 Then
                                        ReturnValue.Status = True
                                        ReturnValue.StatusText = "TRUE"
                                        Return ReturnValue

                                    Else
                                        ReturnValue.Status = True
                                        ReturnValue.StatusText = "FALSE"
                                        Return ReturnValue
                                    End If
                                Else
                                    ReturnValue.Status = True
                                    ReturnValue.StatusText = "FALSE"
                                    Return ReturnValue
                                End If

                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' Errors raise LogDBError here only with DebugDBClass set, and the message
                    ' goes into StatusText for the caller.
                    If DebugDBClass Then RaiseEvent LogDBError("Tags_CheckIfExist_TagId", ex.Message)
                    ReturnValue.Status = False
                    ReturnValue.StatusText = ex.Message.ToString
                    Return ReturnValue
                Finally
                    ds = Nothing
                End Try
            End If
            'everything else
            Return Nothing
        Catch ex As Exception
            ReturnValue.Status = False
            ReturnValue.StatusText = "Failed in Tags_CheckIfExist_TagId " & ex.Message.ToString
            Return ReturnValue
        End Try

    End Function

    ''' <summary>
    ''' Rewrites the name and description of the Tags row whose TagId comes from the given TagData.
    ''' Nothing-valued fields are sent as empty strings, so a Nothing name or description blanks
    ''' that column. A Nothing TagID becomes an empty id that matches no row. Success is "TRUE"
    ''' whatever the affected-row count. A Nothing Tag throws when its fields are read inside the
    ''' inner Try, which is reported as Status False. Other database types return Nothing.
    ''' </summary>
    Public Function Tags_Update_ByTag(Tag As TagData) As ActionResult
        Dim ReturnValue As New ActionResult
        Dim ds As New DataSet
        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then

                Dim sqlstring As String
                ' Both columns are always overwritten. There is no way to update only one of them
                ' through this statement.
                sqlstring = "Update Tags set TagName = @TagName, TagDescription = @TagDescription where TagId = @TagId"
                Try
                    Using mConnection As New SqlConnection(mConnectionsString)
                        mConnection.Open()

                        Using command As SqlCommand = New SqlCommand()
                            command.Connection = mConnection
                            command.CommandText = sqlstring
                            command.Parameters.AddWithValue("@TagName", If(Tag.TagName, ""))
                            command.Parameters.AddWithValue("@TagDescription", If(Tag.TagDescription, ""))
                            ' The id is coalesced like the text fields. With no TagID, the WHERE
                            ' clause looks for an empty id and typically changes nothing, yet
                            ' still returns "TRUE".
                            command.Parameters.AddWithValue("@TagId", If(Tag.TagID, ""))

                            command.ExecuteNonQuery()

                        End Using

                    End Using

                    ReturnValue.Status = True
                    ReturnValue.StatusText = "TRUE"
                    Return ReturnValue


                Catch ex As Exception
                    ' The event text says "reading data failed", although this branch performs an
                    ' update.
                    RaiseEvent LogDBError("Tags_Update_ByTag : reading data failed ", ex.ToString())
                    ReturnValue.Status = False
                    ReturnValue.StatusText = "Failed Tags_Update_ByTag " & ex.Message.ToString
                    Return ReturnValue
                Finally
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then

                Dim sqlstring As String
                sqlstring = "Update Tags set TagName = @TagName, TagDescription = @TagDescription where TagId = @TagId"
                Try
                    Using mConnection As New MySqlConnection(mConnectionsString)
                        mConnection.Open()

                        Using command As MySqlCommand = New MySqlCommand()
                            command.Connection = mConnection
                            command.CommandText = sqlstring
                            command.Parameters.AddWithValue("@TagName", If(Tag.TagName, ""))
                            command.Parameters.AddWithValue("@TagDescription", If(Tag.TagDescription, ""))
                            command.Parameters.AddWithValue("@TagId", If(Tag.TagID, ""))

                            command.ExecuteNonQuery()

                        End Using

                    End Using

                    ReturnValue.Status = True
                    ReturnValue.StatusText = "TRUE"
                    Return ReturnValue


                Catch ex As Exception
                    ' The MySQL branch labels its StatusText "Tags_Update_ByTagId", and logs to
                    ' LogDBError only when DebugDBClass is set.
                    If DebugDBClass Then RaiseEvent LogDBError("Tags_Update_ByTag", ex.Message)
                    ReturnValue.Status = False
                    ReturnValue.StatusText = "Failed Tags_Update_ByTagId " & ex.Message.ToString
                    Return ReturnValue

                Finally
                End Try
            End If

            'everything else
            Return Nothing

        Catch ex As Exception
            ' Reached only by an exception outside the inner Try blocks. The caller gets Status
            ' False with the message and no event is raised.
            ReturnValue.Status = False
            ReturnValue.StatusText = "Failed Tags_Update_ByTagId " & ex.Message.ToString
            Return ReturnValue
        End Try

    End Function


End Class
