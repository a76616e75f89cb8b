' Moves queued log entries into a SQL Server or MySQL database, spills them to a file queue when
' the connection is down, and reads and edits the updatepaths table. A queue timer calls
' writetimerlog, which pauses that timer and runs dbWriteLogThread. That method drains DbQueue in
' capped passes; when a write fails the entry goes back into the queue, and when there is no
' connection it goes to the file queue. A second timer runs dbFileLogDataThread on a new thread,
' which stores the file-queue count in mFileQueueCount and lets StartFileQueueWriteThread start
' one writer at a time, guarded by mFileQueueWriteDataThreadState. The database methods pick a
' provider from mDBDatabaseType (or SelectedDatabaseType), open a new connection per call, raise
' LogDBError on failure and return False, "" or Nothing instead of throwing.
Imports mdInterface
Imports PelbeVel.FG_IO_AccessFile
Imports PelbeVel.FGEncryption
Imports PelbeVel.FGSettings
Imports System.IO
Imports PelbeVel
Imports MySql.Data.MySqlClient

Partial Public Class LogDB
    Implements LogDbClass

    'Variables

    Public Sub writetimerlog(State As Object)
        ' The order matters: the file-queue writer check runs first, because the call that follows
        ' does not return during normal running.
        Try
            StartFileQueueWriteThread()

            ' Stops the queue timer so that no second callback enters while this one is looping.
            ' The Finally block in dbWriteLogThread re-arms it with mQueueTimerInterval once that
            ' loop ends.
            dbQueueTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)


            ' Blocks this timer callback for as long as the loop runs, and the loop ends only
            ' through an exception.
            dbWriteLogThread()

        Catch ex As Exception
            If DebugDBClass = True Then
                RaiseEvent LogDBError("writetimerlog ", ex.ToString)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Called by writetimerlog and after each count of the file queue (dbFileLogDataThread).
    ''' </summary>
    Private Sub StartFileQueueWriteThread()
            ' The count is written by dbFileLogDataThread from checkDBFileQueueCount, so a zero or
            ' negative value means there is nothing on disk to replay.
            If mFileQueueCount > 0 Then
                If DebugDBClass = True Then
                    RaiseEvent LogDBError("writetimerlog show mfilequeuecount ", mFileQueueCount)
                End If

                ' A writer starts only while the database is reachable and no earlier writer is
                ' still marked as running. dbFileQueueLogWriteDataThread clears the flag again
                ' after PutDBFileQueueDataToQueue returns.
                If mDBConnectionState = True AndAlso mFileQueueWriteDataThreadState = False Then
                    mFileQueueWriteDataThreadState = True

                    ' Counts the writer threads started over the object's lifetime. Nothing in
                    ' this method reads it back.
                    FileQueueWriteDataThreadCounter += 1

                    dblogFileQueueWriteDataThread = New System.Threading.Thread(dblogFileQueueWriteDataThreadStart)
                    dblogFileQueueWriteDataThread.IsBackground = True
                    dblogFileQueueWriteDataThread.Name = "dblogFileQueueWroteDataThreadStart"
                    ' The apartment state has to be set before Start, because a thread that has
                    ' started can no longer change it.
                    dblogFileQueueWriteDataThread.SetApartmentState(Threading.ApartmentState.MTA)
                    dblogFileQueueWriteDataThread.Start()
                End If

            End If
    End Sub

    ''' <summary>
    ''' Long-running drain loop for DbQueue. It is entered from writetimerlog on the timer thread,
    ''' and after each pass it sleeps mQueueTimerInterval milliseconds before the next.
    ''' </summary>
    Public Sub dbWriteLogThread()
        Dim dbDataValue As New PelbeVel.DbQueueData

        Dim DbQueueIdx As Integer
        Dim queuecount As Integer
        Dim starttid As String = Nothing
        Dim stoptid As String = Nothing

        Try
            ' The Do has no exit condition. Only an exception leaves it, and that path always
            ' reaches the Finally block, which restarts the queue timer.
            Do
                ' Each pass runs while holding the monitor on dblogFileThreadStart, and the
                ' monitor is released before the sleep. Other code that locks the same object can
                ' therefore only get in between passes.
                Threading.Monitor.Enter(dblogFileThreadStart)
                SyncLock DbQueue
                    queuecount = DbQueue.Count
                    ' Publishes the current backlog before any work is done. The For loop later
                    ' updates it again for each entry it takes.
                    _DBQueueCount.RawValue = queuecount
                End SyncLock

                dbQueueBufferPrMinutes = queuecount
                If debuglogFileQueueDataThread = True Then
                    starttid = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss.fff")
                End If

                If queuecount > 0 Then

                    If DebugDBClass = True Then
                        Try
                            RaiseEvent LogDBError("dbWriteLogThread ", "Loglines in Queue " & queuecount & " Started " & starttid)
                        Catch ex As Exception

                        End Try

                    End If

                    ' Caps a pass at _QueueCounter entries. Example: with 500 entries queued and
                    ' _QueueCounter = 200, this pass takes 200 and the other 300 wait one sleep
                    ' interval for the next pass.
                    If queuecount > _QueueCounter Then
                        queuecount = _QueueCounter
                    End If
                    If DebugDBClass = True Then
                        Try
                            RaiseEvent LogDBError("dbWriteLogThread ", "Loglines sent to DB " & queuecount & " Started " & starttid)
                        Catch ex As Exception

                        End Try

                    End If

                    ' The iteration count is fixed before the loop starts. If other code empties
                    ' DbQueue sooner, Exit For ends the pass early instead of dequeuing from an
                    ' empty queue.
                    For DbQueueIdx = 1 To queuecount
                        SyncLock DbQueue
                            _DBQueueCount.RawValue = DbQueue.Count
                            If DbQueue.Count > 0 Then
                                ' DirectCast throws if an item is not a DbQueueData. That
                                ' exception reaches the outer Catch and ends the whole drain loop.
                                dbDataValue = DirectCast(DbQueue.Dequeue, PelbeVel.DbQueueData)
                            Else
                                Exit For
                            End If
                        End SyncLock

                        ' mDBConnectionState is checked for each entry, so a connection drop
                        ' partway through affects the rest of that pass. When it is False, the
                        ' dequeued entry goes to the file queue (a .dbtr file in DBFileQueueFolder).
                        If mDBConnectionState = True Then
                            'Write to db Here
                            If Not DbWriteAlertWithEventLog(dbDataValue, ConnEvents) = True Then
                                ' A failed write never drops the entry: both branches below add it
                                ' back at the tail of DbQueue. Example: with queue A, B, C and a
                                ' failure on A, the order becomes B, C, A, so A is tried again
                                ' within the same pass only if the cap leaves room.
                                RaiseEvent LogDBError("dbWriteLogThread ", "QueueWriteState = False")
                                ' Only the first failure sets mDBRetryConnectionState and logs the
                                ' re-queue. Later failures just re-queue the entry while the flag
                                ' is still True.
                                If mDBRetryConnectionState = False Then
                                    mDBRetryConnectionState = True
                                    SyncLock DbQueue
                                        DbQueue.Enqueue(dbDataValue)
                                    End SyncLock
                                    RaiseEvent LogDBError("dbWriteLogThread ", "Write data to queue again")

                                ElseIf mDBRetryConnectionState = True Then
                                    SyncLock DbQueue
                                        DbQueue.Enqueue(dbDataValue)
                                    End SyncLock

                                End If
                            End If
                        Else
                            'No connection
                            WriteDBQueueDataToFileQueue(dbDataValue)
                            ' Raises the retry flag and logs for each entry that is diverted to
                            ' the file queue while the connection state stays False.
                            If mDBConnectionState = False Then
                                If mDBRetryConnectionState = False Then
                                    mDBRetryConnectionState = True
                                End If
                                RaiseEvent LogDBError("dbWriteLogThread ", "mDbConnectionState = false")
                            End If
                        End If
                        dbDataValue = Nothing
                    Next

                    If debuglogFileQueueDataThread = True Then
                        stoptid = DateTime.Now.ToString("MM-dd-yyyy HH:mm:ss.fff")
                    End If


                    If DebugDBClass = True Then
                        Try
                            RaiseEvent LogDBError("dbWriteLogThread End ", " Ended " & stoptid)
                        Catch ex As Exception

                        End Try

                    End If

                End If

                Threading.Monitor.Exit(dblogFileThreadStart)

                ' Thread.Sleep takes milliseconds, so the same mQueueTimerInterval value sets both
                ' the gap between passes and the timer period restored in the Finally block.
                Threading.Thread.Sleep(mQueueTimerInterval)
            Loop
        Catch ex As Exception
            If DebugDBClass = True Then
                RaiseEvent LogDBError("dbWriteLogThread - Error ", ex.ToString)
            End If
            Exit Sub
        Finally
            ' The timer is restarted only after an exception ends the loop, with the interval as
            ' both due time and period, so writetimerlog can start a new drain loop.
            If Not IsNothing(dbQueueTimer) Then

                dbQueueTimer.Change(mQueueTimerInterval, mQueueTimerInterval)

            End If
        End Try
    End Sub

    ''' <summary>
    ''' Timer callback. Each tick starts a new background thread from dblogFileQueueDataThreadStart,
    ''' and any failure to start it is ignored.
    ''' </summary>
    Public Sub dbCheckFileLogDataTimer(State As Object)
        Try
            ' The field is overwritten on every tick, so StopCheckFileLogData can only reach the
            ' thread started by the most recent tick.
            dblogFileQueueDataThread = New System.Threading.Thread(dblogFileQueueDataThreadStart)
            dblogFileQueueDataThread.IsBackground = True
            dblogFileQueueDataThread.Name = "dblogFileQueueDataThreadStart"
            dblogFileQueueDataThread.SetApartmentState(System.Threading.ApartmentState.MTA)
            dblogFileQueueDataThread.Start()
        Catch ex As Exception

        End Try

    End Sub

    Public Sub StopCheckFileLogData()
        Try

            ' Abort is skipped when the thread has already stopped or a stop was requested. Any
            ' exception, including a Nothing field before the first tick, is swallowed.
            If Not (dblogFileQueueDataThread.ThreadState = Threading.ThreadState.Stopped Or dblogFileQueueDataThread.ThreadState = Threading.ThreadState.StopRequested) Then
                dblogFileQueueDataThread.Abort()

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Refreshes mFileQueueCount from checkDBFileQueueCount and then immediately gives
    ''' StartFileQueueWriteThread a chance to start a writer. The timing is recorded only when
    ''' debuglogFileQueueDataThread is set.
    ''' </summary>
    Public Sub dbFileLogDataThread()
        Dim logstart As System.DateTime
        Dim logstop As System.DateTime
        Dim logfilequeuecount As Integer
        Dim logtidksekunder As String

        Try

            If debuglogFileQueueDataThread = True Then
                logstart = DateTime.Now
            End If

            logfilequeuecount = checkDBFileQueueCount()

            ' StartFileQueueWriteThread reads this count to decide whether to start the file-queue writer.
            mFileQueueCount = logfilequeuecount
            StartFileQueueWriteThread()
            If debuglogFileQueueDataThread = True Then
                logstop = DateTime.Now
            End If

            ' When debug timing is off, logstart and logstop both keep their default DateTime
            ' value, so the difference is 0 and mDBFileDataCounterTicks becomes "0".
            logtidksekunder = DateDiff(DateInterval.Second, logstart, logstop).ToString
            mDBFileDataCounterTicks = logtidksekunder

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Passes DBFileQueueFolder to PutDBFileQueueDataToQueue. It then clears
    ''' mFileQueueWriteDataThreadState so that the next count in dbFileLogDataThread or
    ''' writetimerlog can start another writer.
    ''' </summary>
    Public Sub dbFileQueueLogWriteDataThread()
        Try
            PutDBFileQueueDataToQueue(DBFileQueueFolder)
            mFileQueueWriteDataThreadState = False

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Opens a short-lived connection only to read ServerVersion from the provider. Any failure, or
    ''' a database type other than MSSQL or MYSQL, gives "".
    ''' </summary>
    Public Function getDatabaseServerVersion() As String
        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Dim dbconn As SqlClient.SqlConnection = Nothing
                Try
                    dbconn = New SqlClient.SqlConnection(mConnectionsString)
                Catch ex As Exception
                    RaiseEvent LogDBError("getDatabaseServerVersion : Trying to Start SQL Connection", ex.Message)

                End Try

                Try
                    ' On the SQL Server path the open is gated on ConnEvents being set, not on
                    ' dbconn. A connection that failed to construct therefore surfaces as an
                    ' exception in the Catch below, which returns "".
                    If Not IsNothing(ConnEvents) = True Then
                        dbconn.Open()
                        getDatabaseServerVersion = dbconn.ServerVersion
                        dbconn.Close()
                    Else
                        Return ""
                    End If
                Catch ex As Exception
                    If Not IsNothing(dbconn) Then
                        dbconn.Close()
                    End If
                    Return ""
                End Try

            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                Dim dbconn As MySqlConnection = Nothing
                Try
                    dbconn = New MySqlConnection(mConnectionsString)
                Catch ex As Exception
                    RaiseEvent LogDBError("getDatabaseServerVersion : Trying to Start SQL Connection ", ex.Message)
                End Try

                Try
                    ' On the MySQL path the gate is the connection object itself, so a constructor
                    ' failure that was already reported through LogDBError returns "".
                    If Not IsNothing(dbconn) = True Then
                        dbconn.Open()
                        getDatabaseServerVersion = dbconn.ServerVersion
                        dbconn.Close()
                    Else
                        Return ""
                    End If
                Catch ex As Exception
                    If Not IsNothing(dbconn) Then
                        dbconn.Close()
                    End If
                    Return ""
                End Try

            Else
                Return ""

            End If
        Catch ex As Exception
            If DebugDBClass = True Then
                RaiseEvent LogDBError("getDatabaseServerVersion ", ex.Message)
            End If
            getDatabaseServerVersion = ""
        End Try

    End Function

    ''' <summary>
    ''' Supported only for SQL Server. Callers get a DataSetData with Status True and the filled
    ''' DataSet on success, and Nothing for MySQL, other types, a connection that could not be
    ''' constructed, or any error.
    ''' </summary>
    Public Function GetDb_SpaceUsed() As DataSetData
        Dim ds As New DataSet
        Dim DbReturnValue As New DataSetData
        Try

            If mDBDatabaseType = DatabaseType.MSSQL Then
                Dim dbconn As SqlClient.SqlConnection = Nothing
                Dim dbcmd As New SqlClient.SqlCommand
                Try
                    dbconn = New SqlClient.SqlConnection(mConnectionsString)
                Catch ex As Exception
                    RaiseEvent LogDBError("GetDb_SpaceUsed : Trying to Start SQL Connection", ex.Message)
                End Try

                Try
                    If Not IsNothing(dbconn) = True Then
                        dbconn.Open()

                        ' sp_spaceused is called with no object name, so it reports on the whole
                        ' database. @updateusage 'True' makes the server recount usage figures
                        ' before reporting, which can make the call slower on large databases.
                        dbcmd = New SqlClient.SqlCommand("sp_spaceused", dbconn)
                        dbcmd.CommandType = CommandType.StoredProcedure
                        dbcmd.Parameters.AddWithValue("@updateusage", "True")
                        Dim dbAdapt As New SqlClient.SqlDataAdapter
                        dbAdapt.SelectCommand = dbcmd
                        dbAdapt.Fill(ds)
                        dbconn.Close()
                        ' Each result set that sp_spaceused returns becomes its own table in ds,
                        ' in the order the server sends them.
                        DbReturnValue.Data = ds
                        DbReturnValue.Status = True
                        Return DbReturnValue

                    End If
                Catch ex As Exception
                    If Not IsNothing(dbconn) Then
                        dbconn.Close()
                    End If

                    RaiseEvent LogDBError("GetDb_SpaceUsed : reading data failed ", ex.Message)

                    Return Nothing
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then

                Return Nothing
            Else
                Return Nothing
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row using the caller's ID; no ID is generated here. Null ID, Path or Description
    ''' strings are stored as "". True means ExecuteNonQuery completed, and any exception gives
    ''' False.
    ''' </summary>
    Public Function AddUpdatePath(ByVal PathData As UpdatePath) As Boolean
        Dim s As New System.Text.StringBuilder
        Try
            s.Append("INSERT INTO updatepaths (ID, Path, PathType, Description) ")
            s.Append(" VALUES ")
            s.Append("(@ID, @Path, @PathType, @Description)")
            ' A database type that matches neither branch falls through to End Function, so the
            ' Boolean result is its default, False.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using dbconn = New SqlClient.SqlConnection(mConnectionsString)
                        dbconn.Open()
                        Using dbcmd = New SqlClient.SqlCommand
                            dbcmd.Connection = dbconn
                            dbcmd.CommandText = s.ToString
                            dbcmd.Parameters.AddWithValue("@ID", If(PathData.ID, ""))
                            dbcmd.Parameters.AddWithValue("@Path", If(PathData.Path, ""))
                            dbcmd.Parameters.AddWithValue("@PathType", PathData.PathType)
                            dbcmd.Parameters.AddWithValue("@Description", If(PathData.Description, ""))
                            dbcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' The SQL Server path logs the full exception plus the statement text, while
                    ' the MySQL path logs only ex.Message.
                    RaiseEvent LogDBError("AddUpdatePath : Writing data failed ", ex.ToString & "SQLString " & s.ToString)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                Try
                    Using dbconn = New MySqlConnection(mConnectionsString)
                        dbconn.Open()
                        Using dbcmd = New MySqlCommand
                            dbcmd.Connection = dbconn
                            dbcmd.CommandText = s.ToString
                            dbcmd.Parameters.AddWithValue("@ID", If(PathData.ID, ""))
                            dbcmd.Parameters.AddWithValue("@Path", If(PathData.Path, ""))
                            dbcmd.Parameters.AddWithValue("@PathType", PathData.PathType)
                            dbcmd.Parameters.AddWithValue("@Description", If(PathData.Description, ""))
                            dbcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("AddUpdatePath : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If

        Catch ex As Exception
            If DebugDBClass = True Then
                RaiseEvent LogDBError("AddUpdatePath ", ex.ToString)
            End If
            Return False
        Finally
            s = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Updates Path, PathType and Description of the row whose ID matches. The same null-to-""
    ''' substitution as in AddUpdatePath applies, and an unmatched type falls through to False.
    ''' </summary>
    Public Function UpdateUpdatePath(ByVal PathData As UpdatePath) As Boolean
        Dim s As New System.Text.StringBuilder
        Try
            s.Append("UPDATE updatepaths SET Path = @Path, PathType = @PathType, Description = @Description ")
            s.Append("WHERE ID = @ID")
            ' True only when a row with that ID was updated.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using dbconn = New SqlClient.SqlConnection(mConnectionsString)
                        dbconn.Open()
                        Using dbcmd = New SqlClient.SqlCommand
                            dbcmd.Connection = dbconn
                            dbcmd.CommandText = s.ToString
                            dbcmd.Parameters.AddWithValue("@ID", If(PathData.ID, ""))
                            dbcmd.Parameters.AddWithValue("@Path", If(PathData.Path, ""))
                            dbcmd.Parameters.AddWithValue("@PathType", PathData.PathType)
                            dbcmd.Parameters.AddWithValue("@Description", If(PathData.Description, ""))
                            Return dbcmd.ExecuteNonQuery() > 0
                        End Using
                    End Using
                Catch ex As Exception
                    RaiseEvent LogDBError("UpdateUpdatePath : Writing data failed ", ex.ToString & "SQLString " & s.ToString)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                Try
                    Using dbconn = New MySqlConnection(mConnectionsString)
                        dbconn.Open()
                        Using dbcmd = New MySqlCommand
                            dbcmd.Connection = dbconn
                            dbcmd.CommandText = s.ToString
                            dbcmd.Parameters.AddWithValue("@ID", If(PathData.ID, ""))
                            dbcmd.Parameters.AddWithValue("@Path", If(PathData.Path, ""))
                            dbcmd.Parameters.AddWithValue("@PathType", PathData.PathType)
                            dbcmd.Parameters.AddWithValue("@Description", If(PathData.Description, ""))
                            Return dbcmd.ExecuteNonQuery() > 0
                        End Using
                    End Using
                Catch ex As Exception
                    RaiseEvent LogDBError("UpdateUpdatePath : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If

        Catch ex As Exception
            If DebugDBClass = True Then
                RaiseEvent LogDBError("UpdateUpdatePath ", ex.ToString)
            End If
            Return False
        Finally
            s = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes by ID. A null or empty ID returns False without any database call. True is returned
    ''' even when no row matched, and an exception or unknown type ends in the default False.
    ''' </summary>
    Public Function DeleteUpdatePath(UpdatePathID As String) As Boolean
        Dim SQLDeleteString As String
        Try
            SQLDeleteString = "Delete from UpdatePaths where ID = @ID"

            ' The provider here is chosen from SelectedDatabaseType, unlike the other methods in
            ' this class, which use mDBDatabaseType.
            If SelectedDatabaseType = DatabaseType.MSSQL Then

                Try
                    Using sqlConn As New SqlClient.SqlConnection(mConnectionsString)
                        sqlConn.Open()

                        Using dbcmd As New SqlClient.SqlCommand
                            If Not String.IsNullOrEmpty(UpdatePathID) Then
                                Using sqlCmd As New SqlClient.SqlCommand(SQLDeleteString, sqlConn)
                                    sqlCmd.Parameters.AddWithValue("@ID", UpdatePathID)
                                    sqlCmd.ExecuteNonQuery()
                                End Using
                            Else
                                Return False
                            End If
                        End Using
                        Return True
                    End Using

                Catch ex As Exception
                    ' After logging, execution falls through to End Function, which returns False.
                    RaiseEvent LogDBError("DeleteUpdatePath : reading data failed ", ex.ToString)
                End Try

            ElseIf SelectedDatabaseType = DatabaseType.MYSQL Then
                Try
                    Using sqlConn As New MySqlConnection(mConnectionsString)
                        sqlConn.Open()

                        If Not String.IsNullOrEmpty(UpdatePathID) Then

                            Using sqlCmd As New MySqlCommand(SQLDeleteString, sqlConn)
                                sqlCmd.Parameters.AddWithValue("@ID", UpdatePathID)
                                sqlCmd.ExecuteNonQuery()
                            End Using

                        Else
                            Return False
                        End If

                        Return True
                    End Using
                Catch ex As Exception
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("DeleteUpdatePath", ex.Message)
                    End If
                End Try
            End If
        Catch ex As Exception

        Finally
            SQLDeleteString = Nothing
        End Try
    End Function

    ''' <summary>
    ''' True only when at least one row in UpdatePaths matches the given path. Because every
    ''' failure, including a Nothing Path, also returns False, False does not tell "absent" apart
    ''' from "could not check".
    ''' </summary>
    Public Function checkUpdatePathExist(UpdatePathData As UpdatePath) As Boolean
        Dim SQLQueryString As String
        Dim PathValue As String
        Dim mDs As New Data.DataSet
        Try
            ' The parameter is the lowercased path, but the WHERE clause compares it with the
            ' stored column unchanged. Whether a stored "C:\Data" matches "c:\data" therefore
            ' depends on the column's collation, not on this code.
            PathValue = UpdatePathData.Path.ToLower
            ' lower(Path) in the select list only shapes the returned column. The result depends
            ' solely on the row count.
            SQLQueryString = "Select lower(Path) from UpdatePaths where Path = @Path"

            If mDBDatabaseType = DatabaseType.MSSQL Then


                Try
                    Using sqlConn As New SqlClient.SqlConnection(mConnectionsString)
                        sqlConn.Open()

                        Using sqlCmd As New SqlClient.SqlCommand(SQLQueryString, sqlConn)
                            sqlCmd.Parameters.AddWithValue("@Path", PathValue)
                            Using mDA As New SqlClient.SqlDataAdapter
                                mDA.SelectCommand = sqlCmd
                                mDA.Fill(mDs)

                                If Not IsNothing(mDs) Then
                                    If Not IsNothing(mDs.Tables(0)) Then
                                        If mDs.Tables(0).Rows.Count > 0 Then
                                            Return True
                                        Else
                                            Return False
                                        End If
                                    End If
                                End If

                            End Using
                        End Using
                    End Using
                    Return False
                Catch ex As Exception
                    RaiseEvent LogDBError("checkUpdatePathExist : reading data failed ", ex.ToString)
                    Return False
                Finally
                    mDs = Nothing
                End Try

            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then

                Try
                    Using sqlConn As New MySqlConnection(mConnectionsString)
                        sqlConn.Open()

                        Using sqlCmd As New MySqlCommand(SQLQueryString, sqlConn)
                            sqlCmd.Parameters.AddWithValue("@Path", PathValue)
                            Using mDA As New MySqlDataAdapter
                                mDA.SelectCommand = sqlCmd
                                mDA.Fill(mDs)

                                If Not IsNothing(mDs) Then
                                    If Not IsNothing(mDs.Tables(0)) Then
                                        If mDs.Tables(0).Rows.Count > 0 Then
                                            Return True
                                        Else
                                            Return False
                                        End If
                                    End If
                                End If

                            End Using
                        End Using
                    End Using
                    Return False
                Catch ex As Exception
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("checkUpdatePathExist", ex.Message)
                    End If
                    Return False
                Finally
                    mDs = Nothing
                End Try
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns one UpdatePath per row of UpdatePaths, in whatever order the server returns them.
    ''' The list is empty when the table is empty, and Nothing on any error or unsupported database
    ''' type.
    ''' </summary>
    Public Function GetAllUpdatePaths() As List(Of UpdatePath)
        Dim SQLQueryString As String
        Dim mDs As New Data.DataSet
        Dim UpdatePaths As New List(Of UpdatePath)
        Try
            ' The mapping below reads columns by index 0 to 3, so this select list's order has to
            ' stay ID, Path, PathType, Description.
            SQLQueryString = "Select ID, Path, PathType, Description from UpdatePaths"

            If mDBDatabaseType = DatabaseType.MSSQL Then


                Try
                    Using sqlConn As New SqlClient.SqlConnection(mConnectionsString)
                        sqlConn.Open()

                        Using sqlCmd As New SqlClient.SqlCommand(SQLQueryString, sqlConn)
                            Using mDA As New SqlClient.SqlDataAdapter
                                mDA.SelectCommand = sqlCmd
                                mDA.Fill(mDs)

                                If Not IsNothing(mDs.Tables(0).Rows.Count) Then

                                    For Each row As DataRow In mDs.Tables(0).Rows

                                        Dim newPath As New UpdatePath
                                        ' getDbTextItem and getDbIntItem read a cell by position
                                        ' from the row. PathType is the only field read as an
                                        ' integer.
                                        newPath.ID = getDbTextItem(row, 0)
                                        newPath.Path = getDbTextItem(row, 1)
                                        newPath.PathType = getDbIntItem(row, 2)
                                        newPath.Description = getDbTextItem(row, 3)

                                        UpdatePaths.Add(newPath)
                                        row = Nothing
                                    Next

                                End If

                            End Using
                        End Using
                    End Using
                    ' The list reference is captured here before the outer Finally sets the local
                    ' variable to Nothing, so the caller still receives the filled list.
                    Return UpdatePaths

                Catch ex As Exception
                    RaiseEvent LogDBError("GetAllUpdatePaths : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    mDs = Nothing
                End Try

            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then

                Try
                    Using sqlConn As New MySqlConnection(mConnectionsString)
                        sqlConn.Open()

                        Using sqlCmd As New MySqlCommand(SQLQueryString, sqlConn)
                            Using mDA As New MySqlDataAdapter
                                mDA.SelectCommand = sqlCmd
                                mDA.Fill(mDs)

                                If Not IsNothing(mDs.Tables(0).Rows.Count) Then

                                    For Each row As DataRow In mDs.Tables(0).Rows

                                        Dim newPath As New UpdatePath
                                        newPath.ID = getDbTextItem(row, 0)
                                        newPath.Path = getDbTextItem(row, 1)
                                        newPath.PathType = getDbIntItem(row, 2)
                                        newPath.Description = getDbTextItem(row, 3)

                                        UpdatePaths.Add(newPath)
                                        row = Nothing
                                        row = Nothing
                                    Next

                                End If

                            End Using
                        End Using
                    End Using
                    Return UpdatePaths
                Catch ex As Exception
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("GetAllUpdatePaths", ex.Message)
                    End If
                    Return Nothing
                Finally
                    mDs = Nothing
                End Try
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            UpdatePaths = Nothing
        End Try
    End Function

End Class
