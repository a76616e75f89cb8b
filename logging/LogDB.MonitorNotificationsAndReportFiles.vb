' Stores and queries three kinds of rows in the logging database: network agent identity checks,
' NotificationList rows that tie a notification ID to a list ID, and report file and report
' collection header rows. Every method opens its own connection from mConnectionsString and picks
' the SQL Server or MySQL client from a database type setting. It then runs the same parameterised
' SQL through that client. No connection or transaction is shared between calls, so each statement
' stands alone, and a caller pairing an insert with a delete must cope with one succeeding and the
' other failing. Errors are caught here and reported only through the LogDBError event. Callers
' see a failure as a False or empty result, or not at all for CreateReportFileRecord.
Imports VELRALIX.Common.Logging

Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports VELRALIX.Common
Imports System.Xml.XPath
Imports VELRALIX.Common.Utilities
Imports VELRALIX.Common.Utilities.XML
Imports VELRALIX.Common.Utilities.FileIO
Imports pelbeVel.OSUtilities

Partial Public Class LogDB
    Implements mdInterface.LogDbClass

    ''' <summary>
    ''' Returns True only when one networkagent row matches both the ID and the unique ID, so a
    ''' known agent ID arriving with a different unique ID reads as absent. An empty or Nothing
    ''' argument, an unrecognised database type, or any exception gives False.
    ''' </summary>
    Public Function ExistNetworkAgent(ByVal NetworkAgentID As String, ByVal UniqeID As String) As Boolean


        'Used to check if a network agent exists, and to spot if the user is trying to reconnect after a crash inside the network agent

        Try


            ' Both values must be non-empty; otherwise no query runs and the function ends without
            ' a Return, which yields the Boolean default False.
            If Not String.IsNullOrEmpty(NetworkAgentID) And Not String.IsNullOrEmpty(UniqeID) Then

                Dim sqlString As String = ""

                ' SQL Server path; the MySQL path below is a separate If on the same field, so
                ' only the branch matching mDBDatabaseType runs.
                If mDBDatabaseType = DatabaseType.MSSQL Then
                    sqlString = "select id, uniqeid from networkagent where id = @id and uniqeid = @uniqeid"

                    Try
                        Using MyConnection As New SqlConnection(mConnectionsString)
                            Dim SQLData As New DataSet
                            MyConnection.Open()
                            Using SelectDataSetCMD = New SqlDataAdapter
                                SelectDataSetCMD.SelectCommand = New SqlCommand(sqlString, MyConnection)
                                SelectDataSetCMD.SelectCommand.Parameters.AddWithValue("@id", NetworkAgentID)
                                SelectDataSetCMD.SelectCommand.Parameters.AddWithValue("@uniqeid", UniqeID)
                                ' The select command is run here and again by Fill below; only the
                                ' rows Fill loads into SQLData decide the result.
                                SelectDataSetCMD.SelectCommand.ExecuteNonQuery()
                                SelectDataSetCMD.Fill(SQLData)
                                If Not IsNothing(SQLData) Then
                                    If SQLData.Tables.Count > 0 Then
                                        ' Any matching row counts, so two rows stored for the same
                                        ' ID and unique ID still give True.
                                        If SQLData.Tables(0).Rows.Count > 0 Then
                                            Return True
                                        Else
                                            Return False
                                        End If
                                    Else
                                        Return False
                                    End If

                                End If
                            End Using
                        End Using

                    Catch ex As Exception
                        ' The exception text and the SQL are logged, but the parameter values are
                        ' not, so the log does not show which agent was being checked.
                        RaiseEvent LogDBError("ExistNetworkAgent ", ex.ToString & " sqlString " & sqlString)
                        Return False
                    End Try

                End If

                ' Same query through the MySQL client; here Fill alone runs the select.
                If mDBDatabaseType = DatabaseType.MYSQL Then

                    sqlString = "select id, uniqeid from networkagent where id = @id and uniqeid = @uniqeid"
                    Try
                        Dim SQLData As New DataSet
                        Using MyConnection As New MySqlConnection(mConnectionsString)

                            MyConnection.Open()
                            Using SelectDataSetCMD = New MySqlDataAdapter
                                SelectDataSetCMD.SelectCommand = New MySqlCommand(sqlString, MyConnection)
                                SelectDataSetCMD.SelectCommand.Parameters.AddWithValue("@id", NetworkAgentID)
                                SelectDataSetCMD.SelectCommand.Parameters.AddWithValue("@uniqeid", UniqeID)
                                SelectDataSetCMD.Fill(SQLData)
                                If Not IsNothing(SQLData) Then
                                    If SQLData.Tables.Count > 0 Then
                                        If SQLData.Tables(0).Rows.Count > 0 Then
                                            Return True
                                        Else
                                            Return False
                                        End If
                                    Else
                                        Return False
                                    End If

                                End If
                            End Using


                        End Using
                        ' Reached only if SQLData were Nothing, which the New above rules out, so
                        ' in practice the row count decides.
                        Return False

                    Catch ex As Exception
                        RaiseEvent LogDBError("checkIfDeviceExist ", ex.ToString & " sqlString " & sqlString)
                        Return False
                    End Try

                End If
            End If
        Catch ex As Exception
            ' Exceptions escaping the inner handlers are swallowed without raising LogDBError.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Inserts one NotificationList row linking a notification ID to a list ID and returns True
    ''' once the statement has run. An empty or Nothing list ID or an unrecognised database type
    ''' ends without a Return and gives the default False with no event.
    ''' </summary>
    Public Function AddNotificationToMonitor(ByVal NotificationListID As String, ByVal NotificationID As String) As Boolean
        Try
            If Not String.IsNullOrEmpty(NotificationListID) Then


                If mDBDatabaseType = DatabaseType.MSSQL Then

                    Dim SQLstring As String = "INSERT INTO NotificationList (NotificationListID, NotificationID) VALUES (@NotificationListID, @NotificationID)"

                    Try
                        Using mssqlconnection As New SqlConnection(mConnectionsString)
                            mssqlconnection.Open()
                            Using mssqlcmd As New SqlCommand
                                mssqlcmd.Connection = mssqlconnection
                                mssqlcmd.CommandText = SQLstring
                                mssqlcmd.Parameters.AddWithValue("@NotificationListID", NotificationListID)
                                ' A Nothing notification ID is stored as an empty string rather
                                ' than NULL. ExistNotificationFromMonitor and
                                ' DeleteNotificationFromMonitor map Nothing the same way, so a row
                                ' added with Nothing can still be found and removed with Nothing.
                                mssqlcmd.Parameters.AddWithValue("@NotificationID", If(NotificationID, ""))

                                mssqlcmd.ExecuteNonQuery()

                            End Using
                        End Using
                        ' True means only that no exception was thrown; the affected row count
                        ' from ExecuteNonQuery is not checked.
                        Return True

                    Catch ex As Exception
                        ' Only ex.Message is logged, not the full exception text that the query
                        ' methods in this file include.
                        RaiseEvent LogDBError("AddNotificationToMonitor : Writing data failed ", ex.Message)
                        Return False
                    End Try

                End If

                ' MySQL path with the same SQL and the same Nothing-to-empty-string mapping as the
                ' SQL Server path.
                If mDBDatabaseType = DatabaseType.MYSQL Then

                    Dim SQLstring As String = "INSERT INTO NotificationList (NotificationListID, NotificationID) VALUES (@NotificationListID, @NotificationID)"

                    Try
                        Using myconnection As New MySqlConnection(mConnectionsString)
                            myconnection.Open()
                            Using mysqlcmd1 As New MySqlCommand
                                mysqlcmd1.Connection = myconnection
                                mysqlcmd1.CommandText = SQLstring
                                mysqlcmd1.Parameters.AddWithValue("@NotificationListID", NotificationListID)
                                mysqlcmd1.Parameters.AddWithValue("@NotificationID", If(NotificationID, ""))

                                mysqlcmd1.ExecuteNonQuery()

                            End Using
                        End Using
                        Return True

                    Catch ex As Exception
                        RaiseEvent LogDBError("AddNotificationToMonitor : Writing data failed ", ex.Message)
                        Return False
                    End Try

                End If
            End If
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Removes the NotificationList rows matching both IDs and returns True once the delete ran,
    ''' even if nothing matched. The two branches report errors differently. SQL Server errors
    ''' always raise LogDBError and return False. MySQL errors raise it only when DebugDBClass is
    ''' set and then fall through to the default False.
    ''' </summary>
    Public Function DeleteNotificationFromMonitor(ByVal NotificationListID As String, ByVal NotificationID As String) As Boolean

        Try


            If Not String.IsNullOrEmpty(NotificationListID) Then


                Dim sqlString As String = ""

                ' Branches on SelectedDatabaseType, whereas the add and query methods here test
                ' mDBDatabaseType.
                If SelectedDatabaseType = DatabaseType.MSSQL Then

                    sqlString = "Delete from NotificationList where NotificationListID = @NotificationListID and NotificationID = @NotificationID"

                    Try

                        Using mssqlconnection As New SqlConnection(mConnectionsString)
                            mssqlconnection.Open()
                            Using mssqlcmd As New SqlCommand

                                ' mssqlcmd1 is built with the SQL text and the open connection and
                                ' is the command that runs.
                                Using mssqlcmd1 As New SqlCommand(sqlString, mssqlconnection)

                                    mssqlcmd1.Parameters.AddWithValue("@NotificationListID", NotificationListID)
                                    ' Nothing becomes an empty string, matching the row
                                    ' AddNotificationToMonitor writes for a Nothing notification
                                    ' ID.
                                    mssqlcmd1.Parameters.AddWithValue("@NotificationID", If(NotificationID, ""))
                                    mssqlcmd1.ExecuteNonQuery()

                                End Using

                            End Using
                        End Using
                        Return True

                    Catch ex As Exception
                        RaiseEvent LogDBError("DeleteNotificationFromMonitor : Deleting data failed ", ex.ToString)
                        Return False
                    End Try

                End If

                If SelectedDatabaseType = DatabaseType.MYSQL Then
                    If String.IsNullOrEmpty(NotificationListID) Then
                        Return False
                    End If
                    sqlString = "Delete from NotificationList where NotificationListID = @NotificationListID and NotificationID = @NotificationID"
                    Try
                        Using myconnection As New MySqlConnection(mConnectionsString)
                            myconnection.Open()

                            Using mycommand As New MySqlCommand(sqlString, myconnection)
                                mycommand.Parameters.AddWithValue("@NotificationListID", NotificationListID)
                                mycommand.Parameters.AddWithValue("@NotificationID", If(NotificationID, ""))
                                ' Every row with this pair is removed, so a pair inserted twice is
                                ' cleared by one call.
                                mycommand.ExecuteNonQuery()
                            End Using

                        End Using

                        ' True is returned whether zero or several rows were deleted.
                        Return True
                    Catch ex As Exception
                        ' With DebugDBClass off, a MySQL failure is silent and the caller sees
                        ' only the default False.
                        If DebugDBClass Then RaiseEvent LogDBError("DeleteNotificationFromMonitor", ex.Message)
                    End Try

                End If

            End If

        Catch
        End Try

    End Function

    ''' <summary>
    ''' Clears every notification from one list in a single statement; for example, list "L1"
    ''' holding IDs "5" and "7" loses both rows. Returns True once the delete ran, whether or not
    ''' any rows existed. An empty or Nothing list ID gives False without touching the database.
    ''' </summary>
    Public Function DeleteAllNotificationsFromMonitor(ByVal NotificationListID As String) As Boolean

        Try


            If Not String.IsNullOrEmpty(NotificationListID) Then


                Dim sqlString As String = ""

                ' Tests SelectedDatabaseType, like DeleteNotificationFromMonitor.
                If SelectedDatabaseType = DatabaseType.MSSQL Then

                    sqlString = "Delete from NotificationList where NotificationListID = @NotificationListID"

                    Try

                        Using mssqlconnection As New SqlConnection(mConnectionsString)
                            mssqlconnection.Open()
                            Using mssqlcmd As New SqlCommand

                                Using mssqlcmd1 As New SqlCommand(sqlString, mssqlconnection)

                                    mssqlcmd1.Parameters.AddWithValue("@NotificationListID", NotificationListID)
                                    ' Only the list ID is bound, so rows for every notification ID
                                    ' under that list, including empty-string ones, are removed.
                                    mssqlcmd1.ExecuteNonQuery()

                                End Using

                            End Using
                        End Using
                        Return True

                    Catch ex As Exception
                        ' SQL Server errors are always logged with the full exception text and
                        ' return False.
                        RaiseEvent LogDBError("DeleteAllNotificationsFromMonitor : Deleting data failed ", ex.ToString)
                        Return False
                    End Try

                End If

                If SelectedDatabaseType = DatabaseType.MYSQL Then
                    If String.IsNullOrEmpty(NotificationListID) Then
                        Return False
                    End If
                    sqlString = "Delete from NotificationList where NotificationListID = @NotificationListID"
                    Try
                        Using myconnection As New MySqlConnection(mConnectionsString)
                            myconnection.Open()

                            Using mycommand As New MySqlCommand(sqlString, myconnection)
                                mycommand.Parameters.AddWithValue("@NotificationListID", NotificationListID)
                                mycommand.ExecuteNonQuery()
                            End Using

                        End Using

                        ' True does not mean rows existed; an unknown list ID also succeeds.
                        Return True
                    Catch ex As Exception
                        ' Logged only with DebugDBClass set; the catch then falls through to the
                        ' default False.
                        If DebugDBClass Then RaiseEvent LogDBError("DeleteAllNotificationsFromMonitor", ex.Message)
                    End Try

                End If

            End If

        Catch
        End Try

    End Function

    ''' <summary>
    ''' Returns the notification IDs stored for one list, as strings, in the order the database
    ''' returns them. The result is never Nothing. An error, no rows or an unrecognised database
    ''' type all yield an empty ArrayList, so callers cannot tell a failure from an empty list
    ''' except through the LogDBError event.
    ''' </summary>
    Public Function GetAllNotificationsFromMonitor(ByVal NotificationListID As String) As ArrayList
        Dim ReturnList As New ArrayList
        Try
            ' This method has no emptiness guard on the list ID, unlike the add and delete
            ' methods.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Dim sqlString As String = "Select NotificationID from NotificationList where NotificationListID = @NotificationListID"

                Try
                    Using MyConnection As New SqlConnection(mConnectionsString)
                        Dim SQLData As New DataSet
                        MyConnection.Open()
                        Using SelectDataSetCMD = New SqlDataAdapter
                            SelectDataSetCMD.SelectCommand = New SqlCommand(sqlString, MyConnection)
                            ' Nothing is sent as an empty string, so a Nothing argument returns
                            ' the rows stored under an empty list ID rather than no rows.
                            SelectDataSetCMD.SelectCommand.Parameters.AddWithValue("@NotificationListID", If(NotificationListID, ""))
                            SelectDataSetCMD.SelectCommand.ExecuteNonQuery()
                            SelectDataSetCMD.Fill(SQLData)
                            If Not IsNothing(SQLData) Then
                                If SQLData.Tables.Count > 0 Then
                                    If SQLData.Tables(0).Rows.Count > 0 Then
                                        'ID is the only response from db

                                        For Each dataset As DataRow In SQLData.Tables(0).Rows
                                            ' NULL IDs are skipped rather than added as empty
                                            ' strings; for example, rows "5", NULL and "7" give a
                                            ' list of "5" and "7". A pair stored twice appears
                                            ' twice.
                                            If Not IsDBNull(dataset(0)) Then
                                                Dim NotificationID As String = dataset(0).ToString
                                                ReturnList.Add(NotificationID)
                                            End If
                                        Next
                                        ' The same ReturnList object is returned on every path, so
                                        ' an empty list and a filled list have the same type for
                                        ' the caller.
                                        Return ReturnList
                                    Else
                                        Return ReturnList
                                    End If
                                Else
                                    Return ReturnList
                                End If
                            End If
                        End Using
                    End Using

                Catch ex As Exception
                    ' Fill throws before any row is added, so a failed query returns an empty
                    ' list.
                    RaiseEvent LogDBError("ExistNetworkAgent ", ex.ToString & " sqlString " & sqlString)
                    Return ReturnList
                End Try
            End If

            ' MySQL path with the same query, null skipping and string conversion as the SQL
            ' Server path.
            If mDBDatabaseType = DatabaseType.MYSQL Then

                Dim sqlString As String = "Select NotificationID from NotificationList where NotificationListID = @NotificationListID"
                Try
                    Dim SQLData As New DataSet
                    Using MyConnection As New MySqlConnection(mConnectionsString)

                        MyConnection.Open()
                        Using SelectDataSetCMD = New MySqlDataAdapter
                            SelectDataSetCMD.SelectCommand = New MySqlCommand(sqlString, MyConnection)
                            ' The same Nothing-to-empty-string mapping as the SQL Server path
                            ' keeps both backends returning the same rows for a Nothing argument.
                            SelectDataSetCMD.SelectCommand.Parameters.AddWithValue("@NotificationListID", If(NotificationListID, ""))
                            SelectDataSetCMD.Fill(SQLData)
                            If Not IsNothing(SQLData) Then
                                If SQLData.Tables.Count > 0 Then
                                    If SQLData.Tables(0).Rows.Count > 0 Then
                                        'ID is the only response from db

                                        For Each dataset As DataRow In SQLData.Tables(0).Rows
                                            If Not IsDBNull(dataset(0)) Then
                                                Dim NotificationID As String = dataset(0).ToString
                                                ReturnList.Add(NotificationID)
                                            End If
                                        Next
                                        Return ReturnList
                                    Else
                                        Return ReturnList
                                    End If
                                Else
                                    Return ReturnList
                                End If

                            End If
                        End Using


                    End Using
                    ' Reached only if SQLData were Nothing, which the New above rules out.
                    Return ReturnList

                Catch ex As Exception
                    ' The exception and SQL text go to LogDBError, and the caller still gets an
                    ' empty list.
                    RaiseEvent LogDBError("checkIfDeviceExist ", ex.ToString & " sqlString " & sqlString)
                    Return ReturnList
                End Try

            End If
            ' Reached when the database type is neither SQL Server nor MySQL, giving an empty
            ' list.
            Return ReturnList
        Catch ex As Exception

            ' An exception outside the inner handlers is swallowed without an event and also gives
            ' an empty list.
            Return ReturnList
        End Try
    End Function

    ''' <summary>
    ''' Tests whether a given notification ID is already on a given list. Nothing for either ID is
    ''' matched as an empty string, the same mapping the add and delete methods use. An unrecognised
    ''' database type or an exception outside the inner handlers gives False with no event.
    ''' </summary>
    Public Function ExistNotificationFromMonitor(ByVal NotificationListID As String, ByVal NotificationID As String) As Boolean
        Dim ReturnList As New ArrayList
        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Select * loads whole rows only so they can be counted; no column value is read.
                Dim sqlString As String = "Select * from NotificationList where NotificationListID = @NotificationListID and NotificationID = @NotificationID"

                Try
                    Using MyConnection As New SqlConnection(mConnectionsString)
                        Dim SQLData As New DataSet
                        MyConnection.Open()
                        Using SelectDataSetCMD = New SqlDataAdapter
                            SelectDataSetCMD.SelectCommand = New SqlCommand(sqlString, MyConnection)
                            SelectDataSetCMD.SelectCommand.Parameters.AddWithValue("@NotificationListID", If(NotificationListID, ""))
                            ' Both parameters are bound, so the same notification on a different
                            ' list does not count.
                            SelectDataSetCMD.SelectCommand.Parameters.AddWithValue("@NotificationID", If(NotificationID, ""))
                            SelectDataSetCMD.SelectCommand.ExecuteNonQuery()
                            SelectDataSetCMD.Fill(SQLData)
                            If Not IsNothing(SQLData) Then
                                If SQLData.Tables.Count > 0 Then
                                    ' One or more matching rows count as present and zero rows
                                    ' give False. Nothing in AddNotificationToMonitor stops the
                                    ' same pair being inserted twice.
                                    If SQLData.Tables(0).Rows.Count > 0 Then
                                        Return True
                                    Else
                                        Return False
                                    End If
                                Else
                                    Return False
                                End If
                            End If
                        End Using
                    End Using
                    ' Reached only if SQLData were Nothing, which the New above rules out.
                    Return False
                Catch ex As Exception
                    ' Any failure is logged with the SQL text and read as absent, so a caller
                    ' using this before AddNotificationToMonitor would go on to insert.
                    RaiseEvent LogDBError("ExistNotificationFromMonitor ", ex.ToString & " sqlString " & sqlString)
                    Return False
                End Try

            End If

            ' MySQL path; Fill alone runs the select.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Dim sqlString As String = "Select * from NotificationList where NotificationListID = @NotificationListID and NotificationID = @NotificationID"
                Try
                    Dim SQLData As New DataSet
                    Using MyConnection As New MySqlConnection(mConnectionsString)

                        MyConnection.Open()
                        Using SelectDataSetCMD = New MySqlDataAdapter
                            SelectDataSetCMD.SelectCommand = New MySqlCommand(sqlString, MyConnection)
                            SelectDataSetCMD.SelectCommand.Parameters.AddWithValue("@NotificationListID", If(NotificationListID, ""))
                            SelectDataSetCMD.SelectCommand.Parameters.AddWithValue("@NotificationID", If(NotificationID, ""))
                            SelectDataSetCMD.Fill(SQLData)
                            If Not IsNothing(SQLData) Then
                                If SQLData.Tables.Count > 0 Then
                                    ' Same rule as the SQL Server branch: a pair stored twice
                                    ' still reads as present.
                                    If SQLData.Tables(0).Rows.Count > 0 Then
                                        Return True
                                    Else
                                        Return False
                                    End If
                                Else
                                    Return False
                                End If

                            End If
                        End Using


                    End Using
                    Return False

                Catch ex As Exception
                    ' As on SQL Server, a failure is logged and reported as False.
                    RaiseEvent LogDBError("ExistNotificationFromMonitor ", ex.ToString & " sqlString " & sqlString)
                    Return False
                End Try

            End If
        Catch ex As Exception
        End Try
    End Function


    'Public reportfiles table
    Public Sub CreateReportFileRecord(ByVal DateTime As Long, ByVal ReportID As String, ByVal ReportDescription As String, ByVal ReportType As Integer)
        ' Inserts one reportfiles row. Because this is a Sub, a failed insert is visible only
        ' through LogDBError, and only when DebugDBClass is set. The SQL is built once and shared
        ' by both database branches.
        Dim SQLstring As String = "insert into reportfiles (timecollected,reportid, reportdescription,reporttype) values(@timecollected, @reportid, @reportdescription, @reporttype)"
        Try
            ' The two type checks are separate Ifs; at most one matches, so a single row is
            ' written per call.
            If mDBDatabaseType = DatabaseType.MSSQL Then

                Using myconnection As New SqlConnection(mConnectionsString)
                    myconnection.Open()
                    ' The data adapter only holds InsertCommand, which is executed directly; no
                    ' DataSet or Update call is involved.
                    Using mysqlcmd As New SqlDataAdapter
                        mysqlcmd.InsertCommand = New SqlCommand(SQLstring, myconnection)
                        ' The Long is sent as its decimal text, so 42 goes to timecollected as
                        ' "42", and the database must convert it to the column type.
                        mysqlcmd.InsertCommand.Parameters.AddWithValue("@timecollected", CStr(DateTime))
                        ' Trim removes surrounding spaces, so " R1 " is stored as "R1"; the Visual
                        ' Basic Trim returns an empty string for Nothing, so no separate null
                        ' mapping is needed.
                        mysqlcmd.InsertCommand.Parameters.AddWithValue("@reportid", Trim(ReportID))
                        ' A Nothing description is stored as an empty string, not NULL.
                        mysqlcmd.InsertCommand.Parameters.AddWithValue("@reportdescription", If(ReportDescription, ""))
                        ' ReportType is bound as an Integer, unlike the timestamp, which is bound
                        ' as text.
                        mysqlcmd.InsertCommand.Parameters.AddWithValue("@reporttype", ReportType)
                        mysqlcmd.InsertCommand.ExecuteNonQuery()
                    End Using
                End Using
            End If

            ' An unrecognised database type runs neither branch, and the Sub returns without
            ' writing or reporting anything.
            If mDBDatabaseType = DatabaseType.MYSQL Then


                Using myconnection As New MySqlConnection(mConnectionsString)
                    myconnection.Open()
                    Using mysqlcmd As New MySqlDataAdapter
                        mysqlcmd.InsertCommand = New MySqlCommand(SQLstring, myconnection)
                        mysqlcmd.InsertCommand.Parameters.AddWithValue("@timecollected", CStr(DateTime))
                        mysqlcmd.InsertCommand.Parameters.AddWithValue("@reportid", Trim(ReportID))
                        mysqlcmd.InsertCommand.Parameters.AddWithValue("@reportdescription", If(ReportDescription, ""))
                        mysqlcmd.InsertCommand.Parameters.AddWithValue("@reporttype", ReportType)
                        mysqlcmd.InsertCommand.ExecuteNonQuery()
                    End Using
                End Using
            End If
        Catch ex As Exception
            ' With DebugDBClass off, a failed insert leaves no trace at all.
            If DebugDBClass Then RaiseEvent LogDBError("CreateReportFileRecord", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every reportfiles row with the given report ID. Returns True whenever no exception
    ''' occurs, including when no row matched or the database type is unrecognised. Returns False
    ''' only on an exception.
    ''' </summary>
    Public Function DeleteReportFileRecord(ByVal ReportID As String) As Boolean
        Dim sqlstring As String
        sqlstring = "delete from reportfiles where reportid = @reportid"
        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Using myconnection As New SqlConnection(mConnectionsString)
                    myconnection.Open()
                    Using mysqlcmd As New SqlDataAdapter
                        mysqlcmd.DeleteCommand = New SqlCommand(sqlstring, myconnection)
                        ' The ID is sent without the Trim that CreateReportFileRecord applies, so
                        ' callers need to pass the ID already trimmed to match the stored value.
                        mysqlcmd.DeleteCommand.Parameters.AddWithValue("@reportid", If(ReportID, ""))
                        mysqlcmd.DeleteCommand.ExecuteNonQuery()
                    End Using
                End Using
            End If

            ' Separate If on the same field; only the branch matching mDBDatabaseType runs.
            If mDBDatabaseType = DatabaseType.MYSQL Then


                Using myconnection As New MySqlConnection(mConnectionsString)
                    myconnection.Open()
                    Using mysqlcmd As New MySqlDataAdapter
                        mysqlcmd.DeleteCommand = New MySqlCommand(sqlstring, myconnection)
                        mysqlcmd.DeleteCommand.Parameters.AddWithValue("@reportid", If(ReportID, ""))
                        mysqlcmd.DeleteCommand.ExecuteNonQuery()
                    End Using
                End Using
            End If
            ' Success here is reached even when neither branch ran, so True does not prove a
            ' delete was attempted.
            Return True
        Catch ex As Exception
            ' Logged only with DebugDBClass set; the False return is the only signal otherwise.
            If DebugDBClass Then RaiseEvent LogDBError("DeleteReportFileRecord", ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Inserts one reportcollections header row, storing the trimmed ReportID in the reporttoken
    ''' column. Returns True after the insert ran. Returns False on an exception, or on an
    ''' unrecognised database type, because the function then ends without a Return.
    ''' </summary>
    Public Function CreateReportCollectionHeaderFileRecord(ByVal ReportID As String, ByVal ReportCollectionName As String, ByVal ReportCollectionDescription As String, ByVal Checkedin As Boolean) As Boolean
        Dim Checkedint As Integer
        ' The If and ElseIf together cover every Boolean value, so Checkedint is always 1 or 0
        ' before it is used.
        If Checkedin = True Then
            Checkedint = 1
        ElseIf Checkedin = False Then
            Checkedint = 0
        End If
        ' The checked-in value is joined into the SQL text rather than bound as a parameter;
        ' Checkedint is only 0 or 1, so True ends the statement with
        ' "@reportcollectiondescription,1)".
        Dim SQLstring As String = "insert into reportcollections (reporttoken, reportcollectionname, reportcollectiondescription,checkedin) values(@reporttoken, @reportcollectionname, @reportcollectiondescription," & CStr(Checkedint) & ")"
        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then

                Using myconnection As New SqlConnection(mConnectionsString)
                    myconnection.Open()
                    Using mysqlcmd As New SqlDataAdapter
                        mysqlcmd.InsertCommand = New SqlCommand(SQLstring, myconnection)
                        ' Trim maps Nothing to an empty string and strips surrounding spaces, so
                        ' the stored token may differ from the ReportID passed in.
                        mysqlcmd.InsertCommand.Parameters.AddWithValue("@reporttoken", Trim(ReportID))
                        ' Nothing name and description values are stored as empty strings.
                        mysqlcmd.InsertCommand.Parameters.AddWithValue("@reportcollectionname", If(ReportCollectionName, ""))
                        mysqlcmd.InsertCommand.Parameters.AddWithValue("@reportcollectiondescription", If(ReportCollectionDescription, ""))
                        mysqlcmd.InsertCommand.ExecuteNonQuery()
                    End Using
                End Using
                ' Returns inside the branch, so the MySQL check below is not evaluated for SQL
                ' Server.
                Return True
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then


                Using myconnection As New MySqlConnection(mConnectionsString)
                    myconnection.Open()
                    Using mysqlcmd As New MySqlDataAdapter
                        mysqlcmd.InsertCommand = New MySqlCommand(SQLstring, myconnection)
                        mysqlcmd.InsertCommand.Parameters.AddWithValue("@reporttoken", Trim(ReportID))
                        mysqlcmd.InsertCommand.Parameters.AddWithValue("@reportcollectionname", If(ReportCollectionName, ""))
                        mysqlcmd.InsertCommand.Parameters.AddWithValue("@reportcollectiondescription", If(ReportCollectionDescription, ""))
                        mysqlcmd.InsertCommand.ExecuteNonQuery()
                    End Using
                End Using
                ' MySQL success; if neither branch ran, the function reaches End Function and
                ' returns False.
                Return True
            End If
        Catch ex As Exception
            ' Logged only with DebugDBClass set; callers can still act on the False return.
            If DebugDBClass Then RaiseEvent LogDBError("CreateReportCollectionHeaderFileRecord", ex.Message)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Removes every reportcollections header with the given token and returns True whenever no
    ''' exception occurs, whether or not a row matched. Only reportcollections is touched, so
    ''' reportfiles rows for the same ID need DeleteReportFileRecord as a separate call.
    ''' </summary>
    Public Function DeleteReportCollectionHeaderFileRecord(ByVal ReportID As String) As Boolean
        Dim sqlstring As String
        sqlstring = "delete from reportcollections where reporttoken = @reporttoken"
        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Using myconnection As New SqlConnection(mConnectionsString)
                    myconnection.Open()
                    Using mysqlcmd As New SqlDataAdapter
                        mysqlcmd.DeleteCommand = New SqlCommand(sqlstring, myconnection)
                        ' As in DeleteReportFileRecord, the token is not trimmed here, while
                        ' CreateReportCollectionHeaderFileRecord trims it on insert.
                        mysqlcmd.DeleteCommand.Parameters.AddWithValue("@reporttoken", If(ReportID, ""))
                        mysqlcmd.DeleteCommand.ExecuteNonQuery()
                    End Using
                End Using
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then


                Using myconnection As New MySqlConnection(mConnectionsString)
                    myconnection.Open()
                    Using mysqlcmd As New MySqlDataAdapter
                        mysqlcmd.DeleteCommand = New MySqlCommand(sqlstring, myconnection)
                        mysqlcmd.DeleteCommand.Parameters.AddWithValue("@reporttoken", If(ReportID, ""))
                        mysqlcmd.DeleteCommand.ExecuteNonQuery()
                    End Using
                End Using
            End If
            ' True is returned even when the database type matched neither branch and nothing was
            ' deleted.
            Return True
        Catch ex As Exception
            ' Logged only with DebugDBClass set, then False is returned.
            If DebugDBClass Then RaiseEvent LogDBError("DeleteReportCollectionHeaderFileRecord", ex.Message)
            Return False
        End Try

    End Function

End Class
