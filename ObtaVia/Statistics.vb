' Gathers server statistics on timers and queues them as database records. InitStatistics sizes
' the shared per-second message store, starts a one-second timer that raises StatsCheck and a
' one-minute timer that raises ServerStatsSyslogWrites, then starts a processor and a memory
' counter. Callers pass running syslog totals back in: ServerStats fills the slot for the current
' second, and ServerStatsSyslogWritesToMem turns the total into a per-minute delta. CPU readings
' arrive through the processor counter's PerfMonData event and reach ServerStatsCPUPercent. Most
' methods discard exceptions in empty Catch blocks.
Imports System.Timers
Imports PelbeVel
Imports FGServerCommGeneral
Imports System.Xml.Serialization

Public Class Statistics
    Public Event StatsCheck()
    Public Event ServerStatsSyslogWrites()
    ''' <summary>
    ''' Both are System.Timers.Timer, so their Elapsed handlers run on thread-pool threads, not the
    ''' caller's thread.
    ''' </summary>
    Private CounterTimer, SyslogWritesTimer As New Timer
    ''' <summary>
    ''' Indexed by minute of the hour (0-59), so each slot is overwritten once an hour and the array
    ''' holds only the last sixty minutes.
    ''' </summary>
    Private SyslogWritesPrMinute(59) As Long
    Private CPUPercentPrMinute(59) As Long
    ''' <summary>
    ''' Running syslog total at the previous per-minute write, used as the baseline for the next
    ''' delta.
    ''' </summary>
    Private SyslogWrites As Long
    Private PerfmonCollection As New PerfmonCollection
    ''' <summary>
    ''' Reused for each counter built in InitServerPerfmon; PerfmonCollection keeps both instances.
    ''' </summary>
    Private PerfClass As PerformanceClass
    Private DebugStatistics As Boolean

    Sub InitStatistics()

        Try
            ' Gives 3601 elements (0 to 3600), while PutMessagesTime writes slots 0 to 3599. ReDim
            ' without Preserve drops earlier values and replaces the array object that the
            ' SyncLocks lock on.
            ReDim mdDefaults.SysTimeStorageMessages(3600)
            AddHandler CounterTimer.Elapsed, AddressOf timerhandler
            CounterTimer.Interval = 1000
            CounterTimer.Enabled = True

            AddHandler SyslogWritesTimer.Elapsed, AddressOf ServerStatsSyslogWritesTimerElapsed
            SyslogWritesTimer.Interval = 60000
            SyslogWritesTimer.Enabled = True
            InitServerPerfmon()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub timerhandler(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        Try
            RaiseEvent StatsCheck()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Only the difference between the two syslog totals is used; the byte counts and
    ''' getbufferstats are not read.
    ''' </summary>
    Sub ServerStats(TotalByteCount As Long, OldTotalByteCount As Long, TotalSyslogCounts As Long, OldTotalSyslogCounts As Long, getbufferstats As Long)
        Try
            If TotalSyslogCounts - OldTotalSyslogCounts > 0 Then
                If DebugStatistics = True Then
                End If


            End If
            ' The Long difference is narrowed to an Integer parameter; a value outside Integer
            ' range throws and the Catch discards it.
            PutMessagesTime(TotalSyslogCounts - OldTotalSyslogCounts)

        Catch ex As Exception
        End Try
    End Sub
    Sub ServerTimerElapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs)
    End Sub
    Sub ServerStatsSyslogWritesTimerElapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        Try
            RaiseEvent ServerStatsSyslogWrites()

        Catch ex As Exception
        End Try
    End Sub
    Sub ServerStatsSyslogWritesToMem(totalsyslogcounts As Long)
        Try
            Dim minute As Integer = DateTime.Now.Minute
            Dim WriteData As New PelbeVel.DbQueueData
            ' Example: baseline 1000 and total 1250 store 250 in the current minute's slot, and
            ' the baseline becomes 1250.
            SyslogWritesPrMinute(minute) = totalsyslogcounts - SyslogWrites
            WriteData.CreateServerStatistics = True
            ' ToShortTimeString usually carries no seconds, so the collected time is at minute
            ' resolution.
            WriteData.ServerTimeCollected = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            WriteData.ServerID = ServerConfiguration.ServerID
            WriteData.Serverdata = totalsyslogcounts - SyslogWrites
            WriteData.ServerStatType = ServerStatisticsType.ServerNewSyslogMessages
            ServerDBlog.PutToDBQueue(WriteData)
            WriteData = Nothing
            ' Updated last, so if an earlier step throws, the next call's delta also covers this
            ' minute.
            SyslogWrites = totalsyslogcounts

        Catch ex As Exception
        End Try
    End Sub
    Sub ServerStatsCPUPercent(Cpudata As Object)
        Try
            Dim minute As Integer = DateTime.Now.Minute
            ' The Object is implicitly converted to Long, which rounds a fractional reading, e.g.
            ' 37.6 becomes 38.
            CPUPercentPrMinute(minute) = Cpudata
            Dim WriteData As New PelbeVel.DbQueueData
            WriteData.CreateServerStatistics = True
            WriteData.ServerTimeCollected = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            WriteData.ServerID = ServerConfiguration.ServerID
            WriteData.Serverdata = Cpudata
            WriteData.ServerStatType = ServerStatisticsType.CPUPercent
            ServerDBlog.PutToDBQueue(WriteData)
            WriteData = Nothing

        Catch ex As Exception
        End Try
    End Sub
    Function getServerStatsSyslogWrites() As System.Array
        Try
            SyncLock SyslogWritesPrMinute
                ' Assigning an array copies the reference, so callers get the live array and see
                ' later writes; the lock covers only fetching it.
                Dim returndata() As Long = SyslogWritesPrMinute
                Return (returndata)
            End SyncLock
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Private Sub PutMessagesTime(messages As Integer)
        Try

            ' Negative deltas, e.g. after a total drops, are ignored and leave the slot unchanged.
            If messages >= 0 Then

                Dim seconds As Short = DateAndTime.DatePart(DateInterval.Second, Now)
                Dim minutes As Short = DateAndTime.DatePart(DateInterval.Minute, Now)
                Dim SysTime As Short
                ' Example: 12:05:30 gives 5*60+30 = 330. A second with no messages stores
                ' zero, replacing whatever that slot held an hour earlier.
                SysTime = seconds + (minutes * 60)

                SyncLock mdDefaults.SysTimeStorageMessages
                    mdDefaults.SysTimeStorageMessages(SysTime) = messages
                End SyncLock
            End If

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns the shared array itself; the setter ignores any value.
    ''' </summary>
    Public Property GetSysTimeStorageMessages()
        Get
            SyncLock mdDefaults.SysTimeStorageMessages
                Return mdDefaults.SysTimeStorageMessages
            End SyncLock
        End Get
        Set(value)

        End Set
    End Property
    ''' <summary>
    ''' Separate from FGServerCommGeneral.AgentSeverity, which is the type PerfmonAlert receives.
    ''' </summary>
    Enum AgentSeverity
        Information
        Warning
        Critical
    End Enum
    Public Sub InitServerPerfmon()

        Try
            PerfClass = New PerformanceClass
            AddHandler PerfClass.PerfMonEvent, AddressOf PerfMonEvent
            ' Only the processor counter feeds CPU readings into the database queue; the memory
            ' counter hooks only PerfMonAlert.
            AddHandler PerfClass.PerfMonData, AddressOf PerfmonAlertCPU
            PerfClass.Category = "Processor"
            PerfClass.Instance = "_Total"
            PerfClass.Counter = "% Processor Time"
            PerfClass.PerformanceThreshold = 50
            PerfClass.PerformanceSeverity = Statistics.AgentSeverity.Critical
            PerfClass.TimerInterval = 60000
            ' Example: "Processor" & "_Total" & "% Processor Time" gives "Processor_Total%
            ' Processor Time".
            PerfClass.PerformanceCounterName = PerfClass.Category & PerfClass.Instance & PerfClass.Counter
            PerfClass.StartPerf()
            PerfmonCollection.Add(PerfClass)

            PerfClass = New PerformanceClass
            AddHandler PerfClass.PerfMonEvent, AddressOf PerfMonEvent
            AddHandler PerfClass.PerfMonAlert, AddressOf PerfmonAlert
            PerfClass.Category = "Memory"
            ' With an empty instance, the counter name becomes "Memory% Committed Bytes In Use".
            PerfClass.Instance = ""
            PerfClass.Counter = "% Committed Bytes In Use"
            PerfClass.PerformanceThreshold = 50
            PerfClass.PerformanceSeverity = Statistics.AgentSeverity.Critical
            PerfClass.TimerInterval = 60000
            PerfClass.PerformanceCounterName = PerfClass.Category & PerfClass.Instance & PerfClass.Counter
            PerfClass.StartPerf()
            PerfmonCollection.Add(PerfClass)

        Catch ex As Exception


        End Try
    End Sub
    Sub PerfMonEvent(ByVal Category As String, ByVal Counter As String, ByVal PerfData As String)


    End Sub
    ''' <summary>
    ''' Memory-counter alerts end here, since the body does nothing with them.
    ''' </summary>
    Sub PerfmonAlert(ByVal Category As String, ByVal Counter As String, ByVal PerfData As String, ByVal Threshold As Object, Severity As FGServerCommGeneral.AgentSeverity)
        Try
        Catch ex As Exception
        End Try
    End Sub
    Sub PerfmonAlertCPU(ByVal PerfData As Object)
        Try
            ServerStatsCPUPercent(PerfData)
        Catch ex As Exception
        End Try
    End Sub
    Sub ClearAllStatistics()
        Try

            ' Only the syslog baseline is reset; the per-minute arrays and per-second store keep
            ' their values, and the next per-minute write reports the whole running total.
            SyslogWrites = 0
        Catch ex As Exception
        End Try
    End Sub
End Class
