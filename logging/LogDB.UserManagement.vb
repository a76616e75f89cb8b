Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports MySql.Data.Types

Imports PelbeVel


Imports System.Runtime.Remoting.Messaging
Imports System.Data.Common
Imports System.Data.Odbc

Partial Public Class LogDB

    Implements mdInterface.LogDbClass

#Region "User Management"


    ''' <summary>
    ''' Reads and writes rows of the users and userroles tables. Each call opens its own connection
    ''' and runs the statement through SqlClient for SQL Server or MySqlClient for MySQL, chosen by
    ''' the configured database type. The read methods fill a DataSet and wrap it in a DataSetData
    ''' with Status set to True and TotalRecords set to the row count of the first table. The write
    ''' methods return True once the statement has executed. UsrMgmt_getUserSettingsByUsername calls
    ''' UsrMgmt_getUserByUsername and maps the first returned row into a UserSettings object by
    ''' column position, so the select list and the index reads must stay in step. Every failure
    ''' ends as Nothing or False rather than an exception, and most failures are also reported
    ''' through the LogDBError event.
    ''' </summary>
    Public Function UsrMgmt_getUserByUsername(ByVal UserName As String) As DataSetData
        Dim SQLStringParam(3, 0) As String
        Dim DS As New DataSet
        Dim sqlstring As String
        Dim RetDS As New DataSetData

        ' The outer Try catches anything outside the provider branches. Each branch has its own
        ' inner Try, so a database error there is logged and returns Nothing from inside the
        ' branch.
        Try
            ' @username is a named parameter, and both SqlClient and MySqlClient accept this @
            ' prefix, so one query text serves both branches.
            sqlstring = "select userid, username , firstname, lastname,role, email, password, mobilenr, changepassword from users where username = @username"


            ' Only one branch is expected to match. If the configured type is neither MSSQL nor
            ' MYSQL, both branches are skipped and the method reaches the final Return Nothing.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using conn As New SqlConnection(mConnectionsString)

                        conn.Open()

                        Using cmd As New SqlCommand(sqlstring, conn)
                            ' A Nothing argument is sent as an empty string, so it matches only
                            ' rows whose username is empty.
                            cmd.Parameters.AddWithValue("@username", If(UserName, ""))
                            Using da As New SqlDataAdapter
                                da.SelectCommand = cmd
                                ' Fill still adds a table when no row matches, so an unknown
                                ' username gives a DataSetData with TotalRecords 0, not Nothing.
                                ' If two users share a name, TotalRecords is 2.
                                da.Fill(DS)

                                If DS.Tables.Count > 0 Then
                                    RetDS.Data = DS
                                    RetDS.Status = True
                                    RetDS.TotalRecords = DS.Tables(0).Rows.Count
                                Else
                                    Return Nothing
                                End If

                            End Using

                        End Using

                    End Using

                    ' Return takes the reference before Finally runs, so clearing RetDS in Finally
                    ' does not affect what the caller receives.
                    Return RetDS

                Catch ex As Exception
                    ' Only the exception message is logged here, not the stack trace or the SQL
                    ' text.
                    RaiseEvent LogDBError("UsrMgmt_getUserByUsername ", ex.Message)
                    Return Nothing
                End Try
            End If
            ' Same steps as the SQL Server branch, using the MySql types. A change to the query or
            ' the result handling belongs in both branches.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Try
                    Using conn As New MySqlConnection(mConnectionsString)

                        conn.Open()

                        Using cmd As New MySqlCommand(sqlstring, conn)
                            cmd.Parameters.AddWithValue("@username", If(UserName, ""))
                            Using da As New MySqlDataAdapter
                                da.SelectCommand = cmd
                                da.Fill(DS)

                                If DS.Tables.Count > 0 Then
                                    RetDS.Data = DS
                                    RetDS.Status = True
                                    RetDS.TotalRecords = DS.Tables(0).Rows.Count
                                Else
                                    Return Nothing
                                End If

                            End Using

                        End Using

                    End Using

                    Return RetDS

                Catch ex As Exception
                    RaiseEvent LogDBError("UsrMgmt_getUserByUsername ", ex.Message)
                    Return Nothing
                End Try

            End If
            ' Reached only when the configured type matched neither branch.
            Return Nothing
        Catch ex As Exception
            RaiseEvent LogDBError("UsrMgmt_getUserByUsername ", ex.Message)
            Return Nothing
        Finally
            ' These locals are cleared after the return value has already been taken.
            RetDS = Nothing
            DS = Nothing
            sqlstring = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looks up a user by name and turns the first matching row into UserSettings. Returns Nothing
    ''' when the lookup fails, when the type is unsupported, or when no row matches.
    ''' </summary>
    Public Function UsrMgmt_getUserSettingsByUsername(ByVal UserName As String) As UserSettings
        Dim SQLStringParam(3, 0) As String
        Dim RetDS As New DataSetData
        Dim TempUserSettings As UserSettings


        Try

            ' The Item indexes below rely on the lookup's column order: userid, username,
            ' firstname, lastname, role, email, password, mobilenr, changepassword. Reordering
            ' that select list shifts every field.
            RetDS = UsrMgmt_getUserByUsername(UserName)


            ' Nothing here means the lookup already failed and logged, or the database type
            ' matched no branch.
            If Not IsNothing(RetDS) Then
                If RetDS.Data.Tables.Count > 0 Then

                    ' The loop body returns on the first row, so only the first of several
                    ' same-name users is used. With zero rows the loop body never runs and the
                    ' method falls to the final Return Nothing.
                    For Each rowm As DataRow In RetDS.Data.Tables(0).Rows


                        TempUserSettings = New UserSettings

                        With TempUserSettings

                            ' CInt throws on a DBNull userid. The catch below logs that, and the
                            ' method returns Nothing.
                            .UserID = CInt(rowm.Item(0))
                            ' DBNull.ToString gives an empty string, so a null column and an empty
                            ' column both end up as "".
                            If Not String.IsNullOrEmpty(rowm.Item(1).ToString()) Then
                                .Username = rowm.Item(1).ToString()
                            Else : .Username = ""
                            End If
                            If Not String.IsNullOrEmpty(rowm.Item(2).ToString()) Then
                                .Firstname = rowm.Item(2).ToString()
                            Else : .Firstname = ""
                            End If
                            If Not String.IsNullOrEmpty(rowm.Item(3).ToString()) Then
                                .Lastname = rowm.Item(3).ToString()
                            Else : .Lastname = ""
                            End If
                            ' When role is null, Role keeps whatever default the new UserSettings
                            ' object has.
                            If Not IsDBNull(rowm.Item(4)) Then
                                .Role = CInt(rowm.Item(4))
                            End If
                            If Not String.IsNullOrEmpty(rowm.Item(5).ToString()) Then
                                .Email = rowm.Item(5).ToString()
                            Else : .Email = ""
                            End If
                            If Not String.IsNullOrEmpty(rowm.Item(6).ToString()) Then
                                .Password = rowm.Item(6).ToString()
                            Else : .Password = ""
                            End If
                            If Not String.IsNullOrEmpty(rowm.Item(7).ToString()) Then
                                .MobileNr = rowm.Item(7).ToString()
                            Else : .MobileNr = ""
                            End If
                            ' Only the value 1 gives True; 0, 2 or a null all give False. This
                            ' matches the 1/0 written by UsrMgmt_AddUser and UsrMgmt_updateUser
                            ' and the 0 written by UsrMgmt_changePassword.
                            If Not IsDBNull(rowm.Item(8)) Then
                                If CInt(rowm.Item(8)) = 1 Then
                                    .ChangePassword = True
                                Else
                                    .ChangePassword = False
                                End If
                            Else
                                .ChangePassword = False
                            End If

                        End With


                        Return TempUserSettings

                    Next

                Else
                    Return Nothing

                End If
            End If


            Return Nothing

        Catch ex As Exception
            ' Also catches conversion errors from the CInt calls on userid, role and
            ' changepassword.
            RaiseEvent LogDBError("UsrMgmt_getUserSettingsByUsername ", ex.Message)
            Return Nothing
        Finally
            RetDS = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns every user with first name, last name, role description and email, wrapped in
    ''' DataSetData for display or reporting.
    ''' </summary>
    Public Function UsrMgmt_getAllReportUsers() As DataSetData
        Dim SQLStringParam(3, 0) As String
        Dim DS As New DataSet
        Dim sqlstring As String
        Dim RetDS As New DataSetData

        Try
            ' The left outer join keeps users whose role has no row in userroles; their User Role
            ' column is null. The quoted aliases become the DataTable column names, for example
            ' "First Name".
            sqlstring = "select users.userid, users.firstname as 'First Name', users.lastname as 'Last Name', userroles.roledescription as 'User Role', users.email from users left outer join userroles on users.role = userroles.role"

            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using conn As New SqlConnection(mConnectionsString)

                        conn.Open()

                        Using cmd As New SqlCommand(sqlstring, conn)
                            Using da As New SqlDataAdapter
                                da.SelectCommand = cmd
                                da.Fill(DS)

                                ' An empty users table still yields a table here, giving
                                ' TotalRecords 0.
                                If DS.Tables.Count > 0 Then
                                    RetDS.Data = DS
                                    RetDS.Status = True
                                    RetDS.TotalRecords = DS.Tables(0).Rows.Count
                                Else
                                    Return Nothing
                                End If

                            End Using

                        End Using

                    End Using

                    Return RetDS

                Catch ex As Exception
                    RaiseEvent LogDBError("UsrMgmt_getAllReportUsers ", ex.Message)
                    Return Nothing
                End Try
            End If
            ' Same steps as the SQL Server branch, using the MySql types.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Try
                    Using conn As New MySqlConnection(mConnectionsString)

                        conn.Open()

                        Using cmd As New MySqlCommand(sqlstring, conn)
                            Using da As New MySqlDataAdapter
                                da.SelectCommand = cmd
                                da.Fill(DS)

                                If DS.Tables.Count > 0 Then
                                    RetDS.Data = DS
                                    RetDS.Status = True
                                    RetDS.TotalRecords = DS.Tables(0).Rows.Count
                                Else
                                    Return Nothing
                                End If

                            End Using

                        End Using

                    End Using

                    Return RetDS

                Catch ex As Exception
                    RaiseEvent LogDBError("UsrMgmt_getAllReportUsers ", ex.Message)
                    Return Nothing
                End Try

            End If
            Return Nothing
        Catch ex As Exception
            ' Reached only for errors outside the provider branches, which log and return on their
            ' own.
            RaiseEvent LogDBError("UsrMgmt_getAllReportUsers ", ex.Message)
            Return Nothing
        Finally
            RetDS = Nothing
            DS = Nothing
            sqlstring = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Inserts one user row. Returns True after the insert executes, and False when it throws or
    ''' when the database type matched no branch.
    ''' </summary>
    Public Function UsrMgmt_AddUser(ByVal UserName As String, ByVal Password As String, ByVal FirstName As String, ByVal LastName As String, ByVal Email As String, ByVal MobileNr As String, ByVal UserRole As Integer, ByVal ChangePassword As Boolean) As Boolean
        Dim RetResponse As Boolean
        Dim mChangePassword As Integer = 0
        Dim sqlstring As String = ""
        Try
            ' Turns the Boolean into the 0/1 integer stored in changepassword.
            ' UsrMgmt_getUserSettingsByUsername reads 1 back as True.
            If ChangePassword = True Then
                mChangePassword = 1
            ElseIf ChangePassword = False Then
                mChangePassword = 0
            End If

            ' Role and flag are written into the text as integers; the string fields go in as
            ' parameters. For example, UserRole 2 with ChangePassword True ends the statement with
            ' "@lastname,2,@email,@mobilenr,1)".
            sqlstring = "INSERT INTO USERS (username,password,firstname,lastname,role,email,mobilenr, changepassword) VALUES (@username,@password,@firstname,@lastname," & UserRole & ",@email,@mobilenr," & mChangePassword & ")"

            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using myConnection As New SqlClient.SqlConnection(mConnectionsString)


                        myConnection.Open()

                        'Create the SqlCommand object and pass in the string and the connection


                        Using InsertCommand As New SqlClient.SqlCommand()

                            InsertCommand.Connection = myConnection


                            InsertCommand.CommandText = sqlstring
                            ' Each Nothing string argument is stored as an empty string, which
                            ' UsrMgmt_getUserSettingsByUsername reads back as "".
                            InsertCommand.Parameters.AddWithValue("@username", If(UserName, ""))
                            InsertCommand.Parameters.AddWithValue("@password", If(Password, ""))
                            InsertCommand.Parameters.AddWithValue("@firstname", If(FirstName, ""))
                            InsertCommand.Parameters.AddWithValue("@lastname", If(LastName, ""))
                            InsertCommand.Parameters.AddWithValue("@email", If(Email, ""))
                            InsertCommand.Parameters.AddWithValue("@mobilenr", If(MobileNr, ""))

                            ' The affected row count is not examined, so any insert that completes
                            ' without an exception returns True.
                            InsertCommand.ExecuteNonQuery()


                        End Using


                    End Using

                    Return True
                Catch ex As Exception
                    ' The SQL Server branch adds the statement text to the log entry; the MySQL
                    ' branch logs only the exception.
                    RaiseEvent LogDBError("UsrMgmt_AddUser : Writing data failed ", ex.ToString & " sqlString " & sqlstring)
                    Return False
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' Rebuilds the same text as above, so a column change has to be made in both
                ' places.
                sqlstring = "INSERT INTO USERS (username,password,firstname,lastname,role,email,mobilenr,changepassword) VALUES (@username,@password,@firstname,@lastname," & UserRole & ",@email,@mobilenr," & mChangePassword & ")"
                Try
                    Using myConnection As New MySqlConnection(mConnectionsString)


                        myConnection.Open()

                        'Create the SqlCommand object and pass in the string and the connection


                        Using InsertCommand As New MySqlClient.MySqlCommand()

                            InsertCommand.Connection = myConnection


                            InsertCommand.CommandText = sqlstring
                            InsertCommand.Parameters.AddWithValue("@username", If(UserName, ""))
                            InsertCommand.Parameters.AddWithValue("@password", If(Password, ""))
                            InsertCommand.Parameters.AddWithValue("@firstname", If(FirstName, ""))
                            InsertCommand.Parameters.AddWithValue("@lastname", If(LastName, ""))
                            InsertCommand.Parameters.AddWithValue("@email", If(Email, ""))
                            InsertCommand.Parameters.AddWithValue("@mobilenr", If(MobileNr, ""))

                            InsertCommand.ExecuteNonQuery()


                        End Using


                    End Using

                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("UsrMgmt_AddUser : Writing data failed ", ex.ToString)
                    Return False
                End Try
            End If

            ' RetResponse is never assigned, so an unsupported database type returns False.
            Return RetResponse
        Catch ex As Exception
            RaiseEvent LogDBError("UsrMgmt_AddUser ", ex.ToString)
            Return False
        Finally
            sqlstring = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Overwrites every column of the user with this UserID, including the password and the
    ''' changepassword flag.
    ''' </summary>
    Public Function UsrMgmt_updateUser(ByVal UserID As Integer, ByVal UserName As String, ByVal Password As String, ByVal FirstName As String, ByVal LastName As String, ByVal Email As String, ByVal MobileNr As String, ByVal UserRole As Integer, ByVal ChangePassword As Boolean) As Boolean
        Dim RetResponse As Boolean
        Dim mChangePassword As Integer = 0
        Dim sqlstring As String = ""
        Try
            If ChangePassword = True Then
                mChangePassword = 1
            ElseIf ChangePassword = False Then
                mChangePassword = 0
            End If

            ' For example, UserID 7, UserRole 1 and ChangePassword False give "role = 1, ...,
            ' changepassword = 0 where userid = 7".
            sqlstring = "UPDATE USERS SET username = @username, password = @password, firstname = @firstname, lastname = @lastname, role = " & UserRole & ", email = @email, mobilenr = @mobilenr, changepassword = " & mChangePassword & " where userid = " & UserID

            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using myConnection As New SqlClient.SqlConnection(mConnectionsString)

                        myConnection.Open()

                        Using InsertCommand As New SqlClient.SqlCommand()

                            InsertCommand.Connection = myConnection
                            InsertCommand.CommandText = sqlstring
                            InsertCommand.Parameters.AddWithValue("@username", If(UserName, ""))
                            InsertCommand.Parameters.AddWithValue("@password", If(Password, ""))
                            InsertCommand.Parameters.AddWithValue("@firstname", If(FirstName, ""))
                            InsertCommand.Parameters.AddWithValue("@lastname", If(LastName, ""))
                            InsertCommand.Parameters.AddWithValue("@email", If(Email, ""))
                            InsertCommand.Parameters.AddWithValue("@mobilenr", If(MobileNr, ""))
                            ' The affected row count is ignored, so an id that matches no row
                            ' still returns True. A caller that needs to know can check first with
                            ' UsrMgmt_checkUserIDExist.
                            InsertCommand.ExecuteNonQuery()

                        End Using

                    End Using

                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("UsrMgmt_updateUser : Writing data failed ", ex.ToString & " SQLString " & sqlstring)
                    Return False
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' Same text as the SQL Server branch, built again from the same values.
                sqlstring = "UPDATE USERS SET username = @username, password = @password, firstname = @firstname, lastname = @lastname, role = " & UserRole & ", email = @email, mobilenr = @mobilenr, changepassword = " & mChangePassword & " where userid = " & UserID
                Try
                    Using myConnection As New MySqlConnection(mConnectionsString)


                        myConnection.Open()

                        'Create the SqlCommand object and pass in the string and the connection


                        Using InsertCommand As New MySqlClient.MySqlCommand()

                            InsertCommand.Connection = myConnection


                            InsertCommand.CommandText = sqlstring
                            InsertCommand.Parameters.AddWithValue("@username", If(UserName, ""))
                            InsertCommand.Parameters.AddWithValue("@password", If(Password, ""))
                            InsertCommand.Parameters.AddWithValue("@firstname", If(FirstName, ""))
                            InsertCommand.Parameters.AddWithValue("@lastname", If(LastName, ""))
                            InsertCommand.Parameters.AddWithValue("@email", If(Email, ""))
                            InsertCommand.Parameters.AddWithValue("@mobilenr", If(MobileNr, ""))

                            InsertCommand.ExecuteNonQuery()


                        End Using


                    End Using

                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("UsrMgmt_updateUser : Writing data failed ", ex.ToString & " SQLString " & sqlstring)
                    Return False
                End Try
            End If

            ' RetResponse keeps its False default, which is returned when neither database branch
            ' ran.
            Return RetResponse
        Catch ex As Exception
            RaiseEvent LogDBError("UsrMgmt_updateUser : Writing data failed ", ex.ToString & " SQLString " & sqlstring)
            Return False
        Finally
            sqlstring = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Stores a new password and resets changepassword to 0, so a later
    ''' UsrMgmt_getUserSettingsByUsername reports ChangePassword as False for this user.
    ''' </summary>
    Public Function UsrMgmt_changePassword(ByVal UserID As Integer, ByVal Password As String) As Boolean
        Dim RetResponse As Boolean
        Dim sqlstring As String = ""
        Try

            ' Only the password is a parameter; the user id is appended as integer text, for
            ' example "where userid = 12".
            sqlstring = "UPDATE USERS SET password = @password ,changepassword = 0 where userid = " & UserID

            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using myConnection As New SqlClient.SqlConnection(mConnectionsString)

                        myConnection.Open()
                        Using InsertCommand As New SqlClient.SqlCommand()
                            InsertCommand.Connection = myConnection
                            InsertCommand.CommandText = sqlstring
                            InsertCommand.Parameters.AddWithValue("@password", If(Password, ""))
                            ' No check is made that a row was updated; an unknown UserID still
                            ' returns True.
                            InsertCommand.ExecuteNonQuery()
                        End Using

                    End Using

                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("UsrMgmt_changePassword : Writing data failed ", ex.ToString & " SQLString " & sqlstring)
                    Return False
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                sqlstring = "UPDATE USERS SET password = @password ,changepassword = 0 where userid = " & UserID
                Try
                    Using myConnection As New MySqlConnection(mConnectionsString)

                        myConnection.Open()
                        Using InsertCommand As New MySqlClient.MySqlCommand()
                            InsertCommand.Connection = myConnection
                            InsertCommand.CommandText = sqlstring
                            InsertCommand.Parameters.AddWithValue("@password", If(Password, ""))
                            InsertCommand.ExecuteNonQuery()
                        End Using

                    End Using

                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("UsrMgmt_changePassword : Writing data failed ", ex.ToString & " SQLString " & sqlstring)
                    Return False
                End Try
            End If

            ' Returns False when the database type matched neither branch.
            Return RetResponse
        Catch ex As Exception
            RaiseEvent LogDBError("UsrMgmt_changePassword End: Writing data failed ", ex.ToString)
            Return False
        Finally
            sqlstring = Nothing
        End Try


    End Function


    ''' <summary>
    ''' Deletes the users row with this id. Returns True after the delete runs, and False for id 0
    ''' or on failure.
    ''' </summary>
    Public Function UsrMgmt_DeleteUser(ByVal UserID As Integer) As Boolean
        Dim SQLString As String = ""

        Try

            ' Branches on SelectedDatabaseType, not on mDBDatabaseType as the other methods here
            ' do.
            If SelectedDatabaseType = DatabaseType.MSSQL Then
                SQLString = "Delete from users where userid = " & UserID
                Try

                    Using conn As New SqlConnection(mConnectionsString)
                        conn.Open()

                        ' An id of 0 returns False after the connection is open and without
                        ' running the delete; the Using block still disposes the connection on
                        ' that Return.
                        If UserID <> 0 Then
                            Using cmd As New SqlCommand(SQLString, conn)
                                ' Deleting an id that matches no row executes without error, so
                                ' the method returns True.
                                cmd.ExecuteNonQuery()
                            End Using
                        Else : Return False
                        End If

                    End Using

                Catch ex As Exception
                    ' The error is logged only when DebugDBClass is True; otherwise the method
                    ' returns False silently.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("UsrMgmt_DeleteUser : reading data failed ", ex.ToString & " sqlString " & SQLString)
                    End If
                    Return False
                End Try

                Return True
            End If

            ' If neither branch matches, the function ends without a Return and yields the Boolean
            ' default, False.
            If SelectedDatabaseType = DatabaseType.MYSQL Then
                SQLString = "Delete from users where userid =" & UserID
                Try
                    Using myConnection As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)

                        myConnection.Open()

                        If UserID <> 0 Then
                            Using InsertCommand As New MySqlClient.MySqlCommand(SQLString, myConnection)

                                InsertCommand.ExecuteNonQuery()

                            End Using
                        Else : Return False
                        End If

                    End Using

                Catch ex As Exception

                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("UsrMgmt_DeleteUser", ex.ToString & " SQLString " & SQLString)
                    End If

                    Return False
                End Try

                Return True
            End If


        Catch ex As Exception

            ' This outer catch returns False without raising LogDBError.
            Return False
        Finally
            SQLString = Nothing
        End Try

    End Function

    ''' <summary>
    ''' True when a row of users has this userid; False for an unknown id and on any failure.
    ''' </summary>
    Public Function UsrMgmt_checkUserIDExist(ByVal UserID As Integer) As Boolean
        ' Stays False when neither database branch runs.
        Dim RetResponse As Boolean
        Dim sSQL As String = "select userid from users where userid = @userid"
        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Using conn As New SqlConnection(mConnectionsString)
                    conn.Open()
                    Using cmd As New SqlCommand(sSQL, conn)
                        cmd.Parameters.AddWithValue("@userid", UserID)
                        ' ExecuteScalar returns Nothing when the query finds no row, so any match
                        ' makes the result True.
                        RetResponse = cmd.ExecuteScalar() IsNot Nothing
                    End Using
                End Using
            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Using conn As New MySqlConnection(mConnectionsString)
                    conn.Open()
                    Using cmd As New MySqlCommand(sSQL, conn)
                        cmd.Parameters.AddWithValue("@userid", UserID)
                        RetResponse = cmd.ExecuteScalar() IsNot Nothing
                    End Using
                End Using
            End If
        Catch ex As Exception
            RaiseEvent LogDBError("UsrMgmt_checkUserIDExist ", ex.ToString)
            Return False
        End Try
        Return RetResponse

    End Function

    ''' <summary>
    ''' Returns every userroles row as role code and description. These are the integers that
    ''' UsrMgmt_AddUser and UsrMgmt_updateUser store in users.role, and the codes that
    ''' UsrMgmt_getAllReportUsers joins on.
    ''' </summary>
    Public Function UsrMgmt_getUserRoles() As DataSetData
        Dim SQLStringParam(3, 0) As String
        Dim DS As New DataSet
        Dim sqlstring As String = ""
        Dim RetDS As New DataSetData

        Try
            sqlstring = "select role, roledescription from userroles"

            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using conn As New SqlConnection(mConnectionsString)

                        conn.Open()

                        Using cmd As New SqlCommand(sqlstring, conn)
                            Using da As New SqlDataAdapter
                                da.SelectCommand = cmd
                                da.Fill(DS)

                                ' With no roles defined the table still exists, so the result has
                                ' TotalRecords 0 rather than being Nothing.
                                If DS.Tables.Count > 0 Then
                                    RetDS.Data = DS
                                    RetDS.Status = True
                                    RetDS.TotalRecords = DS.Tables(0).Rows.Count
                                Else
                                    Return Nothing
                                End If

                            End Using

                        End Using

                    End Using

                    Return RetDS

                Catch ex As Exception
                    RaiseEvent LogDBError("UsrMgmt_getUserRoles ", ex.ToString & " SQLString " & sqlstring)
                    Return Nothing
                End Try
            End If
            ' Same steps as the SQL Server branch, using the MySql types.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Try
                    Using conn As New MySqlConnection(mConnectionsString)

                        conn.Open()

                        Using cmd As New MySqlCommand(sqlstring, conn)
                            Using da As New MySqlDataAdapter
                                da.SelectCommand = cmd
                                da.Fill(DS)

                                If DS.Tables.Count > 0 Then
                                    RetDS.Data = DS
                                    RetDS.Status = True
                                    RetDS.TotalRecords = DS.Tables(0).Rows.Count
                                Else
                                    Return Nothing
                                End If

                            End Using

                        End Using

                    End Using

                    Return RetDS

                Catch ex As Exception
                    RaiseEvent LogDBError("UsrMgmt_getUserRoles ", ex.ToString & " SQLString " & sqlstring)
                    Return Nothing
                End Try

            End If
            Return Nothing
        Catch ex As Exception

            ' Errors reaching this outer catch return Nothing without raising LogDBError.
            Return Nothing
        Finally
            RetDS = Nothing
            DS = Nothing
            sqlstring = Nothing
        End Try

    End Function

#End Region

End Class
