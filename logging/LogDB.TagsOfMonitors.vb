' Reads tags from the Tags table and manages their links to monitors in the Tags_Monitors table,
' on either SQL Server or MySQL. Every public function first checks mDBDatabaseType (or
' SelectedDatabaseType for unassigning) and runs a matching branch. Each branch opens its own
' connection from mConnectionsString inside Using blocks, so no connection or command is kept
' between calls and the functions can be called in any order. Lookups build PelbeVel.TagData
' objects from rows read by column position. Link operations return a PelbeVel.ActionResult whose
' Status and StatusText report validation failures, database failures and, for the check, the
' answer. Failures are also reported through the LogDBError event, though not in every branch.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient

Partial Public Class LogDB
    Implements mdInterface.LogDbClass


    ''' <summary>
    ''' Returns the tag whose TagName matches exactly, or Nothing when no single row matches or the
    ''' query fails. Worked cases: zero matching rows give Nothing, one row gives a filled TagData,
    ''' and two rows sharing the same name also give Nothing, because the code only accepts a row
    ''' count of exactly one.
    ''' </summary>
    Public Function Tags_Get_ByTagName(ByVal TagName As String) As PelbeVel.TagData

        Dim mySQL As String
        ' The DataSet is created once, before the branch is chosen, and only one branch fills it,
        ' because the SQL Server branch always returns before the MySQL check is reached.
        Dim dataset As New DataSet

        Try
            ' Only the exact values MSSQL and MYSQL lead to a query; any other database type skips
            ' both branches.
            If mDBDatabaseType = DatabaseType.MSSQL Then


                ' The name is sent as a parameter, not concatenated into the SQL, so quotes or
                ' other characters in a tag name are matched literally.
                mySQL = "Select TagID, TagName, TagDescription from Tags where TagName = @TagName"

                Try

                    Using DBConnection As New SqlConnection(mConnectionsString)
                        DBConnection.Open()
                        Using SQLcommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(mySQL, DBConnection)
                            ' A Nothing TagName is replaced by an empty string so the parameter
                            ' always carries a string value; the lookup then matches only a tag
                            ' whose name is empty.
                            SQLcommand.Parameters.AddWithValue("@TagName", If(TagName, ""))
                            Using DBAdapter As New SqlDataAdapter

                                DBAdapter.SelectCommand = SQLcommand

                                ' Fill opens no connection of its own here; it uses the connection
                                ' already opened above, and the selected rows land in the first
                                ' table of the DataSet.
                                DBAdapter.Fill(dataset)

                                If IsNothing(dataset.Tables(0)) = False Then
                                    ' Requiring exactly one row makes an ambiguous match the same
                                    ' as no match, so callers cannot tell "not found" from
                                    ' "duplicate name" by the result alone.
                                    If dataset.Tables(0).Rows.Count = 1 Then
                                        Dim row As DataRow
                                        row = dataset.Tables(0).Rows(0)
                                        If IsNothing(row) = False Then
                                            Dim newtagdata As New PelbeVel.TagData

                                            ' Columns are read by position, so index 0, 1 and 2
                                            ' must stay in the order TagID, TagName,
                                            ' TagDescription as listed in the SELECT; reordering
                                            ' that list would put values into the wrong fields. A
                                            ' DBNull TagID becomes an empty string through
                                            ' ToString.
                                            newtagdata.TagID = row(0).ToString
                                            ' Null name and description are turned into empty
                                            ' strings, so a returned TagData never holds DBNull in
                                            ' these two fields.
                                            If IsDBNull(row(1)) = False Then
                                                newtagdata.TagName = row(1).ToString
                                            Else
                                                newtagdata.TagName = ""
                                            End If
                                            If IsDBNull(row(2)) = False Then
                                                newtagdata.TagDescription = row(2).ToString
                                            Else
                                                newtagdata.TagDescription = ""
                                            End If
                                            Return newtagdata
                                        Else
                                            Return Nothing
                                        End If
                                    Else
                                        Return Nothing
                                    End If
                                Else
                                    Return Nothing
                                End If

                            End Using

                        End Using

                    End Using

                    Return Nothing
                Catch ex As Exception
                    ' SQL Server failures are reported with ex.ToString, which includes the
                    ' exception type and stack trace, not only the message.
                    RaiseEvent LogDBError("Get_Tag_ByTagName : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    ' Clearing the local DataSet in Finally runs after the Return value has been
                    ' chosen, so it does not affect the TagData already built from the row.
                    dataset = Nothing
                End Try
            End If

            ' Same query, parameter handling and row mapping as the SQL Server branch, using the
            ' MySQL client classes.
            If mDBDatabaseType = DatabaseType.MYSQL Then

                mySQL = "Select TagID, TagName, TagDescription from Tags where TagName = @TagName"

                Try

                    Using DBConnection As New MySqlConnection(mConnectionsString)
                        DBConnection.Open()
                        Using SQLcommand As MySqlCommand = New MySqlCommand(mySQL, DBConnection)
                            SQLcommand.Parameters.AddWithValue("@TagName", If(TagName, ""))
                            Using DBAdapter As New MySqlDataAdapter

                                DBAdapter.SelectCommand = SQLcommand

                                DBAdapter.Fill(dataset)

                                If IsNothing(dataset.Tables(0)) = False Then
                                    If dataset.Tables(0).Rows.Count = 1 Then
                                        Dim row As DataRow
                                        row = dataset.Tables(0).Rows(0)
                                        If IsNothing(row) = False Then
                                            Dim newtagdata As New PelbeVel.TagData

                                            newtagdata.TagID = row(0).ToString
                                            If IsDBNull(row(1)) = False Then
                                                newtagdata.TagName = row(1).ToString
                                            Else
                                                newtagdata.TagName = ""
                                            End If
                                            If IsDBNull(row(2)) = False Then
                                                newtagdata.TagDescription = row(2).ToString
                                            Else
                                                newtagdata.TagDescription = ""
                                            End If
                                            Return newtagdata
                                        Else
                                            Return Nothing
                                        End If
                                    Else
                                        Return Nothing
                                    End If
                                Else
                                    Return Nothing
                                End If

                            End Using

                        End Using

                    End Using

                    Return Nothing

                Catch ex As Exception
                    ' As in the SQL Server branch, a MySQL failure is always reported.
                    RaiseEvent LogDBError("Get_Tag_ByTagName", ex.Message)

                    Return Nothing
                End Try
            End If


            ' Reached only when the database type is neither MSSQL nor MYSQL, giving the same
            ' Nothing a caller sees for "not found".
            Return Nothing
        Catch ex As Exception
            ' Errors that escape the inner handlers end here and return Nothing without raising
            ' LogDBError.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the tag with the given TagID, following the same rules as the lookup by name:
    ''' exactly one matching row yields a TagData, anything else yields Nothing. The ID arrives as a
    ''' string and is sent as a string parameter, so the database performs any conversion needed to
    ''' compare it with the TagID column.
    ''' </summary>
    Public Function Tags_Get_ByTagID(ByVal TagID As String) As PelbeVel.TagData

        Dim mySQL As String
        Dim dataset As New DataSet

        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then

                mySQL = "Select TagID, TagName, TagDescription from Tags where TagID = @TagID"

                Try

                    Using DBConnection As New SqlConnection(mConnectionsString)
                        DBConnection.Open()
                        Using SQLcommand As SqlCommand = New SqlCommand(mySQL, DBConnection)
                            ' A Nothing TagID is sent as an empty string rather than as a missing
                            ' value.
                            SQLcommand.Parameters.AddWithValue("@TagID", If(TagID, ""))
                            Using DBAdapter As New SqlDataAdapter

                                DBAdapter.SelectCommand = SQLcommand

                                DBAdapter.Fill(dataset)

                                If IsNothing(dataset.Tables(0)) = False Then
                                    ' With TagID as a key, more than one row is not expected, but
                                    ' if it happened the result would be Nothing, as with
                                    ' duplicate names.
                                    If dataset.Tables(0).Rows.Count = 1 Then
                                        Dim row As DataRow
                                        row = dataset.Tables(0).Rows(0)
                                        If IsNothing(row) = False Then
                                            Dim newtagdata As New PelbeVel.TagData

                                            newtagdata.TagID = row(0).ToString
                                            If IsDBNull(row(1)) = False Then
                                                newtagdata.TagName = row(1).ToString
                                            Else
                                                newtagdata.TagName = ""
                                            End If
                                            If IsDBNull(row(2)) = False Then
                                                newtagdata.TagDescription = row(2).ToString
                                            Else
                                                newtagdata.TagDescription = ""
                                            End If
                                            Return newtagdata
                                        Else
                                            Return Nothing
                                        End If
                                    Else
                                        Return Nothing
                                    End If
                                Else
                                    Return Nothing
                                End If

                            End Using

                        End Using

                    End Using

                    Return Nothing
                Catch ex As Exception
                    ' Same full-detail reporting as the other SQL Server lookups.
                    RaiseEvent LogDBError("Get_Tag_ByTagID : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    dataset = Nothing
                End Try
            End If

            ' Mirrors the SQL Server branch with the MySQL classes; only the error reporting in
            ' its Catch differs.
            If mDBDatabaseType = DatabaseType.MYSQL Then

                mySQL = "Select TagID, TagName, TagDescription from Tags where TagID = @TagID"

                Try

                    Using DBConnection As New MySqlConnection(mConnectionsString)
                        DBConnection.Open()
                        Using SQLcommand As MySqlCommand = New MySqlCommand(mySQL, DBConnection)
                            SQLcommand.Parameters.AddWithValue("@TagID", If(TagID, ""))
                            Using DBAdapter As New MySqlDataAdapter

                                DBAdapter.SelectCommand = SQLcommand

                                DBAdapter.Fill(dataset)

                                If IsNothing(dataset.Tables(0)) = False Then
                                    If dataset.Tables(0).Rows.Count = 1 Then
                                        Dim row As DataRow
                                        row = dataset.Tables(0).Rows(0)
                                        If IsNothing(row) = False Then
                                            Dim newtagdata As New PelbeVel.TagData

                                            newtagdata.TagID = row(0).ToString
                                            If IsDBNull(row(1)) = False Then
                                                newtagdata.TagName = row(1).ToString
                                            Else
                                                newtagdata.TagName = ""
                                            End If
                                            If IsDBNull(row(2)) = False Then
                                                newtagdata.TagDescription = row(2).ToString
                                            Else
                                                newtagdata.TagDescription = ""
                                            End If
                                            Return newtagdata
                                        Else
                                            Return Nothing
                                        End If
                                    Else
                                        Return Nothing
                                    End If
                                Else
                                    Return Nothing
                                End If

                            End Using

                        End Using

                    End Using

                    Return Nothing

                Catch ex As Exception
                    ' In this MySQL branch a failure is only raised as an event when DebugDBClass
                    ' is True; otherwise the caller just receives Nothing with no report.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("Get_Tag_ByTagID", ex.Message)
                    End If

                    Return Nothing
                End Try
            End If


            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns every row of the Tags table as a list of TagData, mapped the same way as the single
    ''' lookups.
    ''' </summary>
    Public Function Tags_Get_All_Tags() As List(Of PelbeVel.TagData)

        Dim mySQL As String
        Dim dataset As New DataSet
        ' The list is created before the branches so that a successful query with no rows still
        ' returns an empty list.
        Dim newlist As New List(Of PelbeVel.TagData)

        Try

            If mDBDatabaseType = DatabaseType.MSSQL Then

                ' There is no WHERE or ORDER BY, so the list holds all tags in whatever order the
                ' database returns them.
                mySQL = "Select TagID, TagName, TagDescription from Tags"

                Try

                    Using DBConnection As New SqlConnection(mConnectionsString)
                        DBConnection.Open()
                        Using SQLcommand As SqlCommand = New SqlCommand(mySQL, DBConnection)

                            Using DBAdapter As New SqlDataAdapter

                                DBAdapter.SelectCommand = SQLcommand

                                DBAdapter.Fill(dataset)

                                If IsNothing(dataset.Tables(0)) = False Then
                                    ' Each row becomes a new TagData; rows are never merged or
                                    ' skipped for duplicate names or IDs.
                                    For Each row As DataRow In dataset.Tables(0).Rows
                                        If IsNothing(row) = False Then
                                            Dim newtagdata As New PelbeVel.TagData

                                            newtagdata.TagID = row(0).ToString
                                            If IsDBNull(row(1)) = False Then
                                                newtagdata.TagName = row(1).ToString
                                            Else
                                                newtagdata.TagName = ""
                                            End If
                                            If IsDBNull(row(2)) = False Then
                                                newtagdata.TagDescription = row(2).ToString
                                            Else
                                                newtagdata.TagDescription = ""
                                            End If
                                            newlist.Add(newtagdata)
                                        End If
                                    Next
                                End If

                            End Using

                        End Using

                    End Using

                    ' A caller can tell the outcomes apart: an empty list means the table has no
                    ' rows, while Nothing means the query failed or the database type was not
                    ' recognised.
                    Return newlist
                Catch ex As Exception
                    RaiseEvent LogDBError("Get_All_Tags : reading data failed ", ex.ToString)
                    ' On failure the partly filled list is discarded and Nothing is returned, so
                    ' callers never receive a half-read list.
                    Return Nothing
                Finally
                    dataset = Nothing
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then

                mySQL = "Select TagID, TagName, TagDescription from Tags"

                Try

                    Using DBConnection As New MySqlConnection(mConnectionsString)
                        DBConnection.Open()
                        Using SQLcommand As MySqlCommand = New MySqlCommand(mySQL, DBConnection)

                            Using DBAdapter As New MySqlDataAdapter

                                DBAdapter.SelectCommand = SQLcommand

                                DBAdapter.Fill(dataset)

                                If IsNothing(dataset.Tables(0)) = False Then
                                    For Each row As DataRow In dataset.Tables(0).Rows
                                        If IsNothing(row) = False Then
                                            Dim newtagdata As New PelbeVel.TagData

                                            newtagdata.TagID = row(0).ToString
                                            If IsDBNull(row(1)) = False Then
                                                newtagdata.TagName = row(1).ToString
                                            Else
                                                newtagdata.TagName = ""
                                            End If
                                            If IsDBNull(row(2)) = False Then
                                                newtagdata.TagDescription = row(2).ToString
                                            Else
                                                newtagdata.TagDescription = ""
                                            End If
                                            newlist.Add(newtagdata)
                                        End If
                                    Next
                                End If

                            End Using

                        End Using

                    End Using

                    ' Same outcome rules as the SQL Server branch: empty list for no rows, filled
                    ' list otherwise.
                    Return newlist
                Catch ex As Exception
                    ' As in the MySQL lookup by ID, the event is raised only when DebugDBClass is
                    ' True.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("Get_All_Tags", ex.Message)
                    End If

                    Return Nothing
                End Try
            End If

            ' Reached when the database type matches neither branch; the empty list built above is
            ' not returned in that case.
            Return Nothing
        Catch ex As Exception
            ' Any exception outside the inner handlers returns Nothing without raising an event.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Links a tag to a monitor by inserting one row into Tags_Monitors. Input is validated before
    ''' any connection is opened. The result carries Status True and a success text when the insert
    ''' runs, or Status False and a reason otherwise.
    ''' </summary>
    Public Function Tags_Assign_Tag_ToMonitor(ByVal TagId As String, ByVal MonitorID As Integer) As PelbeVel.ActionResult
        Dim mySQL As String
        Dim Actionresult As New PelbeVel.ActionResult
        Try

            ' An empty or Nothing TagId is rejected up front, e.g. TagId "" returns Status False
            ' with "No TagId supplied" and touches no database.
            If String.IsNullOrEmpty(TagId) = True Then
                Actionresult.Status = False
                Actionresult.StatusText = "No TagId supplied"
                Return Actionresult
            End If

            ' Monitor IDs must be positive; 0 or any negative value is treated as missing.
            If MonitorID <= 0 Then
                Actionresult.Status = False
                Actionresult.StatusText = "No MonitorId supplied"
                Return Actionresult
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then

                ' The insert does not check for an existing link first; whether a repeated call
                ' adds a second row or fails depends on the Tags_Monitors table definition, and a
                ' failure is reported through the Catch below.
                mySQL = "INSERT INTO Tags_Monitors (TagId, MonitorID) VALUES (@TagId, @MonitorID)"

                Try
                    Using connection As New SqlConnection(mConnectionsString)
                        connection.Open()
                        Using SQLcommand As New SqlCommand()
                            SQLcommand.Connection = connection
                            SQLcommand.CommandText = mySQL
                            ' TagId is sent as a string and MonitorID as an integer, matching the
                            ' types the function receives.
                            SQLcommand.Parameters.AddWithValue("@TagId", TagId)
                            SQLcommand.Parameters.AddWithValue("@MonitorID", MonitorID)

                            ' The number of affected rows is not inspected; success means only
                            ' that the command ran without an exception.
                            SQLcommand.ExecuteNonQuery()

                        End Using

                    End Using

                    Actionresult.Status = True
                    Actionresult.StatusText = "Tags_Assign_Tag_ToMonitor Success"

                    Return Actionresult
                Catch ex As Exception
                    ' In both branches of this function a write failure is raised as an event
                    ' regardless of DebugDBClass, and the message is also copied into StatusText
                    ' for the caller.
                    RaiseEvent LogDBError("Tags_Assign_Tag_ToMonitor : Writing Data failed ", ex.Message)
                    Actionresult.Status = False
                    Actionresult.StatusText = "Tags_Assign_Tag_ToMonitor : Writing Data failed " & ex.Message.ToString
                    Return Actionresult
                End Try
            End If

            ' Same insert and result handling as the SQL Server branch, with the MySQL client
            ' classes.
            If mDBDatabaseType = DatabaseType.MYSQL Then

                mySQL = "INSERT INTO Tags_Monitors (TagId, MonitorID) VALUES (@TagId, @MonitorID)"

                Try
                    Using connection As New MySqlConnection(mConnectionsString)
                        connection.Open()
                        Using SQLcommand As New MySqlCommand()
                            SQLcommand.Connection = connection
                            SQLcommand.CommandText = mySQL
                            SQLcommand.Parameters.AddWithValue("@TagId", TagId)
                            SQLcommand.Parameters.AddWithValue("@MonitorID", MonitorID)

                            SQLcommand.ExecuteNonQuery()
                        End Using

                    End Using


                    Actionresult.Status = True
                    Actionresult.StatusText = "Tags_Assign_Tag_ToMonitor Success"

                    Return Actionresult
                Catch ex As Exception
                    RaiseEvent LogDBError("Tags_Assign_Tag_ToMonitor : Writing Data failed ", ex.Message)
                    Actionresult.Status = False
                    Actionresult.StatusText = "Tags_Assign_Tag_ToMonitor : Writing Data failed " & ex.Message.ToString
                    Return Actionresult
                End Try
            End If
        Catch ex As Exception
            ' Errors outside the branch handlers are raised as an event only when DebugDBClass is
            ' True, but they always reach the caller through StatusText.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("Tags_Assign_Tag_ToMonitor ", ex.Message)
            End If

            Actionresult.Status = False
            Actionresult.StatusText = ex.Message.ToString
            Return Actionresult
        End Try

        ' Reached only when the database type is neither MSSQL nor MYSQL, so callers can receive
        ' Nothing instead of an ActionResult and must allow for it.
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes the link between a tag and a monitor by deleting the matching rows from
    ''' Tags_Monitors, with the same input checks as assigning. All rows that match both IDs are
    ''' removed, so duplicate links disappear together.
    ''' </summary>
    Public Function Tags_UnAssign_Tag_FromMonitor(ByVal TagId As String, ByVal MonitorID As Integer) As PelbeVel.ActionResult
        Dim mySQL As String
        Dim Actionresult As New PelbeVel.ActionResult

        Try

            If String.IsNullOrEmpty(TagId) = True Then
                Actionresult.Status = False
                Actionresult.StatusText = "No TagId supplied"
                Return Actionresult
            End If

            If MonitorID <= 0 Then
                Actionresult.Status = False
                Actionresult.StatusText = "No MonitorId supplied"
                Return Actionresult
            End If


            ' This function chooses its branch from SelectedDatabaseType, while the other
            ' functions in this file use mDBDatabaseType; a change to how the database type is
            ' stored must keep both in step.
            If SelectedDatabaseType = DatabaseType.MSSQL Then

                ' The WHERE clause needs both IDs to match, so other monitors linked to the same
                ' tag are left in place.
                mySQL = "Delete from Tags_Monitors where TagId = @TagId and Monitorid = @MonitorID"

                Try


                    Using DBConnection As New SqlConnection(mConnectionsString)
                        DBConnection.Open()
                        Using SQLcommand As SqlCommand = New SqlCommand(mySQL, DBConnection)
                            SQLcommand.Parameters.AddWithValue("@TagId", TagId)
                            SQLcommand.Parameters.AddWithValue("@MonitorID", MonitorID)

                            ' The affected row count is ignored, so removing a link that does not
                            ' exist still reports success.
                            SQLcommand.ExecuteNonQuery()

                        End Using


                    End Using

                    Actionresult.Status = True
                    ' Success is reported as StatusText "TRUE" rather than a descriptive message,
                    ' unlike the assign function.
                    Actionresult.StatusText = "TRUE"
                    Return Actionresult
                Catch ex As Exception
                    RaiseEvent LogDBError("Tags_UnAssign_Tag_FromMonitor : Delete data failed ", ex.Message)
                    Actionresult.Status = False
                    ' The function name and the exception message are joined with no separator,
                    ' e.g. a message "Timeout" gives "Tags_UnAssign_Tag_FromMonitorTimeout".
                    Actionresult.StatusText = "Tags_UnAssign_Tag_FromMonitor" & ex.Message
                    Return Actionresult
                End Try
            End If

            If SelectedDatabaseType = DatabaseType.MYSQL Then

                ' Same delete as the SQL Server branch, run with the MySQL client classes.
                mySQL = "Delete from Tags_Monitors where TagId = @TagId and Monitorid = @MonitorID"

                Try


                    Using DBConnection As New MySqlConnection(mConnectionsString)
                        DBConnection.Open()
                        Using SQLcommand As MySqlCommand = New MySqlCommand(mySQL, DBConnection)
                            SQLcommand.Parameters.AddWithValue("@TagId", TagId)
                            SQLcommand.Parameters.AddWithValue("@MonitorID", MonitorID)

                            SQLcommand.ExecuteNonQuery()

                        End Using


                    End Using

                    Actionresult.Status = True
                    Actionresult.StatusText = "TRUE"
                    Return Actionresult
                Catch ex As Exception
                    ' As in the other MySQL branches, the event is raised only in debug mode,
                    ' though StatusText always carries the message.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("Tags_UnAssign_Tag_FromMonitor", ex.Message)
                    End If

                    Actionresult.Status = False
                    Actionresult.StatusText = "Tags_UnAssign_Tag_FromMonitor" & ex.Message
                    Return Actionresult
                End Try
            End If
        Catch ex As Exception
            ' Errors outside the branch handlers are never raised as an event here; they are only
            ' reported through StatusText.
            Actionresult.Status = False
            Actionresult.StatusText = "Error in Tags_UnAssign_Tag_FromMonitor " & ex.Message
            Return Actionresult
        End Try

        ' Reached when SelectedDatabaseType is neither MSSQL nor MYSQL, returning Nothing instead
        ' of an ActionResult.
        Return Nothing
    End Function

    ''' <summary>
    ''' Reports whether a tag is linked to a monitor. Status tells whether the check could be made;
    ''' the answer itself is in StatusText as "TRUE" or "FALSE". Worked cases: TagId "7" and
    ''' MonitorID 3 with one link give Status True and "TRUE"; no link gives Status True and
    ''' "FALSE"; TagId "" gives Status False and "No TagId Supplied". Callers must read StatusText
    ''' and not treat Status as the answer.
    ''' </summary>
    Public Function Tags_CheckIf_TagIsAssigned_ToMonitor(ByVal TagId As String, ByVal MonitorID As Integer) As PelbeVel.ActionResult

        Dim Actionresult As New PelbeVel.ActionResult
        Dim mySQL As String
        Dim dataset As New DataSet

        Try

            If String.IsNullOrEmpty(TagId) = True Then
                Actionresult.Status = False
                Actionresult.StatusText = "No TagId Supplied"
                Return Actionresult
            End If

            If MonitorID <= 0 Then
                Actionresult.Status = False
                Actionresult.StatusText = "No MonitorId Supplied"
                Return Actionresult
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then


                ' Only the existence of rows matters; the selected TagID values themselves are
                ' never read.
                mySQL = "Select TagID from Tags_Monitors where TagId = @TagId and monitorid = @MonitorID"

                Try

                    Using DBConnection As New SqlConnection(mConnectionsString)
                        DBConnection.Open()
                        Using SQLcommand As SqlCommand = New SqlCommand(mySQL, DBConnection)
                            SQLcommand.Parameters.AddWithValue("@TagId", TagId)
                            SQLcommand.Parameters.AddWithValue("@MonitorID", MonitorID)

                            Using DBAdapter As New SqlDataAdapter
                                DBAdapter.SelectCommand = SQLcommand
                                DBAdapter.Fill(dataset)

                                ' The DataSet was created at the start of the function and is
                                ' cleared only in Finally, so this check always passes at this
                                ' point.
                                If IsNothing(dataset) = False Then
                                    ' One or more matching rows give "TRUE", including duplicate
                                    ' links. Zero rows give "FALSE".
                                    If dataset.Tables(0).Rows.Count >= 1 Then

                                        Actionresult.Status = True
                                        Actionresult.StatusText = "TRUE"
                                        Return Actionresult

                                    Else
                                        ' A missing link is still a successful check, hence Status
                                        ' True with "FALSE" as the answer.
                                        Actionresult.Status = True
                                        Actionresult.StatusText = "FALSE"
                                        Return Actionresult
                                    End If
                                Else
                                    Actionresult.Status = True
                                    Actionresult.StatusText = "FALSE"
                                    Return Actionresult
                                End If
                            End Using


                        End Using

                    End Using

                Catch ex As Exception
                    ' A failed check returns Status False with the bare exception message, which a
                    ' caller must not confuse with a "FALSE" answer.
                    RaiseEvent LogDBError("Tags_CheckIf_TagIsAssigned_ToMonitor : reading data failed ", ex.ToString)
                    Actionresult.Status = False
                    Actionresult.StatusText = ex.Message.ToString
                    Return Actionresult

                Finally
                    ' Clearing the DataSet in Finally runs after the result has been chosen and
                    ' does not change it.
                    dataset = Nothing
                End Try
            End If

            ' Same query and answer encoding as the SQL Server branch, with the MySQL client
            ' classes.
            If mDBDatabaseType = DatabaseType.MYSQL Then

                mySQL = "Select TagID from Tags_Monitors where TagId = @TagId and monitorid = @MonitorID"

                Try

                    Using DBConnection As New MySqlConnection(mConnectionsString)
                        DBConnection.Open()
                        Using SQLcommand As MySqlCommand = New MySqlCommand(mySQL, DBConnection)
                            SQLcommand.Parameters.AddWithValue("@TagId", TagId)
                            SQLcommand.Parameters.AddWithValue("@MonitorID", MonitorID)
                            Using DBAdapter As New MySqlDataAdapter
                                DBAdapter.SelectCommand = SQLcommand
                                DBAdapter.Fill(dataset)

                                If IsNothing(dataset) = False Then
                                    If dataset.Tables(0).Rows.Count >= 1 Then

                                        Actionresult.Status = True
                                        Actionresult.StatusText = "TRUE"
                                        Return Actionresult

                                    Else
                                        Actionresult.Status = True
                                        Actionresult.StatusText = "FALSE"
                                        Return Actionresult
                                    End If
                                Else
                                    Actionresult.Status = True
                                    Actionresult.StatusText = "FALSE"
                                    Return Actionresult
                                End If
                            End Using


                        End Using

                    End Using

                Catch ex As Exception
                    ' The event is raised only when DebugDBClass is True, but the caller still
                    ' receives Status False with the message.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("Tags_CheckIf_TagIsAssigned_ToMonitor", ex.Message)
                    End If
                    Actionresult.Status = False
                    Actionresult.StatusText = ex.Message.ToString
                    Return Actionresult
                Finally
                    ' As in the SQL Server branch, this runs after the ActionResult has been
                    ' returned and only releases the local reference.
                    dataset = Nothing
                End Try
            End If

            ' Returned when the database type is neither MSSQL nor MYSQL, so the result can be
            ' Nothing rather than an ActionResult.
            Return Nothing
        Catch ex As Exception
            ' Errors raised outside the branch handlers are reported only through StatusText, with
            ' no LogDBError event.
            Actionresult.Status = False
            Actionresult.StatusText = "Failed in Tags_CheckIf_TagIsAssigned_ToMonitor " & ex.Message.ToString
            Return Actionresult
        End Try
    End Function

End Class
