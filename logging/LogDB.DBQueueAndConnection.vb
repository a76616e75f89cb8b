Imports System.Runtime.Serialization.Formatters.Binary
Imports fgLogging.LogInit
Imports System.Threading
Imports System.Security.Cryptography
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient


Partial Public Class LogDB
    Implements mdInterface.LogDbClass




    'Used to add extra Debug to eventlog for the DBClass
    'Used to store logs when we have connection issues to the Database.



    Public Function DbWriteAlertWithEventLog(inData As PelbeVel.DbQueueData, dbConnection As SqlConnection) As Boolean Implements mdInterface.LogDbClass.DbWriteAlertWithEventLog
        ' Each record is routed by its flags, tested in a fixed order, and only the first matching
        ' group runs. For example, a record with CreateAlert, CreateEvent and
        ' CreateSrcDstStatistics all True is written by CreateAlertCreateEvent alone, and the
        ' statistics flag is never looked at. The Boolean result reports only that one handler's
        ' outcome.
        Try

            ' A Nothing record is always reported through LogDBError, whether or not DebugDBClass
            ' is set, and counts as a failed write.
            If IsNothing(inData) Then
                RaiseEvent LogDBError("DbWriteAlertWithEventLog - inData", "No data in inData")
                Return False
            End If


            ' The per-minute write counter rises before the connection check, so records rejected
            ' below because the database is down are still counted. dbStatsTimerElapsed reads and
            ' resets this counter under the dbStats lock, but this increment is not locked.
            dbStatsWritesPrMinutes += 1

            ' The shared connection of the chosen type tells whether the database is reachable.
            Dim SharedState As ConnectionState = If(mDBDatabaseType = DatabaseType.MYSQL, MySqlEvents.State, dbConnection.State)
            ' Only Closed and Broken reject the record. Open, Connecting, Executing and Fetching
            ' all let it through to the handlers.
            If SharedState = ConnectionState.Closed Or
               SharedState = ConnectionState.Broken Then
                ' Raising this flag is what lets the reconnect timer act. RetryDatabaseConnect
                ' skips its work while the flag is False. The caller gets False and keeps the
                ' record.
                mDBRetryConnectionState = True
                Return False
            End If


            ' This branch comes before the mapping and plain-event checks. A record with
            ' CreateAlert and CreateEvent both True therefore never reaches
            ' CreateEventAndAlertEventMapping or CreateEvent, even when CreateAlertEventMapping is
            ' also set.
            If inData.CreateAlert = True And inData.CreateEvent = True Then
                Try


                    If CreateAlertCreateEvent(inData) Then
                        Return True
                    Else

                        Return False


                    End If


                Catch ex As Exception
                    If DebugDBClass Then
                        RaiseEvent LogDBError("DbWriteAlertWithEventLog - CreateAlertCreateEvent", ex.ToString)
                    End If
                    Return False
                End Try


            End If
            ' This is reached only when the branch above did not match, meaning CreateAlert is
            ' False or CreateEvent is False. Since it also requires CreateEvent, CreateAlert must
            ' be False here.
            If inData.CreateAlertEventMapping = True And inData.CreateEvent = True Then
                Try


                    If CreateEventAndAlertEventMapping(inData) Then
                        Return True
                    Else

                        Return False

                    End If
                Catch ex As Exception
                    If DebugDBClass Then
                        RaiseEvent LogDBError("DbWriteAlertWithEventLog - CreateEventAndAlertEventMapping", ex.ToString)
                    End If
                    Return False
                End Try


            End If
            ' CreateUpdateAlert is tested before the plain event. A record that sets both
            ' CreateUpdateAlert and CreateEvent, with CreateAlert False, goes to CreateUpDateAlert
            ' and not to CreateEvent.
            If inData.CreateUpdateAlert = True Then
                Try


                    If CreateUpDateAlert(inData) Then
                        Return True
                    Else

                        Return False
                    End If
                Catch ex As Exception
                    If DebugDBClass Then
                        RaiseEvent LogDBError("DbWriteAlertWithEventLog - CreateUpdateAlert", ex.ToString)
                    End If
                    Return False
                End Try


            End If
            ' The plain event path needs CreateAlert to be False. Otherwise the first branch would
            ' already have taken the record.
            If inData.CreateEvent = True And inData.CreateAlert = False Then

                Try


                    If CreateEvent(inData) Then
                        Return True
                    Else

                        Return False
                    End If
                Catch ex As Exception
                    If DebugDBClass Then
                        RaiseEvent LogDBError("DbWriteAlertWithEventLog - CreateEvent", ex.ToString)
                    End If
                    Return False
                End Try


            End If
            ' The forensics and statistics handlers get the caller's SqlConnection. The alert and
            ' event handlers above receive only the record.
            If inData.CreateSrcDstForensics Then
                Try


                    If CreateSrcDstForensics(inData, dbConnection) Then
                        Return True
                    Else

                        Return False
                    End If
                Catch ex As Exception
                    If DebugDBClass Then
                        RaiseEvent LogDBError("DbWriteAlertWithEventLog - CreateSrcDstForensics", ex.ToString)
                    End If
                    Return False
                End Try


            End If

            If inData.CreateSrcDstStatistics Then
                Try


                    If CreateSrcDstStatistics(inData, dbConnection) Then
                        Return True
                    Else

                        Return False
                    End If
                Catch ex As Exception
                    If DebugDBClass Then
                        RaiseEvent LogDBError("DbWriteAlertWithEventLog - CreateSrcDstStatistics", ex.ToString)
                    End If
                    Return False
                End Try


            End If
            If inData.CreateIPfromDNSCache Then
                Try

                    If CreateIPFromDNSCache(inData) Then
                        Return True
                    Else
                        Return False
                    End If
                Catch ex As Exception
                    If DebugDBClass Then
                        RaiseEvent LogDBError("DbWriteAlertWithEventLog - CreateIPFromDNSCache", ex.ToString)
                    End If
                    Return False
                End Try


            End If
            If inData.UpdateIPfromDNSCache Then
                Try

                    If UpdateIPFromDNSCache(inData) Then
                        Return True
                    Else
                        Return False
                    End If
                Catch ex As Exception
                    If DebugDBClass Then
                        RaiseEvent LogDBError("DbWriteAlertWithEventLog - UpdateIPFromDNSCache", ex.ToString)
                    End If
                    Return False
                End Try


            End If
            If inData.CreateSNMPStatistics Then
                Try
                    ' All SNMP interface counters go through as separate arguments in one call.
                    ' Their order must match the parameter order of
                    ' SNMP_AddInterfaceTrafficAllCounters.
                    If SNMP_AddInterfaceTrafficAllCounters(inData.SNMPDevice,
                                                 inData.SNMPTimeCollected,
                                                 inData.SNMPInterfaceID,
                                                 inData.SNMPIfInbps,
                                                 inData.SNMPIfInBytes,
                                                 inData.SNMPIfOutbps,
                                                 inData.SNMPIfOutBytes,
                                                 inData.SNMPIfInUcastPkts,
                                                 inData.SNMPIfInNUcastPkts,
                                                 inData.SNMPIfInDiscards,
                                                 inData.SNMPIfInErrors,
                                                 inData.SNMPIfInUnknownProtos,
                                                 inData.SNMPIfOutUcastPkts,
                                                 inData.SNMPIfOutNUcastPkts,
                                                 inData.SNMPIfOutDiscards,
                                                 inData.SNMPIfOutErrors,
                                                 inData.SNMPIfOutQlen,
                                                 inData.SNMPIfLoss,
                                                 inData.SNMPInterfaceType) Then
                        Return True
                    Else
                        Return False
                    End If
                Catch ex As Exception
                    If DebugDBClass Then
                        RaiseEvent LogDBError("DbWriteAlertWithEventLog - CreateSNMPStatistics ", ex.ToString)
                    End If
                    Return False
                End Try

            End If

            ' Server statistics and availability are exclusive. Because of the ElseIf below, a
            ' record with CreateServerStatistics set never reaches the availability write, even
            ' when CreateAvailability is also set.
            If inData.CreateServerStatistics Then

                Try

                    If inData.ServerStatType = PelbeVel.ServerStatisticsType.Syslogwrites Then

                        ' Syslog write counts, memory and CPU percent each go to their own writer.
                        ' All three take the same time, server id and value fields from the
                        ' record.
                        Dim rValue = WriteDataSyslogWritesStatisticsToDB(inData.ServerTimeCollected, inData.ServerID, inData.Serverdata)

                        If rValue Then

                            Return True
                        Else
                            Return False

                        End If
                    End If

                    ' Memory values are written with WriteDataStatisticsToDB. dbStatsTimerElapsed
                    ' uses that same writer for the per-minute write counts.
                    If inData.ServerStatType = PelbeVel.ServerStatisticsType.Memory Then

                        Dim rValue = WriteDataStatisticsToDB(inData.ServerTimeCollected, inData.ServerID, inData.Serverdata)

                        If rValue Then

                            Return True
                        Else
                            Return False

                        End If
                    End If
                    ' A ServerStatType other than the three checked here matches no branch, so the
                    ' block ends without calling any writer.
                    If inData.ServerStatType = PelbeVel.ServerStatisticsType.CPUPercent Then

                        Dim rValue = WriteDataCPUPercentStatisticsToDB(inData.ServerTimeCollected, inData.ServerID, inData.Serverdata)

                        If rValue Then

                            Return True
                        Else
                            Return False

                        End If
                    End If
                Catch ex As Exception
                    If DebugDBClass Then
                        RaiseEvent LogDBError("DbWriteAlertWithEventLog - CreateServerStatistics ", ex.ToString)
                    End If
                End Try


            ElseIf inData.CreateAvailability Then

                ' This is reached only when CreateServerStatistics is False.
                Try
                    Dim available As Integer = 0
                    ' The final flag passed to the writer is 1 only when the device state is
                    ' Unresponsive. Every other state gives 0.
                    If inData.DevState = PelbeVel.DeviceState.Unresponsive Then
                        available = 1
                    Else
                        available = 0
                    End If

                    ' The device string is converted with INET_ATON before it is passed on. The
                    ' response time minimum, average, maximum, packet loss and availability
                    ' percent come straight from the record.
                    If Availability_AddResponseTime(INET_ATON(inData.Device),
                                                    inData.UTCTime,
                                                    inData.AvailMin,
                                                    inData.AvailAvg,
                                                    inData.AvailMax,
                                                    inData.AvailPacketLoss,
                                                    inData.AvailabilityPercent,
                                                    available) Then

                        Return True
                    Else
                        Return False

                    End If
                Catch ex As Exception
                    If DebugDBClass Then
                        RaiseEvent LogDBError("DbWriteAlertWithEventLog - CreateAvailability ", ex.ToString)
                    End If
                    Return False
                End Try
            End If


        Catch ex As Exception
            ' The outer handler catches anything thrown outside the per-branch Try blocks, such as
            ' a Nothing dbConnection passed for the SQL Server path.
            If DebugDBClass Then
                RaiseEvent LogDBError("DbWriteAlertWithEventLog ", ex.ToString)

                Return False
            End If

        End Try

    End Function

    ''' <summary>
    ''' Runs one caller-built SQL statement on a new connection opened from mConnectionsString, so
    ''' InitDB must have stored that string first. The Using blocks close the connection after each
    ''' call. Pooling in the connection string keeps this cheap.
    ''' </summary>
    Public Function WriteDataToDB(ByVal SqlStr As String) As Boolean Implements mdInterface.LogDbClass.WriteDataToDB
        Try

            ' The provider is chosen by mDBDatabaseType. A type that is neither MSSQL nor MYSQL
            ' runs no SQL, and the function ends with the Boolean default, False.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try

                    Using cnn As SqlConnection = New SqlConnection(mConnectionsString)
                        cnn.Open()

                        Using command As SqlCommand = New SqlCommand()
                            command.Connection = cnn
                            command.CommandText = SqlStr

                            command.ExecuteNonQuery()
                        End Using

                    End Using
                    Return True
                Catch ex As Exception
                    ' Failures are always reported, not only when DebugDBClass is set. The full
                    ' SQL text is added to the message so the failing statement can be found.
                    RaiseEvent LogDBError("WriteDataToDB : Writing data failed ", ex.ToString + " SqlString " + SqlStr)
                    Return False
                End Try
            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Try

                    Using cnn As MySqlConnection = New MySqlConnection(mConnectionsString)
                        cnn.Open()

                        Using command As MySqlCommand = New MySqlCommand()
                            command.Connection = cnn
                            command.CommandText = SqlStr

                            command.ExecuteNonQuery()
                        End Using

                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("WriteDataToDB : Writing data failed ", ex.ToString + " sqlString " + SqlStr)
                    Return False
                End Try
            End If
        Catch ex As Exception
            If DebugDBClass Then
                RaiseEvent LogDBError("WriteDataToDB ", ex.ToString)

            End If
            Return False
        End Try
    End Function

    Public Function checkForDataByDaysAgoSrcDstStats(Days As Integer) As Integer Implements mdInterface.LogDbClass.checkForDataByDaysAgoSrcDstStats


    End Function
    Public Function checkForDataByDaysAgoSrcDstForensics(Days As Integer) As Integer Implements mdInterface.LogDbClass.checkForDataByDaysAgoSrcDstForensics


    End Function


    ''' <summary>
    ''' Moves statistics rows older than the given number of days into archive_srcdststats and then
    ''' deletes them from srcdststats. Only the MySQL path does anything. For any other database
    ''' type, the function ends with the Boolean default, False.
    ''' </summary>
    Public Function SrcDstStatsMaint(Days As Integer) As Boolean Implements mdInterface.LogDbClass.SrcDstStatsMaint


        Try

            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' Days goes straight into the SQL text. With Days = 30, the cutoff is the Unix
                ' time of local midnight 30 days before today. Rows with timecollected below that
                ' cutoff are affected.
                Dim SqlMaintstr As String = "delete from `srcdststats` where timecollected < UNIX_TIMESTAMP(ADDDATE(curdate(),interval -" & Days & " day))"
                ' This uses the same cutoff expression as the delete, so the archive copies
                ' exactly the rows the delete will remove, unless rows change in between.
                Dim SqlArchiveStr As String = "insert into archive_srcdststats (select * from srcdststats where " +
                    "timecollected < UNIX_TIMESTAMP(ADDDATE(curdate(),interval - " & Days & " day)))"

                Dim sqlCommand As New MySqlCommand()

                Dim sqlConnect As MySqlConnection = Nothing
                Try
                    sqlConnect = New MySqlConnection(mConnectionsString)
                Catch ex As Exception
                    RaiseEvent LogDBError("SrcDstStatsMaint : Trying to Start SQL Connection ", ex.Message)
                End Try

                Try
                    If Not IsNothing(sqlConnect) Then

                        sqlConnect.Open()
                        ' The archive insert and the delete share one transaction. If the delete
                        ' throws, Commit is never reached and neither step is committed, so rows
                        ' are not lost without having been archived.
                        Dim sqlTrans As MySqlTransaction = sqlConnect.BeginTransaction()
                        sqlCommand.Connection = sqlConnect
                        sqlCommand.Transaction = sqlTrans
                        ' The archive insert must run before the delete. Reversing the order would
                        ' remove the rows before they could be copied.
                        sqlCommand.CommandText = SqlArchiveStr
                        sqlCommand.ExecuteNonQuery()


                        sqlCommand.CommandText = SqlMaintstr
                        sqlCommand.ExecuteNonQuery()
                        sqlTrans.Commit()

                        sqlConnect.Close()
                        sqlCommand = Nothing
                        Return True

                    End If

                Catch ex As Exception
                    ' On failure the connection is closed with the transaction still uncommitted,
                    ' and the caller gets False.
                    RaiseEvent LogDBError("SrcDstStatsMaint", ex.ToString)
                    If Not IsNothing(sqlConnect) Then
                        sqlConnect.Close()
                    End If

                    Return False
                End Try

            End If

        Catch ex As Exception

        End Try
    End Function

    Public Function SrcDstForensicsMaint(Days As Integer) As Boolean Implements mdInterface.LogDbClass.SrcDstForensicsMaint


    End Function
    Public Property Queuecounter As Long Implements mdInterface.LogDbClass.Queuecounter
        Get
            Return _QueueCounter
        End Get
        Set(ByVal value As Long)
            _QueueCounter = value
        End Set
    End Property
    ''' <summary>
    ''' The value is read only when dbQueueTimerState is set to True, where it is used as both the
    ''' due time and the period. Changing it has no effect on a running timer until the state is set
    ''' again.
    ''' </summary>
    Public Property QueueTimerInterval() As Integer Implements mdInterface.LogDbClass.QueueTimerInterval
        Get
            Try

                Return mQueueTimerInterval
            Catch ex As Exception

            End Try
        End Get
        Set(ByVal value As Integer)
            Try
                mQueueTimerInterval = value
            Catch ex As Exception

            End Try
        End Set
    End Property
    Public ReadOnly Property DBQueueCount() As Integer Implements mdInterface.LogDbClass.DBQueueCount
        Get
            Try
                ' This locks the same DbQueue object that the enqueue methods lock, so the count
                ' is not read in the middle of an enqueue.
                SyncLock DbQueue
                    Return DbQueue.Count

                End SyncLock
            Catch ex As Exception

            End Try

        End Get
    End Property

    Public ReadOnly Property FileQueueCount As Long Implements mdInterface.LogDbClass.FileQueueCount
        Get
            Try

                Return mFileQueueCount
            Catch ex As Exception
            End Try


        End Get
    End Property
    ''' <summary>
    ''' PutDBFileQueueDataToQueue converts this value to an Integer and uses it as the number of
    ''' queued files to replay in one batch.
    ''' </summary>
    Public Property DBQueueFileDataCounter() As Long Implements mdInterface.LogDbClass.DBQueueFileDataCounter
        Get
            Return mDBQueueFileDataCounter

        End Get
        Set(ByVal value As Long)
            mDBQueueFileDataCounter = value
        End Set
    End Property
    Public ReadOnly Property DBLogQueueErrorConnectionAttempts() As Integer Implements mdInterface.LogDbClass.DBLogQueueErrorConnectionAttempts
        Get
            Return mDBLogQueueErrorConnectionattempts
        End Get
    End Property



    Public Property DBFileQueueFolder() As String Implements mdInterface.LogDbClass.DBFileQueueFolder
        Get
            Return mDBFileQueueFolder
        End Get
        Set(ByVal value As String)
            mDBFileQueueFolder = value

        End Set
    End Property
    Public ReadOnly Property DBFileDataCounterTicks As String Implements mdInterface.LogDbClass.DBFileDataCounterTicks
        Get
            Return mDBFileDataCounterTicks

        End Get
    End Property

    Public ReadOnly Property FileQueueWriteDataCounter() As Integer Implements mdInterface.LogDbClass.FileQueueWriteDataCounter
        Get
            Return FileQueueWriteDataThreadCounter
        End Get

    End Property
    ''' <summary>
    ''' The position in GlobalReturnFiles where the next replay batch starts. checkDBFileQueueCount
    ''' resets it to 0.
    ''' </summary>
    Public ReadOnly Property GlobalReturnFileCounter() As String Implements mdInterface.LogDbClass.GlobalReturnFileCounter

        Get

            Return GlobalReturnFilesCounter

        End Get


    End Property
    ''' <summary>
    ''' Set True when a write finds the connection closed or InitDB fails, and set False by
    ''' RetryDatabaseConnect after a successful reconnect.
    ''' </summary>
    Public Property DBRetryConnectionState As Boolean

        Get
            Return mDBRetryConnectionState
        End Get
        Set(value As Boolean)
            mDBRetryConnectionState = value
        End Set

    End Property

    Public Property DBConnectionState As Boolean
        Get
            Return mDBConnectionState
        End Get
        Set(value As Boolean)
            mDBConnectionState = value

        End Set
    End Property

    Public Property FileQueueWriteDataThreadState() As Boolean Implements mdInterface.LogDbClass.FileQueueWriteDataThreadState
        Get
            Return mFileQueueWriteDataThreadState
        End Get
        Set(ByVal value As Boolean)
            mFileQueueWriteDataThreadState = value
        End Set
    End Property
    ''' <summary>
    ''' The statistics thread is a background thread, so it does not keep the process alive on
    ''' shutdown.
    ''' </summary>
    Public Function StartDBStatsThread() As Boolean Implements mdInterface.LogDbClass.StartDBStatsThread
        Try
            dblogFileStatsThread = New Thread(dblogFileStatsThreadStart)
            dblogFileStatsThread.IsBackground = True
            dblogFileStatsThread.Name = "dblogFileStatsThreadStart"
            dblogFileStatsThread.SetApartmentState(ApartmentState.MTA)
            dblogFileStatsThread.Start()
            Return True
        Catch ex As Exception

        End Try
    End Function
    Public Function StartDBWriteThread() As Boolean Implements mdInterface.LogDbClass.StartDBWriteThread
        Try
            ' The writer thread is also a background thread. Starting it also starts the
            ' file-queue timer below.
            dblogFileThread = New Thread(dblogFileThreadStart)
            dblogFileThread.IsBackground = True
            dblogFileThread.Name = "dblogFileThreadStart"
            dblogFileThread.SetApartmentState(ApartmentState.MTA)
            dblogFileThread.Start()
            ' The file-queue count timer: what the writer put in .dbtr files while the database was
            ' down is replayed once it is back.
            dbFileLogDataTimerState = True
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function


    ''' <summary>
    ''' The getter only reports whether a timer object exists, not whether the timer is currently
    ''' firing.
    ''' </summary>
    Public Property dbQueueTimerState As Boolean Implements mdInterface.LogDbClass.dbQueueTimerState


        Get
            If Not IsNothing(dbQueueTimer) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            Try


                ' Setting True while a timer already exists disposes the old timer and creates a
                ' new one. This is how a changed QueueTimerInterval takes effect. Both cases call
                ' writetimerlog every mQueueTimerInterval milliseconds.
                If value Then


                    If IsNothing(dbQueueTimer) Then
                        Dim sctimercallback As New TimerCallback(AddressOf writetimerlog)
                        dbQueueTimer = New Timer(sctimercallback, vbNull, mQueueTimerInterval, mQueueTimerInterval)
                    Else
                        dbQueueTimer.Dispose()
                        Dim sctimercallback As New TimerCallback(AddressOf writetimerlog)
                        dbQueueTimer = New Timer(sctimercallback, vbNull, mQueueTimerInterval, mQueueTimerInterval)
                    End If
                Else

                    ' Setting False disposes the timer and clears the reference, so the getter
                    ' then returns False. Setting False again does nothing.
                    If Not IsNothing(dbQueueTimer) Then

                        dbQueueTimer.Dispose()
                        dbQueueTimer = Nothing

                    End If

                End If
            Catch ex As Exception
                If DebugDBClass Then
                    RaiseEvent LogDBError("dbQueueTimerState", ex.Message)
                End If
            End Try
        End Set

    End Property

    ''' <summary>
    ''' This follows the same rules as dbQueueTimerState, but the callback is
    ''' dbCheckFileLogDataTimer and the interval is mdbFileLogDataTimerInterval.
    ''' </summary>
    Public Property dbFileLogDataTimerState As Boolean Implements mdInterface.LogDbClass.dbFileLogDataTimerState
        Get
            If Not IsNothing(dbFileLogDataTimer) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)

            If value Then
                If IsNothing(dbFileLogDataTimer) Then
                    Dim sctimercallback As New TimerCallback(AddressOf dbCheckFileLogDataTimer)
                    dbFileLogDataTimer = New Timer(sctimercallback, vbNull, mdbFileLogDataTimerInterval, mdbFileLogDataTimerInterval)
                Else

                    dbFileLogDataTimer.Dispose()
                    Dim sctimercallback As New TimerCallback(AddressOf dbCheckFileLogDataTimer)
                    dbFileLogDataTimer = New Timer(sctimercallback, vbNull, mdbFileLogDataTimerInterval, mdbFileLogDataTimerInterval)

                End If

            ElseIf Not IsNothing(dbFileLogDataTimer) Then
                dbFileLogDataTimer.Dispose()
                dbFileLogDataTimer = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only stores the new settings and does not reconnect. The next InitDB call made by the retry
    ''' paths uses them. mServerID is left unchanged.
    ''' </summary>
    Public Sub refreshDBConnectionCredentials(dbUsername As String, dbPassword As String, dbDSN As String, dbDatabaseName As String, UsedDatabaseType As PelbeVel.DatabaseType)
        Try
            mDBUsername = dbUsername
            mDBPassword = dbPassword
            mDBServername = dbDSN
            mDBDatabaseName = dbDatabaseName
            mDBDatabaseType = UsedDatabaseType

            ' The event log write is skipped when DebugEventlog has not been set.
            If Not IsNothing(DebugEventlog) Then
                DebugEventlog.WriteEntry("DBConnection Credentials Refreshed ", EventLogEntryType.Information)
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' A connection counts as healthy when its ServerVersion text is not empty. When the version is
    ''' empty, the flag is cleared and the function ends with the Boolean default, False.
    ''' </summary>
    Public Function CheckDBConnection() As Boolean Implements mdInterface.LogDbClass.CheckDBConnection
        Try


            ' The If operator evaluates only the branch it picks. For MySQL, ConnEvents is never
            ' touched and may be Nothing. Reading ServerVersion from a closed SqlConnection
            ' throws, and the Catch below then returns False.
            If If(mDBDatabaseType = DatabaseType.MYSQL, MySqlEvents.ServerVersion, ConnEvents.ServerVersion).Length <> 0 Then
                mDBConnectionState = True

                Try
                    DebugEventlog.WriteEntry("CheckDBConnection Returned True", EventLogEntryType.Information)
                Catch ex As Exception
                End Try

                Return True

            Else
                mDBConnectionState = False


            End If

        Catch ex As Exception
            DebugEventlog.WriteEntry("Error in CheckDBConnection " + ex.Message, EventLogEntryType.Error)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Reconnects with the stored settings by calling InitDB again. On failure or an exception, the
    ''' function ends with the Boolean default, False.
    ''' </summary>
    Public Function RetryDatabaseConnectWithReturn() As Boolean Implements mdInterface.LogDbClass.RetryDatabaseConnectWithReturn
        Try


            Dim reconnected As Boolean
            reconnected = InitDB(mDBUsername, mDBPassword, mDBServername, mDBDatabaseName, mDBDatabaseType, mServerID)


            If reconnected Then
                ' The attempts counter goes up on each successful reconnect here and in
                ' RetryDatabaseConnect.
                mDBLogQueueErrorConnectionattempts += 1
                Try
                    DebugEventlog.WriteEntry("RetryDatabaseConnect Returned True", EventLogEntryType.Error)
                Catch ex As Exception
                End Try

                Return reconnected

            End If

        Catch ex As Exception

            Try
                DebugEventlog.WriteEntry("Error in RetryDatabaseConnect " + ex.Message, EventLogEntryType.Error)
            Catch exc As Exception
            End Try
        End Try


    End Function

    ''' <summary>
    ''' This is the reconnect timer callback. It runs on a thread-pool thread every 10 seconds, but
    ''' does work only while mDBRetryConnectionState is True.
    ''' </summary>
    Public Sub RetryDatabaseConnect(State As Object)
        Try
            If mDBRetryConnectionState Then

                Dim retrystate As Boolean

                RaiseEvent LogDBError("RetryDatabaseConnect", "Trying to reconnect to database")
                ' Passing -1 for both values stops the timer. InitDB can take up to the connect
                ' timeout, 120 or 300 seconds, so without this, later ticks could start
                ' overlapping reconnects.
                dbRetryConnectionTimer.Change(-1, -1)
                ' InitDB uses the stored settings. These can be replaced beforehand with
                ' refreshDBConnectionCredentials.
                retrystate = InitDB(mDBUsername, mDBPassword, mDBServername, mDBDatabaseName, mDBDatabaseType, mServerID)


                If retrystate Then
                    mDBLogQueueErrorConnectionattempts += 1
                    RaiseEvent LogDBError("RetryDatabaseConnect", "DatabaseType Reconnection Success")
                    mDBRetryConnectionState = False
                    ' After a success, the timer restarts, but its ticks do nothing until the
                    ' retry flag is raised again.
                    dbRetryConnectionTimer.Change(10000, 10000)

                ElseIf retrystate = False Then
                    ' After a failure, the flag stays True and the timer restarts with 10 second
                    ' ticks, so another attempt is made on the next tick.
                    RaiseEvent LogDBError("RetryDatabaseConnect", "DatabaseType Reconnection Failed ")
                    mDBRetryConnectionState = True
                    dbRetryConnectionTimer.Change(10000, 10000)
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The timer fires first after 10 seconds and then every 10 seconds. Its callback is
    ''' RetryDatabaseConnect.
    ''' </summary>
    Public Sub InitReconnectTimer() Implements mdInterface.LogDbClass.InitReconnectTimer
        Try
            dbRetryConnectionTimer = New Timer(New TimerCallback(AddressOf RetryDatabaseConnect), Nothing, 10000, 10000)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' A Nothing entry is dropped without any report. Only real entries are added to dbLogQueue,
    ''' under its lock.
    ''' </summary>
    Public Sub PutToLogQueue(ByVal LogData As PelbeVel.LogFileQueueData)
        Try
            SyncLock dbLogQueue
                If Not IsNothing(LogData) Then
                    dbLogQueue.Enqueue(LogData)
                End If

            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' This is the single entry point to the in-memory write queue. PutDBFileQueueDataToQueue also
    ''' uses it when replaying records from files.
    ''' </summary>
    Public Sub PutToDBQueue(ByVal DbData As PelbeVel.DbQueueData) Implements mdInterface.LogDbClass.PutToDBQueue
        Try


            SyncLock DbQueue
                ' Nothing is not queued. It is reported through LogDBError instead, so the writer
                ' never takes a Nothing record from this path.
                If Not IsNothing(DbData) Then

                    DbQueue.Enqueue(DbData)
                Else
                    RaiseEvent LogDBError("PutToDBQueue", "dbdata returned nothing")
                End If

            End SyncLock


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Unlike PutToDBQueue, this enqueues without a Nothing check. It returns True whenever the
    ''' enqueue does not throw.
    ''' </summary>
    Public Function PutToDBQueueRemote(ByVal DbData As PelbeVel.DbQueueData) As Boolean Implements mdInterface.LogDbClass.PutToDBQueueRemote
        Try
            SyncLock DbQueue
                DbQueue.Enqueue(DbData)
            End SyncLock
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function



End Class
