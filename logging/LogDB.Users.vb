' Reads tag and user records from either a SQL Server or a MySQL database, picking the provider
' from mDBDatabaseType and connecting with mConnectionsString. Each public method runs one SELECT
' through a data adapter into a DataSet, then returns either a list of objects built from the rows
' or a PelbeVel.DataSetData wrapper around the raw DataSet. Errors are reported through the
' LogDBError event and the method returns Nothing, so callers must handle a Nothing result. Both
' provider branches in each method run the same query, except where the SQL dialects differ.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports PelbeVel.DB

Partial Public Class LogDB
    Implements mdInterface.LogDbClass

    'Start Partial class for Database functions

#Region "Tags Methods"

    ''' <summary>
    ''' Returns the tags linked to one device through the Tags_DeviceID link table, with each row
    ''' turned into a PelbeVel.TagData.
    ''' </summary>
    Public Function Tags_Get_All_Tags_Assigned_ToDeviceID(DeviceID As String) As List(Of PelbeVel.TagData)
        ' A null or empty DeviceID gives an empty list without touching the database, while a
        ' failure gives Nothing, so callers can tell "no device" apart from "query failed".
        If String.IsNullOrEmpty(DeviceID) Then
            Return New List(Of PelbeVel.TagData)
        End If
        Dim mySQL As String
        Dim mydataset As New DataSet
        Dim ListOfTagDatas As New List(Of PelbeVel.TagData)
        Try
            ' Only one of the two provider blocks runs; each ends in a Return, so a matched type
            ' never reaches the final Return Nothing.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The inner join keeps only tags that have a link row for this device, and a tag
                ' linked twice to the same device would appear twice in the list.
                mySQL = "select tags.tagid, tags.tagname, tags.tagdescription from tags inner join " & _
                                     "Tags_DeviceID on tags.TagID = tags_deviceid.TagID where Tags_DeviceID.DeviceID = @DeviceID"


                Try
                    Using conn As SqlConnection = New SqlConnection(mConnectionsString)
                        conn.Open()
                        Using mycmd As SqlCommand = New SqlCommand(mySQL, conn)
                            ' The device ID is sent as a bound parameter rather than pasted into
                            ' the SQL text.
                            mycmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                            Using mydataAdapter As SqlDataAdapter = New SqlDataAdapter
                                mydataAdapter.SelectCommand = mycmd
                                ' Fill runs the SELECT and adds its result as the first table of
                                ' mydataset, which the loop below reads by index 0.
                                mydataAdapter.Fill(mydataset)
                                If IsNothing((mydataset.Tables(0))) = False Then
                                    For Each DataRowinMyDataset As DataRow In mydataset.Tables(0).Rows
                                        If IsNothing(DataRowinMyDataset) = False Then
                                            Dim mytagdata As New PelbeVel.TagData
                                            ' Column 0 is tagid, stored as text whatever its
                                            ' database type.
                                            mytagdata.TagID = DataRowinMyDataset.Item(0).ToString

                                            ' Columns 1 and 2 may be NULL; those become empty
                                            ' strings, so TagName and TagDescription are never
                                            ' DBNull in the result.
                                            If IsDBNull(DataRowinMyDataset.Item(1)) = False Then
                                                mytagdata.TagName = DataRowinMyDataset.Item(1).ToString
                                            Else
                                                mytagdata.TagName = ""
                                            End If

                                            If IsDBNull(DataRowinMyDataset.Item(2)) = False Then
                                                mytagdata.TagDescription = DataRowinMyDataset.Item(2).ToString
                                            Else
                                                mytagdata.TagDescription = ""
                                            End If

                                            ListOfTagDatas.Add(mytagdata)
                                        End If
                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                    ' The list is returned after all Using blocks have closed the connection and
                    ' disposed the command and adapter.
                    Return ListOfTagDatas
                Catch ex As Exception
                    ' The SQL Server branch always raises the error event, with the full exception
                    ' text including the stack trace.
                    RaiseEvent LogDBError("Get_All_Tags : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    ' Clearing the local here does not affect the already built ListOfTagDatas
                    ' that was returned.
                    mydataset = Nothing
                End Try
            End If
            ' Same query and row mapping as the SQL Server block, using the MySql.Data provider
            ' classes.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                mySQL = "select tags.tagid, tags.tagname, tags.tagdescription from tags inner join " & _
                                     "Tags_DeviceID on tags.TagID = tags_deviceid.TagID where Tags_DeviceID.DeviceID = @DeviceID"

                Try
                    Using conn As MySqlConnection = New MySqlConnection(mConnectionsString)
                        conn.Open()
                        Using mycmd As MySqlCommand = New MySqlCommand(mySQL, conn)
                            mycmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                            Using mydataAdapter As MySqlDataAdapter = New MySqlDataAdapter
                                mydataAdapter.SelectCommand = mycmd
                                mydataAdapter.Fill(mydataset)
                                If IsNothing((mydataset.Tables(0))) = False Then
                                    For Each DataRowinMyDataset As DataRow In mydataset.Tables(0).Rows
                                        If IsNothing(DataRowinMyDataset) = False Then
                                            Dim mytagdata As New PelbeVel.TagData
                                            mytagdata.TagID = DataRowinMyDataset.Item(0).ToString
                                            If IsDBNull(DataRowinMyDataset.Item(1)) = False Then
                                                mytagdata.TagName = DataRowinMyDataset.Item(1).ToString
                                            Else
                                                mytagdata.TagName = ""
                                            End If

                                            If IsDBNull(DataRowinMyDataset.Item(2)) = False Then
                                                mytagdata.TagDescription = DataRowinMyDataset.Item(2).ToString
                                            Else
                                                mytagdata.TagDescription = ""
                                            End If

                                            ListOfTagDatas.Add(mytagdata)
                                        End If
                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                    Return ListOfTagDatas
                Catch ex As Exception
                    ' In the MySQL branch the error is only reported when DebugDBClass is set, and
                    ' only the exception message is passed, not the stack trace.
                    If DebugDBClass Then RaiseEvent LogDBError("Get_All_Tags", ex.Message)
                    Return Nothing
                End Try
            End If
        Catch ex As Exception
            ' Any error outside the inner blocks is swallowed without raising LogDBError.
            Return Nothing
        End Try
        ' Reached when mDBDatabaseType is neither MSSQL nor MYSQL.
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds tags whose name contains the given text anywhere, sorted by name ascending.
    ''' </summary>
    Public Function Tags_Get_Tags_ByTagNameLike(TagName As String) As List(Of PelbeVel.TagData)
        ' Null or empty input returns an empty list instead of matching every tag.
        If String.IsNullOrEmpty(TagName) Then
            Return New List(Of PelbeVel.TagData)
        End If
        Dim mySQL As String
        Dim mydataset As New DataSet
        Dim ListOfTagDatas As New List(Of PelbeVel.TagData)
        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The column list matches the device query, so the row mapping below reads the
                ' same indexes 0 to 2.
                mySQL = "select tags.tagid, tags.tagname, tags.tagdescription from tags where Tags.TagName like @TagName order by tags.tagname asc"
                Try
                    Using conn As SqlConnection = New SqlConnection(mConnectionsString)
                        conn.Open()
                        Using mycmd As SqlCommand = New SqlCommand(mySQL, conn)
                            ' The text is wrapped in % on both sides, so "pump" becomes "%pump%"
                            ' and matches "Main pump 2"; any % or _ inside TagName also acts as a
                            ' LIKE wildcard.
                            mycmd.Parameters.AddWithValue("@TagName", "%" & TagName & "%")
                            Using mydataAdapter As SqlDataAdapter = New SqlDataAdapter
                                mydataAdapter.SelectCommand = mycmd
                                mydataAdapter.Fill(mydataset)
                                If IsNothing((mydataset.Tables(0))) = False Then
                                    For Each DataRowinMyDataset As DataRow In mydataset.Tables(0).Rows
                                        If IsNothing(DataRowinMyDataset) = False Then
                                            Dim mytagdata As New PelbeVel.TagData
                                            mytagdata.TagID = DataRowinMyDataset.Item(0).ToString
                                            If IsDBNull(DataRowinMyDataset.Item(1)) = False Then
                                                mytagdata.TagName = DataRowinMyDataset.Item(1).ToString
                                            Else
                                                mytagdata.TagName = ""
                                            End If

                                            If IsDBNull(DataRowinMyDataset.Item(2)) = False Then
                                                mytagdata.TagDescription = DataRowinMyDataset.Item(2).ToString
                                            Else
                                                mytagdata.TagDescription = ""
                                            End If

                                            ListOfTagDatas.Add(mytagdata)
                                        End If
                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                    Return ListOfTagDatas
                Catch ex As Exception
                    ' As in the device query, SQL Server errors are always reported with full
                    ' exception text.
                    RaiseEvent LogDBError("Tags_Get_Tags_ByTagNameLike : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    mydataset = Nothing
                End Try
            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then
                mySQL = "select tags.tagid, tags.tagname, tags.tagdescription from tags where Tags.TagName like @TagName order by tags.tagname asc"
                Try
                    Using conn As MySqlConnection = New MySqlConnection(mConnectionsString)
                        conn.Open()
                        Using mycmd As MySqlCommand = New MySqlCommand(mySQL, conn)
                            ' Same wildcard wrapping as the SQL Server branch, so both providers
                            ' match the same names.
                            mycmd.Parameters.AddWithValue("@TagName", "%" & TagName & "%")
                            Using mydataAdapter As MySqlDataAdapter = New MySqlDataAdapter
                                mydataAdapter.SelectCommand = mycmd
                                mydataAdapter.Fill(mydataset)
                                If IsNothing((mydataset.Tables(0))) = False Then
                                    For Each DataRowinMyDataset As DataRow In mydataset.Tables(0).Rows
                                        If IsNothing(DataRowinMyDataset) = False Then
                                            Dim mytagdata As New PelbeVel.TagData
                                            mytagdata.TagID = DataRowinMyDataset.Item(0).ToString
                                            If IsDBNull(DataRowinMyDataset.Item(1)) = False Then
                                                mytagdata.TagName = DataRowinMyDataset.Item(1).ToString
                                            Else
                                                mytagdata.TagName = ""
                                            End If

                                            If IsDBNull(DataRowinMyDataset.Item(2)) = False Then
                                                mytagdata.TagDescription = DataRowinMyDataset.Item(2).ToString
                                            Else
                                                mytagdata.TagDescription = ""
                                            End If

                                            ListOfTagDatas.Add(mytagdata)
                                        End If
                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                    Return ListOfTagDatas
                Catch ex As Exception
                    ' Reported only when DebugDBClass is set.
                    If DebugDBClass Then RaiseEvent LogDBError("Tags_Get_Tags_ByTagNameLike", ex.Message)
                    Return Nothing
                End Try
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

#End Region
#Region "User Management"
    ''' <summary>
    ''' Returns all users as a display-ready DataSet, with role descriptions and readable column
    ''' headers, wrapped in DataSetData.
    ''' </summary>
    Public Function UsrMgmt_getAllUsers() As PelbeVel.DataSetData
        Dim MyArray As String(,) = New String(3, 0) {}
        Dim mySQL As String
        Dim mydataset As New DataSet
        Dim MyDataSet2 As New PelbeVel.DataSetData
        Try
            ' The left outer join keeps users whose role has no row in userroles, and their User
            ' Role column is NULL; the quoted aliases become the DataTable column names that a
            ' grid would show.
            mySQL = "select users.userid, users.username as 'Username' , users.firstname as 'First Name', users.lastname as 'Last Name', userroles.roledescription as 'User Role', users.email as 'E-mail', users.mobilenr as 'Mobile Nr.' from users " & _
            "left outer join userroles on users.role = userroles.role"
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using conn As SqlConnection = New SqlConnection(mConnectionsString)
                        conn.Open()
                        Using mycmd As SqlCommand = New SqlCommand(mySQL, conn)
                            Using mydataAdapter As SqlDataAdapter = New SqlDataAdapter
                                mydataAdapter.SelectCommand = mycmd
                                mydataAdapter.Fill(mydataset)
                                ' If no table was produced the method returns Nothing rather than
                                ' a DataSetData with Status left unset.
                                If mydataset.Tables.Count > 0 Then
                                    MyDataSet2.Data = mydataset
                                    MyDataSet2.Status = True
                                    ' TotalRecords is the row count of the first table, e.g. 5
                                    ' users give 5.
                                    MyDataSet2.TotalRecords = mydataset.Tables(0).Rows.Count
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                    Return MyDataSet2
                Catch ex As Exception
                    ' The SQL Server branch reports the message and returns Nothing.
                    RaiseEvent LogDBError("UsrMgmt_getAllUsers ", ex.Message)
                    Return Nothing
                End Try
            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Try
                    Using conn As MySqlConnection = New MySqlConnection(mConnectionsString)
                        conn.Open()
                        Using mycmd As MySqlCommand = New MySqlCommand(mySQL, conn)
                            Using mydataAdapter As MySqlDataAdapter = New MySqlDataAdapter
                                mydataAdapter.SelectCommand = mycmd
                                mydataAdapter.Fill(mydataset)
                                If mydataset.Tables.Count > 0 Then
                                    MyDataSet2.Data = mydataset
                                    MyDataSet2.Status = True
                                    MyDataSet2.TotalRecords = mydataset.Tables(0).Rows.Count
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                    Return MyDataSet2
                Catch ex As Exception
                    ' This catch has no Return, so after a MySQL error control falls through to
                    ' the Return Nothing below.
                    RaiseEvent LogDBError("UsrMgmt_getAllUsers ", ex.Message)
                End Try
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            ' Return has already taken the reference to MyDataSet2 before Finally runs, so
            ' clearing these locals does not empty what the caller gets.
            MyDataSet2 = Nothing
            mydataset = Nothing
            mySQL = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns all users as PelbeVel.UserSettings objects instead of a DataSet, using
    ''' UsersFromDataSet for both providers.
    ''' </summary>
    Public Function UsrMgmt_getAllUsersList() As List(Of PelbeVel.UserSettings)
        Dim MyArray As String(,) = New String(3, 0) {}
        Dim mySQL As String
        Dim mydataset As New DataSet
        Dim userList As New List(Of PelbeVel.UserSettings)
        Try
            ' The role is selected as the raw column rather than the description, because
            ' UsersFromDataSet converts item 4 with CInt; item 7 is ChangePassword.
            mySQL = "select users.userid, users.username as 'Username' , users.firstname as 'First Name', users.lastname as 'Last Name', role as 'User Role', users.email as 'E-mail', users.mobilenr as 'Mobile Nr.', ChangePassword from users"

            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using conn As SqlConnection = New SqlConnection(mConnectionsString)
                        conn.Open()
                        Using mycmd As SqlCommand = New SqlCommand(mySQL, conn)
                            Using mydataAdapter As SqlDataAdapter = New SqlDataAdapter
                                mydataAdapter.SelectCommand = mycmd
                                mydataAdapter.Fill(mydataset)
                                If mydataset.Tables.Count > 0 Then
                                    ' The return value is built inside the Using blocks, and the
                                    ' connection is still closed as the Using blocks unwind.
                                    Return UsersFromDataSet(mydataset)
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' The message names UsrMgmt_getAllUsers, so log entries from this method and
                    ' that one look alike.
                    RaiseEvent LogDBError("UsrMgmt_getAllUsers ", ex.Message)
                    Return Nothing
                End Try
            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Try
                    Using conn As MySqlConnection = New MySqlConnection(mConnectionsString)
                        conn.Open()
                        Using mycmd As MySqlCommand = New MySqlCommand(mySQL, conn)
                            Using mydataAdapter As MySqlDataAdapter = New MySqlDataAdapter
                                mydataAdapter.SelectCommand = mycmd
                                mydataAdapter.Fill(mydataset)
                                If mydataset.Tables.Count > 0 Then
                                    Return UsersFromDataSet(mydataset)
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' No Return here, so a MySQL error ends at the Return Nothing below.
                    RaiseEvent LogDBError("UsrMgmt_getAllUsers ", ex.Message)
                End Try
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            mydataset = Nothing
            userList = Nothing
            mySQL = Nothing
        End Try
    End Function

    ''' <summary>
    ''' One UserSettings per row of UsrMgmt_getAllUsersList's SELECT (item indexes 0 to 7), for both
    ''' database types.
    ''' </summary>
    Private Function UsersFromDataSet(ByVal mydataset As DataSet) As List(Of PelbeVel.UserSettings)
        Dim userList As New List(Of PelbeVel.UserSettings)
        For Each DataRow As DataRow In mydataset.Tables(0).Rows
            Dim myUserpref As New PelbeVel.UserSettings
            With myUserpref
                ' userid is converted with CInt, so each row must hold a numeric userid.
                .UserID = CInt(DataRow.Item(0))
                ' A DBNull item gives "" from ToString, so IsNullOrEmpty turns both NULL and empty
                ' text into "" for each string field.
                If String.IsNullOrEmpty(DataRow.Item(1).ToString) = False Then
                    .Username = DataRow.Item(1).ToString
                Else
                    .Username = ""
                End If
                If String.IsNullOrEmpty(DataRow.Item(2).ToString) = False Then
                    .Firstname = DataRow.Item(2).ToString
                Else
                    .Firstname = ""
                End If
                If String.IsNullOrEmpty(DataRow.Item(3).ToString) = False Then
                    .Lastname = DataRow.Item(3).ToString
                Else
                    .Lastname = ""
                End If
                ' Role is only assigned when the column is not NULL; otherwise the property keeps
                ' whatever value a new UserSettings holds.
                If IsDBNull(DataRow.Item(4)) = False Then .Role = CInt(DataRow.Item(4))

                If String.IsNullOrEmpty(DataRow.Item(5).ToString) = False Then
                    .Email = DataRow.Item(5).ToString
                Else
                    .Email = ""
                End If
                If String.IsNullOrEmpty(DataRow.Item(6).ToString) = False Then
                    .MobileNr = DataRow.Item(6).ToString
                Else
                    .MobileNr = ""
                End If
                ' Only the value 1 sets ChangePassword; 0, 2 or NULL all give False.
                If IsDBNull(DataRow.Item(7)) = False Then
                    If CInt(DataRow.Item(7)) = 1 Then
                        .ChangePassword = True
                    Else
                        .ChangePassword = False
                    End If
                Else
                    .ChangePassword = False
                End If
            End With
            ' Rows are added in the order the SELECT returned them, since the query has no ORDER
            ' BY.
            userList.Add(myUserpref)
        Next
        Return userList
    End Function

    ''' <summary>
    ''' Returns a contact-style user DataSet with first and last name joined into one column,
    ''' wrapped in DataSetData.
    ''' </summary>
    Public Function UsrMgmt_getAllUsersEmail() As PelbeVel.DataSetData
        Dim MyArray As String(,) = New String(3, 0) {}
        Dim mySQL As String
        Dim mydataset As New DataSet
        Dim MyDataSet2 As New PelbeVel.DataSetData
        Try
            ' This SQL Server text joins names with +; the MySQL branch replaces the query because
            ' + there is numeric addition, not text joining.
            mySQL = "select users.username as 'Username', users.firstname + ' ' + users.lastname as 'User name', userroles.roledescription as 'User Role', users.email as 'E-mail', users.mobilenr as 'Mobile Nr.' from users " & _
            "left outer join userroles on users.role = userroles.role"
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using conn As SqlConnection = New SqlConnection(mConnectionsString)
                        conn.Open()
                        Using mycmd As SqlCommand = New SqlCommand(mySQL, conn)
                            Using mydataAdapter As SqlDataAdapter = New SqlDataAdapter
                                mydataAdapter.SelectCommand = mycmd
                                mydataAdapter.Fill(mydataset)
                                If mydataset.Tables.Count > 0 Then
                                    MyDataSet2.Data = mydataset
                                    MyDataSet2.Status = True
                                    MyDataSet2.TotalRecords = mydataset.Tables(0).Rows.Count
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                    Return MyDataSet2
                Catch ex As Exception
                    ' No Return in this catch, so after an SQL Server error control passes the
                    ' MYSQL check (false) and reaches Return Nothing.
                    RaiseEvent LogDBError("UsrMgmt_getAllUsersEmail ", ex.Message)
                End Try
            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' concat builds "First Last" in MySQL, e.g. "Ann" and "Lee" give "Ann Lee".
                mySQL = "select users.username as 'Username', concat(users.firstname, ' ', users.lastname) as 'User name', userroles.roledescription as 'User Role', users.email as 'E-mail', users.mobilenr as 'Mobile Nr.' from users " & _
                "left outer join userroles on users.role = userroles.role"
                Try
                    ' These objects are not in Using blocks; Fill opens the closed connection
                    ' itself and closes it again when done.
                    Dim conn As MySqlConnection = New MySqlConnection(mConnectionsString)
                    Dim mycmd As MySqlCommand = New MySqlCommand(mySQL, conn)
                    Dim mydataAdapter As MySqlDataAdapter = New MySqlDataAdapter
                    mydataAdapter.SelectCommand = mycmd
                    mydataAdapter.Fill(mydataset)
                    If mydataset.Tables.Count > 0 Then
                        MyDataSet2.Data = mydataset
                        MyDataSet2.Status = True
                        MyDataSet2.TotalRecords = mydataset.Tables(0).Rows.Count
                        ' Close is only reached when a table was produced.
                        conn.Close()
                        Return MyDataSet2
                    End If
                Catch ex As Exception
                    RaiseEvent LogDBError("UsrMgmt_getAllUsersEmail ", ex.Message)
                End Try
            End If

            ' Reached on an unknown database type, a swallowed error, or a MySQL fill that
            ' produced no table.
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            MyDataSet2 = Nothing
            mydataset = Nothing
            mySQL = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns one user's row, including the password column, wrapped in DataSetData.
    ''' </summary>
    Public Function UsrMgmt_getUser(UserID As Integer) As PelbeVel.DataSetData
        Dim MyArray As String(,) = New String(3, 0) {}
        Dim mySQL As String
        Dim mydataset As New DataSet
        Dim MyDataSet2 As New PelbeVel.DataSetData
        Try
            ' UserID is an Integer, so it is appended as digits; for 42 the query ends with "where
            ' userid = 42".
            mySQL = "select userid, username , firstname, lastname,role, email, password, mobilenr, changepassword from users where userid = " & UserID
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using conn As SqlConnection = New SqlConnection(mConnectionsString)
                        conn.Open()
                        Using mycmd As SqlCommand = New SqlCommand(mySQL, conn)
                            Using mydataAdapter As SqlDataAdapter = New SqlDataAdapter
                                mydataAdapter.SelectCommand = mycmd
                                mydataAdapter.Fill(mydataset)
                                ' A missing user still yields a table with zero rows, so Status is
                                ' True and TotalRecords is 0 rather than Nothing.
                                If mydataset.Tables.Count > 0 Then
                                    MyDataSet2.Data = mydataset
                                    MyDataSet2.Status = True
                                    MyDataSet2.TotalRecords = mydataset.Tables(0).Rows.Count
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                    Return MyDataSet2
                Catch ex As Exception
                    RaiseEvent LogDBError("UsrMgmt_getUser ", ex.Message)
                    Return Nothing
                Finally
                    mydataset = Nothing
                    ' This inner Finally runs after Return has taken the reference, so the caller
                    ' still gets the filled DataSetData.
                    MyDataSet2 = Nothing
                End Try
            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Try
                    Using conn As MySqlConnection = New MySqlConnection(mConnectionsString)
                        conn.Open()
                        Using mycmd As MySqlCommand = New MySqlCommand(mySQL, conn)
                            Using mydataAdapter As MySqlDataAdapter = New MySqlDataAdapter
                                mydataAdapter.SelectCommand = mycmd
                                mydataAdapter.Fill(mydataset)
                                If mydataset.Tables.Count > 0 Then
                                    MyDataSet2.Data = mydataset
                                    MyDataSet2.Status = True
                                    MyDataSet2.TotalRecords = mydataset.Tables(0).Rows.Count
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                    Return MyDataSet2
                Catch ex As Exception
                    ' Unlike the SQL Server branch, this logs the full exception text with stack
                    ' trace.
                    RaiseEvent LogDBError("UsrMgmt_getUser ", ex.ToString)
                    Return Nothing
                End Try
            End If

            ' Reached only when mDBDatabaseType matches neither provider.
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            mydataset = Nothing
            MyDataSet2 = Nothing
            mySQL = Nothing
        End Try
    End Function
#End Region

#Region "Data Export"


#End Region

End Class
'End Partial class for Database functions
