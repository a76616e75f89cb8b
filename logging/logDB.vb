' Stores, reads and deletes AD audit connection records in an AD_Audit_Connection table on either
' Microsoft SQL Server or MySQL, choosing the driver from the configured database type. Each
' method opens its own connection from mConnectionsString inside a Using block, runs one
' parameterized statement and disposes everything before returning, so calls share no open
' connection. The insert and delete report their outcome through an ActionResult whose Status and
' StatusText hold success or the error text. The reads return a populated AD_Audit_Connection, a
' list of them, or Nothing. Failures are also raised through the LogDBError event, in some MySQL
' branches only when DebugDBClass is set, and the methods here read no fields other than the two
' database type fields, the connection string and DebugDBClass.
#Region "Imports"

Imports System.Data.SqlClient
Imports MySql
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports pelbeVel
Imports System.IO
Imports System.Threading
Imports evvoLor
Imports System.Collections.Concurrent

#End Region

Partial Public Class LogDB
    Implements mdInterface.LogDbClass

    Private mQueueTimerInterval As Integer
    Private mRetryDBConnectionTimerInterval As Integer
    Private mdbFileLogDataTimerInterval As Integer
    Private newFilelog As LogFile
    Private mDBFileQueueFolder As String
    Private mDBLogQueueErrorConnectionattempts As Integer

    ''' <summary>
    ''' An AutoResetEvent lets one waiting thread through per Set and then returns to the
    ''' unsignalled state by itself.
    ''' </summary>
    Private AutoEventdbQueue As AutoResetEvent
    ''' <summary>
    ''' System.Threading.Timer callbacks run on thread-pool threads, not on the thread that created
    ''' the timer, so anything they touch is reached from more than one thread.
    ''' </summary>
    Private dbQueueTimer As System.Threading.Timer
    Private dbRetryConnectionTimer As System.Threading.Timer
    Private dbFileLogDataTimer As System.Threading.Timer
    Private dbStatsTimer As System.Threading.Timer  ' buffer stats
    Private dbStatsWritesPrMinutes As Long
    Private dbQueueBufferPrMinutes As Long

    'Data threading Queue data file
    Private dblogFileThread As Thread
    'Data threading Queue Stats
    Private dblogFileStatsThread As Thread
    'Data threading Read Data from File
    Private dblogFileQueueDataThread As Thread
    'file Queue write data to DB thread 
    Private dblogFileQueueWriteDataThread As Thread
    Private mFileQueueWriteDataThreadState As Boolean
    Private FileQueueWriteDataThreadCounter As Integer

    Private GlobalReturnFiles() As String
    Private GlobalReturnFilesCounter As Long


    'SQL connection Parameters
    Public DsnConnection As DataSet
    ''' <summary>
    ''' These connection objects are separate from the short-lived connections the record methods
    ''' below open and dispose on each call.
    ''' </summary>
    Public ConnError As SqlConnection
    Public MySqlError As MySql.Data.MySqlClient.MySqlConnection
    Public ConnEvents As SqlConnection
    Public MySqlEvents As MySql.Data.MySqlClient.MySqlConnection

    'SQL Commands
    'MS SQL
    Public WriteErrorCommand() As SqlCommand
    Public MySqlWriteErrorCommand As MySql.Data.MySqlClient.MySqlCommand

    'Debug  - write to eventogger
    Public DebugDBClass As Boolean
    Public DebugDBClassInterfaces As Boolean
    Public DebugDBClassConnection As Boolean

    'DB Queue

    'DataBaseType
    Public SelectedDatabaseType As DatabaseType

    ' Which DB is selected: MSSQL, MariaDB, MySQL, Oracle etc

    'dbCoumnPatameters

    Private mDBUsername As String
    Private mDBPassword As String
    Private mDBDatabaseName As String
    Private mDBServername As String
    ''' <summary>
    ''' Drives the MSSQL and MYSQL branches of the add and get methods; any other value makes them
    ''' skip both branches and return Nothing.
    ''' </summary>
    Private mDBDatabaseType As DatabaseType
    ''' <summary>
    ''' Passed unchanged to both SqlConnection and MySqlConnection, so its keywords must suit
    ''' whichever driver the selected database type picks.
    ''' </summary>
    Private mConnectionsString As String
    Private mServerID As String
    Private mDBQueueFileDataCounter As Long = 10000
    Private mFileQueueCount As Long

    Private mDBConnectionState As Boolean
    Private mDBRetryConnectionState As Boolean

    Private mDBFileDataCounterTicks As String

    Private _SqlConnectionTimeout As Integer

    Private debuglogFileQueueDataThread As Boolean

    'performanceCounters
    Private _DBQueueCount As PerformanceCounter


    ''' <summary>
    ''' Validates the connection, fills empty optional fields, inserts one row and returns the
    ''' generated Id as text in DataString. Name and Hostnames are required: if either is Nothing or
    ''' empty the method returns Status False with a reason and never touches the database. On an
    ''' insert error Status is False and StatusText is "FALSE".
    ''' </summary>
    Public Function add_AD_Audit_Connection(Connection As pelbeVel.AD_Audit_Connection) As ActionResult
        Dim retval As New ActionResult

        Try

            ' Checked first because every later check dereferences Connection.
            If IsNothing(Connection) Then
                retval.Status = False
                retval.StatusText = "AD Audit Connection IsNothing"
                Return retval
            End If

            If String.IsNullOrEmpty(Connection.Name) Then
                retval.Status = False
                retval.StatusText = "No Name in AD Audit Connection defined"
                Return retval
            End If

            If String.IsNullOrEmpty(Connection.Hostnames) Then
                retval.Status = False
                retval.StatusText = "No Hostname's in AD Audit Connection defined"
                Return retval
            End If

            ' Writing "" back into the caller's object means that after the call these three
            ' properties hold "" instead of Nothing, so the insert always binds a string for them.
            If String.IsNullOrEmpty(Connection.Description) Then
                Connection.Description = ""
            End If

            If String.IsNullOrEmpty(Connection.NetworkAgentID) Then
                Connection.NetworkAgentID = ""
            End If

            If String.IsNullOrEmpty(Connection.DeviceCredentialID) Then
                Connection.DeviceCredentialID = ""
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' OUTPUT Inserted.Id makes the insert itself return the new row's Id as a one-row
                ' result, so ExecuteScalar below reads it without a second query.
                Dim sql = "INSERT INTO AD_Audit_Connection (Name, Description, CredentialID, NetworkAgentID, BaseDN, HostNames) OUTPUT Inserted.Id VALUES (@Name, @Description, @CredentialID, @NetworkAgentID, @BaseDN, @HostNames)"

                Try
                    Dim newGuid As Guid
                    ' The Using blocks close the connection and dispose the command even when
                    ' ExecuteScalar throws; the exception then reaches the catch below.
                    Using c As New SqlConnection(mConnectionsString)
                        c.Open()
                        Using command As SqlCommand = New SqlCommand()
                            command.Connection = c
                            command.CommandText = sql
                            command.Parameters.AddWithValue("@Name", Connection.Name)
                            command.Parameters.AddWithValue("@Description", Connection.Description)
                            command.Parameters.AddWithValue("@CredentialID", Connection.DeviceCredentialID)
                            command.Parameters.AddWithValue("@NetworkAgentID", Connection.NetworkAgentID)
                            ' The binary If yields BaseDN unless it is Nothing, in which case ""
                            ' is bound; unlike the three fields above, the caller's BaseDN is left
                            ' unchanged.
                            command.Parameters.AddWithValue("@BaseDN", If(Connection.BaseDN, ""))
                            command.Parameters.AddWithValue("@HostNames", Connection.Hostnames)
                            ' ExecuteScalar returns the first column of the first row as Object;
                            ' assigning it to a Guid only works when that value is a Guid,
                            ' otherwise the conversion throws into the catch below.
                            newGuid = command.ExecuteScalar()
                        End Using
                    End Using

                    retval.Status = True
                    retval.StatusText = "TRUE"
                    ' Guid.ToString gives the 36-character hyphenated form, which is what callers
                    ' find as the first DataString entry.
                    retval.DataString.Add(newGuid.ToString)


                    Return retval

                Catch ex As Exception


                    ' On SQL Server this event is raised whatever DebugDBClass says, carrying only
                    ' the exception message.
                    RaiseEvent LogDBError("add_AD_Audit_Connection : Writing Data failed ", ex.Message)
                    retval.StatusText = "FALSE"
                    retval.Status = False
                    Return retval
                End Try

            End If
            ' Same validation and binding as the SQL Server branch; the statement asks the server
            ' to hand the new Id back so ExecuteScalar can read it.
            If mDBDatabaseType = DatabaseType.MYSQL Then

                Dim sql = "INSERT INTO AD_Audit_Connection (Name, Description, CredentialID, NetworkAgentID, BaseDN, HostNames) VALUES (@Name, @Description, @CredentialID, @NetworkAgentID, @BaseDN, @HostNames) RETURNING Id"

                Try
                    Dim newGuid As Guid
                    Using c As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        c.Open()
                        Using command As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand()
                            command.Connection = c
                            command.CommandText = sql
                            command.Parameters.AddWithValue("@Name", Connection.Name)
                            command.Parameters.AddWithValue("@Description", Connection.Description)
                            command.Parameters.AddWithValue("@CredentialID", Connection.DeviceCredentialID)
                            command.Parameters.AddWithValue("@NetworkAgentID", Connection.NetworkAgentID)
                            command.Parameters.AddWithValue("@BaseDN", If(Connection.BaseDN, ""))
                            command.Parameters.AddWithValue("@HostNames", Connection.Hostnames)
                            ' As in the SQL Server branch, a returned value that is not a Guid
                            ' throws here and ends in the catch.
                            newGuid = command.ExecuteScalar()
                        End Using
                    End Using

                    retval.Status = True
                    retval.StatusText = "TRUE"
                    retval.DataString.Add(newGuid.ToString)

                    Return retval

                Catch ex As Exception


                    ' This MySQL failure is also reported unconditionally, unlike the MySQL
                    ' branches of the get and delete methods.
                    RaiseEvent LogDBError("add_AD_Audit_Connection : Writing Data failed ", ex.Message)
                    retval.StatusText = "FALSE"
                    retval.Status = False
                    Return retval
                End Try

            End If

        Catch ex As Exception
            ' The outer catch only sees errors raised outside the two inner Try blocks, and it
            ' raises the event only when DebugDBClass is set.
            If DebugDBClass Then
                RaiseEvent LogDBError("add_AD_Audit_Connection ", ex.Message)

            End If
            retval.StatusText = "add_AD_Audit_Connection " & ex.Message
            retval.Status = False
            Return retval
        Finally
            ' Finally runs after the Return expression has been evaluated, so clearing the local
            ' does not change what the caller receives; when the database type is neither MSSQL
            ' nor MYSQL the function ends without a Return and yields Nothing.
            retval = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looks up one record by ID and returns it only when exactly one row matches. An unknown ID,
    ''' more than one matching row, a database type other than MSSQL or MYSQL, or any error all give
    ''' Nothing, so callers must test for Nothing before using the result.
    ''' </summary>
    Public Function get_AD_Audit_Connection(ID As String) As pelbeVel.AD_Audit_Connection

        Dim sql As String

        ' The adapter puts the query result into Tables(0) of this DataSet.
        Dim strDSNConnection As New DataSet
        Dim AD_Audit_Connection As New pelbeVel.AD_Audit_Connection

        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The column order here must match the indexes row(0) to row(6) used below;
                ' inserting a column in the middle would shift every property after it.
                sql = "Select ID, Name, Description, CredentialID, NetworkAgentID, BaseDN, Hostnames from AD_Audit_Connection where ID = @ID"

                Try


                    Using c As New SqlConnection(mConnectionsString)
                        c.Open()
                        Using cmd As New SqlCommand(sql, c)
                            ' A Nothing ID is bound as an empty string instead of being left
                            ' without a value.
                            cmd.Parameters.AddWithValue("@ID", If(ID, ""))
                            Using da As New SqlDataAdapter
                                da.SelectCommand = cmd
                                ' Because the connection is already open, Fill leaves it open, and
                                ' the enclosing Using closes it.
                                da.Fill(strDSNConnection)

                                If Not IsNothing(strDSNConnection.Tables(0)) Then
                                    ' Zero rows (unknown ID) and two or more rows both return
                                    ' Nothing, so the caller cannot tell not-found from duplicate.
                                    If strDSNConnection.Tables(0).Rows.Count = 1 Then

                                        ' Given the count check above, this loop body runs exactly
                                        ' once.
                                        For Each row As DataRow In strDSNConnection.Tables(0).Rows
                                            If Not IsNothing(row) Then
                                                ' now for each row, we can get the fields stored in columns. 
                                                AD_Audit_Connection.ID = row(0).ToString
                                                ' Each DBNull column becomes "" so the returned
                                                ' object never holds DBNull; ID needs no such check
                                                ' because DBNull.ToString already gives an empty
                                                ' string.
                                                If Not IsDBNull(row(1)) Then
                                                    AD_Audit_Connection.Name = row(1).ToString
                                                Else
                                                    AD_Audit_Connection.Name = ""
                                                End If
                                                If Not IsDBNull(row(2)) Then
                                                    AD_Audit_Connection.Description = row(2).ToString
                                                Else
                                                    AD_Audit_Connection.Description = ""
                                                End If
                                                If Not IsDBNull(row(3)) Then
                                                    AD_Audit_Connection.DeviceCredentialID = row(3).ToString
                                                Else
                                                    AD_Audit_Connection.DeviceCredentialID = ""
                                                End If
                                                If Not IsDBNull(row(4)) Then
                                                    ' Assigned as the raw column object without
                                                    ' ToString; the conversion to the property's type
                                                    ' happens implicitly, unlike the neighbouring
                                                    ' columns.
                                                    AD_Audit_Connection.NetworkAgentID = row(4)
                                                Else
                                                    AD_Audit_Connection.NetworkAgentID = ""
                                                End If
                                                If Not IsDBNull(row(5)) Then
                                                    AD_Audit_Connection.BaseDN = row(5)
                                                Else
                                                    AD_Audit_Connection.BaseDN = ""
                                                End If

                                                If Not IsDBNull(row(6)) Then
                                                    AD_Audit_Connection.Hostnames = row(6).ToString
                                                Else
                                                    AD_Audit_Connection.Hostnames = ""
                                                End If

                                            End If
                                        Next

                                        ' Returning from inside the Using blocks still disposes
                                        ' the adapter, command and connection, and the Finally
                                        ' below runs as well.
                                        Return AD_Audit_Connection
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

                    ' The SQL Server branch always raises the event, passing ex.ToString, which
                    ' includes the stack trace as well as the message.
                    RaiseEvent LogDBError("get_AD_Audit_Connection : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    ' Runs after both successful and failed reads; the object or Nothing being
                    ' returned has already been fixed.
                    strDSNConnection = Nothing
                End Try
            End If


            ' Mirrors the SQL Server branch with the MySQL driver: same column order, same one-row
            ' rule and same DBNull handling.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                sql = "Select ID, Name, Description, CredentialID, NetworkAgentID, BaseDN, Hostnames from AD_Audit_Connection where ID = @ID"
                Try

                    Using c As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        c.Open()
                        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, c)
                            cmd.Parameters.AddWithValue("@ID", If(ID, ""))
                            Using da As New MySql.Data.MySqlClient.MySqlDataAdapter
                                da.SelectCommand = cmd
                                da.Fill(strDSNConnection)

                                If Not IsNothing(strDSNConnection.Tables(0)) Then
                                    ' As above, only a single matching row produces a result.
                                    If strDSNConnection.Tables(0).Rows.Count = 1 Then

                                        For Each row As DataRow In strDSNConnection.Tables(0).Rows
                                            If Not IsNothing(row) Then
                                                ' now for each row, we can get the fields stored in columns. 
                                                AD_Audit_Connection.ID = row(0).ToString
                                                If Not IsDBNull(row(1)) Then
                                                    AD_Audit_Connection.Name = row(1).ToString
                                                Else
                                                    AD_Audit_Connection.Name = ""
                                                End If
                                                If Not IsDBNull(row(2)) Then
                                                    AD_Audit_Connection.Description = row(2).ToString
                                                Else
                                                    AD_Audit_Connection.Description = ""
                                                End If
                                                If Not IsDBNull(row(3)) Then
                                                    AD_Audit_Connection.DeviceCredentialID = row(3).ToString
                                                Else
                                                    AD_Audit_Connection.DeviceCredentialID = ""
                                                End If
                                                If Not IsDBNull(row(4)) Then
                                                    ' Same implicit conversion of the raw column value
                                                    ' as in the SQL Server branch.
                                                    AD_Audit_Connection.NetworkAgentID = row(4)
                                                Else
                                                    AD_Audit_Connection.NetworkAgentID = ""
                                                End If
                                                If Not IsDBNull(row(5)) Then
                                                    AD_Audit_Connection.BaseDN = row(5)
                                                Else
                                                    AD_Audit_Connection.BaseDN = ""
                                                End If

                                                If Not IsDBNull(row(6)) Then
                                                    AD_Audit_Connection.Hostnames = row(6).ToString
                                                Else
                                                    AD_Audit_Connection.Hostnames = ""
                                                End If


                                            End If
                                        Next

                                        Return AD_Audit_Connection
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
                    ' Here the failure is only reported when DebugDBClass is set, and only with
                    ' the message, so with debugging off a failed MySQL read looks the same to the
                    ' caller as a missing record.
                    If DebugDBClass Then
                        RaiseEvent LogDBError("get_AD_Audit_Connection", ex.Message)
                    End If
                    Return Nothing
                End Try
            End If

            ' Reached only when the database type is neither MSSQL nor MYSQL.
            Return Nothing


        Catch ex As Exception
            ' The outer catch returns Nothing without raising any event.
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Reads every AD_Audit_Connection row, with no filter and no ORDER BY, so the list order is
    ''' whatever the server returns. An empty table returns Nothing rather than an empty list, and
    ''' so do errors and unrecognised database types.
    ''' </summary>
    Public Function get_AD_Audit_Connections() As List(Of pelbeVel.AD_Audit_Connection)

        Dim sql As String

        Dim strDSNConnection As New DataSet
        Dim Connections As New List(Of pelbeVel.AD_Audit_Connection)

        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Same column order as the single-record query, because rows are again read by
                ' index 0 to 6.
                sql = "Select ID, Name, Description, CredentialID, NetworkAgentID, BaseDN, Hostnames from AD_Audit_Connection"

                Try


                    Using c As New SqlConnection(mConnectionsString)
                        c.Open()
                        Using cmd As New SqlCommand(sql, c)
                            Using da As New SqlDataAdapter
                                da.SelectCommand = cmd
                                da.Fill(strDSNConnection)

                                If Not IsNothing(strDSNConnection.Tables(0)) Then
                                    ' Zero rows return Nothing here, so callers must check for
                                    ' Nothing before they check Count.
                                    If strDSNConnection.Tables(0).Rows.Count > 0 Then

                                        For Each row As DataRow In strDSNConnection.Tables(0).Rows
                                            If Not IsNothing(row) Then
                                                ' A new instance is created for each row so the list
                                                ' entries share no state.
                                                Dim AD_Audit_Connection As New pelbeVel.AD_Audit_Connection
                                                ' now for each row, we can get the fields stored in columns. 
                                                AD_Audit_Connection.ID = row(0).ToString
                                                If Not IsDBNull(row(1)) Then
                                                    AD_Audit_Connection.Name = row(1).ToString
                                                Else
                                                    AD_Audit_Connection.Name = ""
                                                End If
                                                If Not IsDBNull(row(2)) Then
                                                    AD_Audit_Connection.Description = row(2).ToString
                                                Else
                                                    AD_Audit_Connection.Description = ""
                                                End If
                                                If Not IsDBNull(row(3)) Then
                                                    AD_Audit_Connection.DeviceCredentialID = row(3).ToString
                                                Else
                                                    AD_Audit_Connection.DeviceCredentialID = ""
                                                End If
                                                If Not IsDBNull(row(4)) Then
                                                    ' Raw column value assigned through implicit
                                                    ' conversion, as in the single-record read.
                                                    AD_Audit_Connection.NetworkAgentID = row(4)
                                                Else
                                                    AD_Audit_Connection.NetworkAgentID = ""
                                                End If
                                                If Not IsDBNull(row(5)) Then
                                                    AD_Audit_Connection.BaseDN = row(5)
                                                Else
                                                    AD_Audit_Connection.BaseDN = ""
                                                End If

                                                If Not IsDBNull(row(6)) Then
                                                    AD_Audit_Connection.Hostnames = row(6).ToString
                                                Else
                                                    AD_Audit_Connection.Hostnames = ""
                                                End If

                                                ' Rows that are Nothing are skipped, so the list can
                                                ' hold fewer entries than the table has rows.
                                                Connections.Add(AD_Audit_Connection)
                                            End If
                                        Next
                                        Return Connections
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

                    ' Always raised on SQL Server, with the full exception text.
                    RaiseEvent LogDBError("get_AD_Audit_Connections : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    ' Clears the local DataSet after both success and failure; the list already
                    ' returned is not affected.
                    strDSNConnection = Nothing
                End Try
            End If


            ' MySQL version of the same read, with the same column order and the same empty-table
            ' rule.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                sql = "Select ID, Name, Description, CredentialID, NetworkAgentID, BaseDN, Hostnames from AD_Audit_Connection"
                Try

                    Using c As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        c.Open()
                        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, c)
                            Using da As New MySql.Data.MySqlClient.MySqlDataAdapter
                                da.SelectCommand = cmd
                                da.Fill(strDSNConnection)

                                If Not IsNothing(strDSNConnection.Tables(0)) Then
                                    ' As in the SQL Server branch, an empty result gives Nothing.
                                    If strDSNConnection.Tables(0).Rows.Count > 0 Then

                                        For Each row As DataRow In strDSNConnection.Tables(0).Rows
                                            If Not IsNothing(row) Then
                                                Dim AD_Audit_Connection As New pelbeVel.AD_Audit_Connection
                                                ' now for each row, we can get the fields stored in columns. 
                                                AD_Audit_Connection.ID = row(0).ToString
                                                If Not IsDBNull(row(1)) Then
                                                    AD_Audit_Connection.Name = row(1).ToString
                                                Else
                                                    AD_Audit_Connection.Name = ""
                                                End If
                                                If Not IsDBNull(row(2)) Then
                                                    AD_Audit_Connection.Description = row(2).ToString
                                                Else
                                                    AD_Audit_Connection.Description = ""
                                                End If
                                                If Not IsDBNull(row(3)) Then
                                                    AD_Audit_Connection.DeviceCredentialID = row(3).ToString
                                                Else
                                                    AD_Audit_Connection.DeviceCredentialID = ""
                                                End If
                                                If Not IsDBNull(row(4)) Then
                                                    AD_Audit_Connection.NetworkAgentID = row(4)
                                                Else
                                                    AD_Audit_Connection.NetworkAgentID = ""
                                                End If
                                                If Not IsDBNull(row(5)) Then
                                                    AD_Audit_Connection.BaseDN = row(5)
                                                Else
                                                    AD_Audit_Connection.BaseDN = ""
                                                End If

                                                If Not IsDBNull(row(6)) Then
                                                    AD_Audit_Connection.Hostnames = row(6).ToString
                                                Else
                                                    AD_Audit_Connection.Hostnames = ""
                                                End If

                                                Connections.Add(AD_Audit_Connection)
                                            End If
                                        Next
                                        Return Connections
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
                    ' Raised only when DebugDBClass is set, so with debugging off a failed MySQL
                    ' read and an empty table both come back as Nothing with no event.
                    If DebugDBClass Then
                        RaiseEvent LogDBError("get_AD_Audit_Connections", ex.Message)
                    End If
                    Return Nothing
                End Try
            End If

            ' Reached only for a database type other than MSSQL or MYSQL.
            Return Nothing


        Catch ex As Exception
            ' Any error outside the inner Try blocks also ends as a silent Nothing.
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Deletes the record with the given ID and reports success whenever the statement runs without
    ''' an exception. It branches on SelectedDatabaseType, not mDBDatabaseType, and for any other
    ''' value the function ends without a Return and yields Nothing.
    ''' </summary>
    Public Function delete_AD_Audit_Connection(ID As String) As ActionResult
        Dim sql As String

        Dim retval As New ActionResult

        Try
            ' Nothing or an empty ID is rejected before any connection is opened.
            If String.IsNullOrEmpty(ID) Then
                retval.Status = False
                retval.StatusText = "No AD_Audit_ConnectionID supplied"
                Return retval
            End If


            If SelectedDatabaseType = DatabaseType.MSSQL Then

                ' The ID is bound as a parameter, so its text is never pasted into the SQL.
                sql = "Delete from AD_Audit_Connection where ID = @ID"
                Try

                    Using c As New SqlConnection(mConnectionsString)
                        c.Open()

                        Using command As New SqlCommand(sql, c)
                            command.Parameters.AddWithValue("@ID", ID)
                            ' The affected-row count from ExecuteNonQuery is discarded. For
                            ' example, deleting an ID that matches no row still returns Status
                            ' True with the "Deleted ... Successfully" text.
                            command.ExecuteNonQuery()
                        End Using


                    End Using
                    retval.Status = True
                    ' The success text repeats the ID the caller passed in.
                    retval.StatusText = "Deleted AD_Audit_Connecction with " + ID + " Successfully"
                    Return retval
                Catch ex As Exception
                    ' On SQL Server the event is always raised; on MySQL only with DebugDBClass.
                    ' In both, StatusText carries the exception message for the caller.
                    RaiseEvent LogDBError("delete_AD_Audit_Connection : Delete data failed ", ex.Message)
                    retval.StatusText = "Delete_AD_Audit_Connecction " & ex.Message
                    retval.Status = False
                    Return retval
                End Try

            End If

            If SelectedDatabaseType = DatabaseType.MYSQL Then

                sql = "Delete from AD_Audit_Connection where ID = @ID"
                Try

                    Using c As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        c.Open()

                        Using command As New MySql.Data.MySqlClient.MySqlCommand(sql, c)
                            command.Parameters.AddWithValue("@ID", ID)
                            ' As on SQL Server, the number of deleted rows is not checked.
                            command.ExecuteNonQuery()
                        End Using


                    End Using
                    retval.Status = True
                    retval.StatusText = "Deleted AD_Audit_Connecction with " + ID + " Successfully"
                    Return retval
                Catch ex As Exception
                    ' Only reported when DebugDBClass is set, while StatusText still carries the
                    ' message either way.
                    If DebugDBClass Then
                        RaiseEvent LogDBError("delete_AD_Audit_Connection", ex.Message)
                    End If
                    retval.StatusText = "Delete_AD_Audit_Connecction " & ex.Message
                    retval.Status = False
                    Return retval
                End Try
            End If
        Catch ex As Exception
            ' Catches errors raised outside the inner Try blocks and returns them as a failed
            ' ActionResult instead of throwing.
            retval.StatusText = "delete_AD_Audit_Connection " & ex.Message
            retval.Status = False
            Return retval
        End Try

    End Function


End Class
