' Opens the logging database connection for SQL Server or MySQL, keeps per-minute write and queue
' statistics, and spools queue items to XML files so they can be replayed into the in-memory queue
' later. InitDB has to run first: it stores the credentials, server ID and mConnectionsString that
' the statistics queries and the per-call connections reuse. dbStatsTimerElapsed runs an endless
' loop that, under a lock on dbStats, moves the per-minute counters into arrays indexed by minute
' of the hour, which the two getters hand out. WriteDBQueueDataToFileQueue writes one .dbtr file
' per item, and checkDBFileQueueCount resets the replay position. PutDBFileQueueDataToQueue then
' walks GlobalReturnFiles from GlobalReturnFilesCounter, queueing and deleting each file it can
' read.
Imports System.IO
Imports System.Runtime.InteropServices
Imports pelbeVel
Imports System.Xml.Serialization
Imports System.Text
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Partial Public Class LogDB
    Implements mdInterface.LogDbClass




    ''' <summary>
    ''' Returns True once the connection for the chosen type is open and False if anything throws; a
    ''' type that is neither MSSQL nor MYSQL skips both branches and returns the Boolean default,
    ''' False.
    ''' </summary>
    Public Overloads Function InitDB(dbUsername As String, dbPassword As String, dbDSN As String, dbDatabaseName As String, UsedDataBaseType As DatabaseType, ServerID As String) As Boolean
        'Create Database connection 
        Try

            ' These fields outlive the call: mConnectionsString and mServerID are read later by
            ' the statistics and per-call query methods.
            mDBUsername = dbUsername
            mDBPassword = dbPassword
            mDBServername = dbDSN
            mDBDatabaseName = dbDatabaseName
            mDBDatabaseType = UsedDataBaseType
            mServerID = ServerID
            SelectedDatabaseType = UsedDataBaseType
            If SelectedDatabaseType = DatabaseType.MSSQL Then
                If IsNothing(ConnEvents) Then
                    ConnEvents = New SqlClient.SqlConnection
                End If
                ' An open SqlConnection refuses a new ConnectionString, so an already open
                ' connection is closed before the string is set again.
                If ConnEvents.State = ConnectionState.Open Then

                    ConnEvents.Close()
                    Try


                        ' The SQL Server string keeps a pool of 10 to 100 connections and waits up
                        ' to 120 seconds to connect.
                        mConnectionsString = "user id=" & dbUsername & ";" & "password=" & dbPassword & ";initial catalog=" & dbDatabaseName & ";data source=" & dbDSN & ";Connect Timeout=120;min pool size=10;max pool size=100"
                        ConnEvents.ConnectionString = "user id=" & dbUsername & ";" & "password=" & dbPassword & ";initial catalog=" & dbDatabaseName & ";data source=" & dbDSN & ";Connect Timeout=120;min pool size=10;max pool size=100"
                        DebugEventlog.WriteEntry("Error in INITDB, have closed the DB Connection before retry connect. ", EventLogEntryType.Information)
                    Catch ex As Exception

                    End Try

                Else
                    mConnectionsString = "user id=" & dbUsername & ";" & "password=" & dbPassword & ";initial catalog=" & dbDatabaseName & ";data source=" & dbDSN & ";Connect Timeout=120;min pool size=10;max pool size=100"
                    ConnEvents.ConnectionString = "user id=" & dbUsername & ";" & "password=" & dbPassword & ";initial catalog=" & dbDatabaseName & ";data source=" & dbDSN & ";Connect Timeout=120;min pool size=10;max pool size=100"
                End If
                ' Removing the handler before adding it means repeated InitDB calls leave exactly
                ' one StateChange subscription.
                RemoveHandler ConnEvents.StateChange, AddressOf DBStateChanged
                AddHandler ConnEvents.StateChange, AddressOf DBStateChanged
                ConnEvents.Open()
                ' This flag is what ConnectionStatus reports.
                mDBConnectionState = True
                Try
                    DebugEventlog.WriteEntry("Connected to " & dbDatabaseName, EventLogEntryType.SuccessAudit)
                    ' The password is masked by replacing the exact "password=...;" text, so the
                    ' logged string never shows it as typed.
                    DebugEventlog.WriteEntry("Connected with " & mConnectionsString.Replace("password=" & dbPassword & ";", "password=*****;"), EventLogEntryType.Information)
                Catch ex As Exception

                End Try
                Return True
            ElseIf SelectedDatabaseType = DatabaseType.MYSQL Then
                If IsNothing(MySqlEvents) Then
                    MySqlEvents = New MySql.Data.MySqlClient.MySqlConnection
                End If
                ' As with SQL Server, an open MySQL connection is closed first so the connection
                ' string can be replaced and the connection reopened.
                If MySqlEvents.State = ConnectionState.Open Then
                    MySqlEvents.Close()
                    Try
                        DebugEventlog.WriteEntry("Error in INITDB, have closed the DB Connection before retry connect. ", EventLogEntryType.Warning)
                        RaiseEvent LogDBError("InitDb - Mysql - Openstate", "Error in INITDB have closed the DB Connection before retry connect. ")
                    Catch ex As Exception

                    End Try

                End If
                ' The MySQL string uses a 300 second timeout and allows batches: the alert, event and
                ' insert-id commands send several statements in one command.
                mConnectionsString = "user id=" & dbUsername & ";" & "password=" & dbPassword & ";initial catalog=" & dbDatabaseName & ";data source=" & dbDSN & ";Connect Timeout=300; Pooling =true; Max Pool Size=100; Allow Batch = true"
                MySqlEvents.ConnectionString = mConnectionsString
                MySqlEvents.Open()

                mDBConnectionState = True
                Try
                    DebugEventlog.WriteEntry("Connected to " & dbDatabaseName, EventLogEntryType.SuccessAudit)
                    DebugEventlog.WriteEntry("Connected with " & mConnectionsString.Replace("password=" & dbPassword & ";", "password=*****;"), EventLogEntryType.Information)
                Catch ex As Exception

                End Try
                ' This event fires on success too, carrying the masked connection string, so
                ' listeners on LogDBError also see normal MySQL connects.
                RaiseEvent LogDBError("InitDb - Mysql ", "ConnStr.: " & mConnectionsString.Replace("password=" & dbPassword & ";", "password=*****;"))
                Return True

            End If

        Catch ex As Exception
            ' Any failure in either branch, including a failed Open, lands here.
            RaiseEvent LogDBError("InitDB - arConnectiong to Database", ex.Message)
            Try
                DebugEventlog.WriteEntry("Error in INITDB, when connecting to Database " & ex.Message)
            Catch ex1 As Exception

            End Try

            mDBConnectionState = False
            ' The failed connect is marked by clearing the connection flag and setting
            ' DBRetryConnectionState.
            DBRetryConnectionState = True
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Receives StateChange events from ConnEvents, wired up in InitDB, and treats Broken or Closed
    ''' as the disconnected states.
    ''' </summary>
    Sub DBStateChanged(sender As Object, e As StateChangeEventArgs)
        Try
            Dim Status As Boolean = e.CurrentState = ConnectionState.Broken Or e.CurrentState = ConnectionState.Closed
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reports the flag InitDB sets; assigning to the property has no effect because the setter
    ''' stores nothing.
    ''' </summary>
    Public Property ConnectionStatus As Boolean
        Get
            Return mDBConnectionState
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Never returns unless an exception escapes the loop, so the caller has to run it on a thread
    ''' of its own.
    ''' </summary>
    Public Sub dbStatsTimerElapsed()

        Try
            Do While (True)

                ' Minute of the hour, 0 to 59, picks the slot; both arrays therefore need at least
                ' 60 elements, and each slot is overwritten an hour later.
                Dim currentMinutes = DateTime.Now.Minute
                Dim minuteWrites, minuteQueued As Long
                ' Reading and zeroing the counters happen together under the same lock the getters
                ' take, and the database writes come after the lock so a slow write never holds
                ' it.
                SyncLock dbStats
                    minuteWrites = dbStatsWritesPrMinutes
                    minuteQueued = dbQueueBufferPrMinutes
                    dbStatsWritesPrMinutes = 0
                    dbQueueBufferPrMinutes = 0
                    dbStats(currentMinutes) = minuteWrites
                    dbQueueBufferStats(currentMinutes) = minuteQueued
                End SyncLock

                WriteDataStatisticsToDB(DateToUtc(DateTime.Now.Month, DateTime.Now.Day, DateTime.Now.ToShortTimeString, DateTime.Now.Year), mServerID, minuteWrites)
                WriteDBQueueBufferStatisticsToDB(DateToUtc(DateTime.Now.Month, DateTime.Now.Day, DateTime.Now.ToShortTimeString, DateTime.Now.Year), mServerID, minuteQueued)
                ' Each pass takes 60 seconds plus the time of the two writes, so minutes drift: if
                ' the writes take 2 seconds, after 30 passes one minute's slot is skipped.
                Threading.Thread.Sleep(60000)
            Loop
        Catch ex As Exception
            RaiseEvent LogDBError("dbStatsTimerElapsed ", ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Returns the live array itself, so the caller sees later updates; the lock only covers
    ''' handing out the reference.
    ''' </summary>
    Public Function getdbStatistics() As System.Array
        Try
            SyncLock dbStats
                Return dbStats
            End SyncLock
        Catch ex As Exception
            RaiseEvent LogDBError("getDBStatistics ", ex.Message)
            Return Nothing

        End Try
    End Function

    Public Function getdbQueueBufferStats() As System.Array
        Try
            ' Locks dbStats rather than dbQueueBufferStats because dbStats is the lock the timer
            ' loop takes when it fills both arrays.
            SyncLock dbStats
                Return dbQueueBufferStats
            End SyncLock
        Catch ex As Exception
            RaiseEvent LogDBError("getDBQueueBufferStats ", ex.Message)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Returns False when the file is absent or the delete throws, for example when the file is
    ''' locked, and True after a successful delete.
    ''' </summary>
    Private Function DeleteDBQueueDataFile(DBQueueFilename As String) As Boolean
        Try
            Dim fileInfo As New FileInfo(DBQueueFilename)
            If fileInfo.Exists Then
                fileInfo.Delete()
            Else
                If DebugDBClass Then RaiseEvent LogDBError("DeleteDBQueueDataFile", "could not find file")
                Return False
            End If
            If DebugDBClass Then RaiseEvent LogDBError("DeleteDBQueueDataFile", "Deleted file " & DBQueueFilename)

            Return True
        Catch ex As Exception
            RaiseEvent LogDBError("DeleteDBQueueDataFile", ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Replays one batch of spooled files, of at most mDBQueueFileDataCounter items, from the file
    ''' list in GlobalReturnFiles into the in-memory queue.
    ''' </summary>
    Private Sub PutDBFileQueueDataToQueue(FileFolder As String)
        Dim files As String()
        Dim index As Integer = 0
        Dim ToContinue As Integer = CInt(mDBQueueFileDataCounter)
        If DebugDBClass Then RaiseEvent LogDBError("PutDBFileQueueDataToQueue Called", ToContinue)
        Try
            If Directory.Exists(FileFolder) Then
                files = GlobalReturnFiles
                index = GlobalReturnFilesCounter
                If DebugDBClass Then RaiseEvent LogDBError("PutDBFileQueueDataToQueue counter info ", files.Length & " " & index)
                If GlobalReturnFiles.GetUpperBound(0) - GlobalReturnFileCounter >= ToContinue Then
                    ' Full-batch branch: reads exactly ToContinue files starting at the current
                    ' position.
                    For index = GlobalReturnFilesCounter To (GlobalReturnFilesCounter + (ToContinue - 1))
                        If DebugDBClass Then RaiseEvent LogDBError("PutDBFileQueueDataToQueue before reading queuedata ", index)
                        Dim QueueData As New pelbeVel.DbQueueData

                        ' ReadDBQueueDataFromFileQueue returns Nothing for an unreadable file and
                        ' removes that file itself, so only readable items reach the queue.
                        QueueData = ReadDBQueueDataFromFileQueue(files.GetValue(index))
                        'now put it in the memory queue 
                        If Not IsNothing(QueueData) Then
                            PutToDBQueue(QueueData)
                            If DebugDBClass Then RaiseEvent LogDBError("PutDBFileQueueDataToQueue in", "Trying to delete " & files.GetValue(index) & " filenr " & index)

                            ' The file is deleted only after its item is in the memory queue, so a
                            ' stop between the two steps leaves the file to be replayed again.
                            DeleteDBQueueDataFile(files.GetValue(index))
                            QueueData = Nothing
                        Else
                            If DebugDBClass Then RaiseEvent LogDBError("PutDBFileQueueDataToQueue could not read queuedata ", index)
                        End If
                    Next
                Else
                    ' Remaining-files branch: reads from the current position through the last
                    ' file in the list.
                    For index = GlobalReturnFilesCounter To files.GetUpperBound(0)
                        Dim QueueData As New pelbeVel.DbQueueData

                        QueueData = ReadDBQueueDataFromFileQueue(files.GetValue(index))
                        'now put it in the memory queue 
                        If Not IsNothing(QueueData) Then
                            PutToDBQueue(QueueData)
                            If DebugDBClass Then RaiseEvent LogDBError("PutDBFileQueueDataToQueue in", "Trying to delete " & files.GetValue(index) & " filenr " & index)

                            DeleteDBQueueDataFile(files.GetValue(index))
                            QueueData = Nothing
                        Else
                            If DebugDBClass Then RaiseEvent LogDBError("PutDBFileQueueDataToQueue could not read queuedata ", index)
                        End If
                    Next

                End If


                ' After a For loop the variable holds one past its last value, so the counter
                ' points at the next unread file; with a counter of 0 and a batch of 5, files 0 to
                ' 4 are read and the counter becomes 5.
                GlobalReturnFilesCounter = index
            End If

        Catch ex As Exception
            ' When an exception ends the batch, the counter is not advanced, and the error is only
            ' reported with DebugDBClass on.
            If DebugDBClass Then RaiseEvent LogDBError("PutDBFileQueueDataToQueue", ex.Message & " Icountfiles " & ToContinue & " Global counter " & GlobalReturnFilesCounter)

        End Try

    End Sub

    ''' <summary>
    ''' Each item goes to its own file named by a fresh GUID with the .dbtr extension, which is the
    ''' pattern checkDBFileQueueCount counts.
    ''' </summary>
    Private Sub WriteDBQueueDataToFileQueue(QueueData As pelbeVel.DbQueueData)
        Dim serializer As New XmlSerializer(GetType(DbQueueData))
        Dim fileguid As String
        Try
            fileguid = getGuid.ToString

            ' FileMode.Create makes the file before the null check, so a Nothing item still leaves
            ' an empty .dbtr file; reading it later fails to deserialize and the reader deletes
            ' it.
            Using stream As New FileStream(mDBFileQueueFolder & "/" & fileguid & ".dbtr", FileMode.Create)
                If Not IsNothing(QueueData) Then
                    serializer.Serialize(stream, QueueData)
                Else
                    If DebugDBClass Then RaiseEvent LogDBError("WriteDBQueueDataToFileQueue Quedata is ", "Nothing")
                End If

            End Using
        Catch ex As Exception
            RaiseEvent LogDBError("WriteDBQueueDataToFileQueue", ex.Message)

        Finally
            serializer = Nothing
            fileguid = Nothing
        End Try

        Return
    End Sub

    ''' <summary>
    ''' Deserializes one spooled item; the Finally block clears data only after the Return value has
    ''' been taken, so the caller still receives it.
    ''' </summary>
    Private Function ReadDBQueueDataFromFileQueue(DBQueueFilename As String) As DbQueueData
        Dim serializer As New XmlSerializer(GetType(DbQueueData))
        Dim data As DbQueueData
        Try

            Using stream As New FileStream(DBQueueFilename, FileMode.Open)

                ' Deserialize returns Object, which is converted to DbQueueData on assignment.
                data = serializer.Deserialize(stream)
            End Using
            ' A Nothing result deletes the file only when DebugDBClass is on; otherwise the file
            ' stays and Nothing is returned.
            If IsNothing(data) AndAlso DebugDBClass Then
                RaiseEvent LogDBError("ReadDBQueueDataFromFileQueue Data is ", "nothing deleting file !!!")
                DeleteDBQueueDataFile(DBQueueFilename)
            End If
            Return data
        Catch ex As Exception
            ' An unreadable or corrupt file is deleted before the error is raised, so it is
            ' dropped rather than retried on every replay.
            DeleteDBQueueDataFile(DBQueueFilename)
            RaiseEvent LogDBError("ReadDBQueueDataToFileQueue", ex.Message)
            Return Nothing
        Finally
            serializer = Nothing
            data = Nothing
        End Try

    End Function

    ''' <summary>
    ''' On an exception the function returns the Integer default, 0, so callers see an empty queue.
    ''' </summary>
    Public Function checkDBFileQueueCount() As Integer
        Try
            ' getFileCount lists the folder afresh, so replay starts again at its first file.
            GlobalReturnFilesCounter = 0
            Return getFileCount(mDBFileQueueFolder, "*.dbtr")
        Catch ex As Exception
            RaiseEvent LogDBError("checkDBFileQueueCount", ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Queries through the SQL Server connection ConnEvents, or for MySQL on its own
    ''' connection. A Nothing device is sent as an empty string.
    ''' </summary>
    Public Function getFirstStatsDataEntry(ByVal device As String) As String
        ' Result values: the earliest timecollected for the device, an empty string when it has no
        ' rows, and Nothing when the query fails.
        Dim dataset As New DataSet
        Try
            ' The device goes in as a parameter, not spliced into the SQL text.
            Dim strSql = "SELECT min(timecollected) from srcdststats where device = @device"
            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' MySQL gets a short-lived connection from the stored string, which Fill opens and
                ' the Using block disposes.
                Using MyConn As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                    Dim MyCmd As New MySql.Data.MySqlClient.MySqlCommand(strSql, MyConn)
                    MyCmd.Parameters.AddWithValue("@device", If(device, ""))
                    MyCmd.CommandTimeout = 120
                    Dim MyDa As New MySql.Data.MySqlClient.MySqlDataAdapter(MyCmd)
                    MyDa.Fill(dataset)
                End Using
            Else
            ' On the shared ConnEvents, Fill opens the connection if it is closed and closes it
            ' again afterwards, but leaves an already open connection open.
            Dim cmd = New SqlCommand(strSql, ConnEvents)
            cmd.Parameters.AddWithValue("@device", If(device, ""))
            Dim da = New SqlDataAdapter
            da.SelectCommand = cmd
            da.SelectCommand.CommandTimeout = 120
            da.Fill(dataset)
            End If
            ' MIN over no matching rows still yields one row holding NULL, so the DBNull test is
            ' what separates "no data" from a real value.
            If dataset.Tables(0).Rows.Count > 0 AndAlso Not IsDBNull(dataset.Tables(0).Rows(0).Item(0)) Then
                Return dataset.Tables(0).Rows(0).Item(0)
            End If
            Return ""
        Catch ex As Exception
            ' Errors are reported only with DebugDBClass on.
            If DebugDBClass Then RaiseEvent LogDBError("GetEventProperties", ex.Message)
            dataset = Nothing
            Return Nothing
        Finally
            dataset = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Recomputes today's counters into statisticstoday with one statement batch on a fresh
    ''' connection; an unknown database type returns the default False.
    ''' </summary>
    Public Function UpdateDServerStatistics() As Boolean
        Dim strSQL As New StringBuilder
        Try
            ' Today spans local midnight to 23:59:59, turned into epoch numbers by DateToUtc and
            ' placed directly in the SQL as numeric bounds.
            Dim EpochStartToday = DateToUtc(DateTime.Now.Month, DateTime.Now.Day, "00:00:00", DateTime.Now.Year)
            Dim EpochEndToday = DateToUtc(DateTime.Now.Month, DateTime.Now.Day, "23:59:59", DateTime.Now.Year)
            If SelectedDatabaseType = DatabaseType.MSSQL Then
                ' The SQL Server batch fills T-SQL variables with the counts first and then sets
                ' them all in a single update.
                strSQL.Append("Declare @Statscount as bigint")
                strSQL.Append(vbNewLine)
                strSQL.Append("Declare @Forensicscount as bigint")
                strSQL.Append(vbNewLine)
                strSQL.Append("Declare @Alertcount as bigint")
                strSQL.Append(vbNewLine)
                strSQL.Append("Declare @AlertClosed as bigint")
                strSQL.Append(vbNewLine)
                strSQL.Append("Declare @AlertCreated as bigint")
                strSQL.Append(vbNewLine)
                strSQL.Append("select @Statscount=count(timecollected) from srcdststats where timecollected between " & EpochStartToday & " and " & EpochEndToday)
                strSQL.Append(vbNewLine)
                strSQL.Append("select @Forensicscount=count(timecollected) from srcdstforensics where timecollected between " & EpochStartToday & " and " & EpochEndToday)
                strSQL.Append(vbNewLine)
                strSQL.Append("Select @AlertClosed=count(timeresolved) from alerts where timeresolved between " & EpochStartToday & " and " & EpochEndToday & " and resolution = 255")
                strSQL.Append(vbNewLine)
                strSQL.Append("Select @AlertCreated=count(timecollected) from alerts where timecollected between " & EpochStartToday & " and " & EpochEndToday)
                strSQL.Append(vbNewLine)
                strSQL.Append("Select @Alertcount=count(timecollected) from alerts where resolution < 250")
                strSQL.Append(vbNewLine)
                ' The update has no WHERE clause, so every row of statisticstoday gets the same
                ' values; Alertstoday holds alerts with resolution below 250, and OpenAlerts holds
                ' alerts collected today.
                strSQL.Append("update statisticstoday with (ROWLOCK) set Alertstoday = @Alertcount, ClosedAlertsToday = @AlertClosed, OpenAlerts = @AlertCreated, StatisticsToday = @Statscount, ForensicsToday = @Forensicscount")
                strSQL.Append(vbNewLine)

                Try
                    ' A separate connection built from mConnectionsString is used here, so the
                    ' shared ConnEvents is never busy with this batch.
                    Using connection As New SqlConnection(mConnectionsString)
                        connection.Open()
                        Using cmd As New SqlCommand(strSQL.ToString(), connection)
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("UpdateDServerStatistics : reading data failed ", ex.ToString)
                    Return False
                End Try


            ElseIf SelectedDatabaseType = DatabaseType.MYSQL Then
                ' The MySQL form sets every column through subqueries in one update, using
                ' timecreated and the StatsToday column where the SQL Server batch uses
                ' timecollected and StatisticsToday.
                strSQL.Append("update(statisticstoday)")
                strSQL.Append(vbNewLine)
                strSQL.Append("set Alertstoday = (Select count(timecreated) from alerts where resolution < 250)")
                strSQL.Append(vbNewLine)
                strSQL.Append(", ClosedAlertsToday = (Select count(timeresolved) from alerts where timeresolved between " & EpochStartToday & " and " & EpochEndToday & " and resolution = 255)")
                strSQL.Append(vbNewLine)
                strSQL.Append(", OpenAlerts = (Select count(timecreated) from alerts where timecreated between " & EpochStartToday & " and " & EpochEndToday & ")")
                strSQL.Append(vbNewLine)
                strSQL.Append(", StatsToday = (select count(timecollected) from srcdststats where timecollected between " & EpochStartToday & " and " & EpochEndToday & ")")
                strSQL.Append(vbNewLine)
                strSQL.Append(", ForensicsToday =(select count(timecollected) from srcdstforensics where timecollected between " & EpochStartToday & " and " & EpochEndToday & ");")
                strSQL.Append(vbNewLine)
                Try
                    Using connection As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        connection.Open()
                        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(strSQL.ToString(), connection)
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' MySQL failures are reported only with DebugDBClass on, unlike the SQL Server
                    ' branch, which always reports.
                    If DebugDBClass Then RaiseEvent LogDBError("UpdateDServerStatistics", ex.Message)
                    Return False
                End Try
            End If
        Catch ex As Exception
            ' Failures outside the inner Try blocks, such as in DateToUtc, return False without
            ' raising an event.
            Return False
        Finally
            strSQL = Nothing
        End Try
    End Function

End Class
