' Starts and wires together the server. StartServer sets up file and event logging, configuration,
' the database, the scheduler, the syslog receivers and the remote channels, then parks its
' thread. Syslog text from the async server or from a TCP syslog remote command goes through
' PutToSyslogQueue into SyslogInputQueue. Its QueueEvent triggers StartDeQueuing, which drains the
' queue in parallel into DataReceived. The DeQueing flag, guarded by DeQueueLock, keeps a second
' drain from starting while one runs. Statistics callbacks read the async server's counters, and
' the other handlers mirror log file lifecycle events into the server database, swallowing any
' exception.
Imports PelbeVel.MetallicsGeneral
Imports System.Threading
Imports fgdblogging
Imports MySql.Data.MySqlClient
Imports PelbeVel
Imports System.Console
Imports FGAlerter
Imports System.ServiceProcess.ServiceBase
Imports System.ServiceModel
Imports PelbeVel.clsMail

Public Class ServerBase
    ''' <summary>
    ''' True while a drain loop is running. It is set and cleared under DeQueueLock, so the
    ''' check-and-set in StartDeQueuing happens as one step.
    ''' </summary>
    Private DeQueing As Boolean
    Private ReadOnly DeQueueLock As New Object
    Public getHostnames As New dnsClass
    Public DeQueueThread As Thread
    Public ThreadDequeue As System.Threading.ThreadStart = New System.Threading.ThreadStart(AddressOf StartDeQueuing)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Runs once on the service thread. The log file handlers and the debug event log are set up
    ''' before any later step writes to them. The steps up to StartScheduler have no Try of their
    ''' own, so a failure there skips everything after it and lands in the outer Catch. Later steps
    ''' each have their own Try, so one failing subsystem does not stop the rest from starting.
    ''' </summary>
    Public Sub StartServer()
        Try
            ServerStartTime = Now
            InitPerformanceCounters()
            dbFilelog = New logging.LogFile(PelbeVel.LogFileType.TextFile, "DebugLog", 5000)
            AddHandler dbFilelog.PutLogToArchive, AddressOf PutToLogArchiveHandler
            AddHandler dbFilelog.LogFileCreated, AddressOf LogfilecreatedHandler
            AddHandler dbFilelog.LogError, AddressOf ServerDBLogErrorHandler.ServerDBLog_ErrorHandler
            AddHandler dbFilelog.UpdateLogfile, AddressOf UpdateLogfileHandler
            AddHandler dbFilelog.UpdateArchiveStatusOnLogfile, AddressOf UpdateArchiveStatusOnLogfileHandler
            AddHandler dbFilelog.StartArchive, AddressOf StartArchiveLogfileHandler
            AddHandler dbFilelog.StopArchive, AddressOf StopArchiveLogfileHandler
            AddHandler mdCheckSpace.NotEnoughSpace, AddressOf ServercheckspaceEventHandler
            InitServerDBLogErrorHandler()
            initDebugEventlog()
            DebugEventlog.WriteEntry("Debug EventLog Startet", EventLogEntryType.Information)
            AddHandler MailAlerter.SMTPError, AddressOf SMTPError
            AddHandler MailAlerter.SMTPDebug, AddressOf SMTPDebug
            LoadServerConfiguration()
            DebugEventlog.WriteEntry("Loading Server Configuration", EventLogEntryType.Information)
            InitServerDB()
            LoadConfig()
            LoadIPSecurityList(AppPath + "\bleedingneosec.xml")

            DebugEventlog.WriteEntry("Load Config Done", EventLogEntryType.Information)
            StartScheduler()
            DebugEventlog.WriteEntry("Scheduler Started", EventLogEntryType.Information)

            Try
                LocalServername = System.Net.Dns.GetHostName
            Catch ex As Exception
                DebugEventlog.WriteEntry("Error when getting LocalServername " & ex.Message, EventLogEntryType.Error, 100)
            End Try

            Try
                mStatistics.InitStatistics()
                AddHandler mStatistics.StatsCheck, AddressOf StatCheck
                AddHandler mStatistics.ServerStatsSyslogWrites, AddressOf syslogwrites
            Catch ex As Exception

            End Try

            TCPSyslog1.initRemote(1470)
            AddHandler TCPSyslog1.RemoteCommand, AddressOf RemoteTCPSyslogCommand
            Try
                AsyncSyslogServer = New AsyncServer
                AddHandler AsyncSyslogServer.Datareceived, AddressOf PutToSyslogQueue
                AddHandler AsyncSyslogServer.AsyncServerError, AddressOf AsyncError
                AsyncSyslogServer.Start()
            Catch ex As Exception
                DebugEventlog.WriteEntry("Error when StartProg.SyslogServerStart " & ex.Message, EventLogEntryType.Error)
            End Try

            Try
                AddHandler SyslogInputQueue.QueueEvent, AddressOf InputQueueEvent
                StartSyslogQueueListener()
            Catch ex As Exception
                DebugEventlog.WriteEntry("Error when adding QueueEventHandler " & ex.Message, EventLogEntryType.Error)
            End Try

            Try
                ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("Init RemoteChannel", "!!!")
                StartRemoteChannel()
            Catch ex As Exception
                ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("Error when StartRemoteChannel " & ex.Message, "Error")

                DebugEventlog.WriteEntry("Error when StartRemoteChannel " & ex.Message, EventLogEntryType.Error)

            End Try

            ' Errors here are written to the debug event log.
            Try
                ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("Init AgentService", "!!!")
                StartAgentServiceRemoteChannel()
                ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("Init NetworkAgentService", "!!!")
                StartNetworkAgentServiceRemoteChannel()
            Catch ex As Exception
                DebugEventlog.WriteEntry("Error when StartAgentServiceRemoteChannel " & ex.Message, EventLogEntryType.Error)
            End Try
            Try
                InitChartCache()

            Catch ex As Exception
                DebugEventlog.WriteEntry("Error when InitChartCache " & ex.Message, EventLogEntryType.Error)
            End Try

            Try
                InitDNSCache()
                ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("InitDNSCache", "Successfully")
            Catch ex As Exception
                ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("Error when InitDNSCache ", ex.Message)
                DebugEventlog.WriteEntry("Error when InitDNSCache " & ex.Message, EventLogEntryType.Error)
            End Try
            Try
                NetRanges = ServerDBlog.GetAllIPNetRanges
                ' A Nothing result is replaced with an empty collection, so NetRanges is not
                ' Nothing after this step and the logged count is 0.
                If Not IsNothing(NetRanges) Then
                    ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("InitNetRanges", "Successfully")
                    ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("InitNetRanges Count", CStr(NetRanges.IPnetRanges.Count))
                Else
                    ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("InitNetRanges", "No IP nets defined")
                    NetRanges = New ReportIPnetCollection
                    ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("InitNetRanges Count", CStr(NetRanges.IPnetRanges.Count))

                End If

            Catch ex As Exception
                DebugEventlog.WriteEntry("Error when Loading Netranges " & ex.Message, EventLogEntryType.Error)
            End Try

            Try
                InitVirtualInfrastructure()
            Catch ex As Exception

            End Try

            ' Keeps StartServer from returning, so the service thread lives until OnStop aborts
            ' it. From here on, work is driven by the handlers attached above.
            Do
                Thread.Sleep(5)
            Loop

        Catch ex As Exception

            Try
                ' This is also reached when OnStop aborts the thread, because ThreadAbortException
                ' is caught here like any other exception before the runtime rethrows it.
                DebugEventlog.WriteEntry("StartServer Error" & ex.Source & " " & ex.Message, EventLogEntryType.Error)
            Catch

            End Try

        End Try

    End Sub
    ''' <summary>
    ''' Forwards async server errors to the database. A failure while reporting is swallowed, so it
    ''' cannot throw back into the server.
    ''' </summary>
    Public Sub AsyncError(Subroutine As String, Message As String)
        Try
            ServerDBlog.SendErrorMessage(Subroutine, Message)
        Catch
        End Try
    End Sub
    Public Sub StopServer()
        StartProg.SyslogServerStop()
    End Sub
    ''' <summary>
    ''' Reads each total once into a local, so the value passed to ServerStats is the same value
    ''' stored as the new old total, even if the counters move meanwhile. For example, with 1500
    ''' bytes now and 1000 stored, ServerStats gets 1500 and 1000, and the stored value becomes 1500
    ''' for the next call.
    ''' </summary>
    Public Sub StatCheck()
        Try
            If Not IsNothing(AsyncSyslogServer) Then
                Dim currentByteCounts = AsyncSyslogServer.TotalByteCounts
                Dim currentSyslogCounts = AsyncSyslogServer.TotalSyslogCounts
                mStatistics.ServerStats(currentByteCounts, AsyncSyslogServer.OldTotalByteCounts, _
                                        currentSyslogCounts, AsyncSyslogServer.OldTotalSyslogCounts, 0)


                AsyncSyslogServer.OldTotalSyslogCounts = currentSyslogCounts
                AsyncSyslogServer.OldTotalByteCounts = currentByteCounts
            End If

        Catch ex As Exception

        End Try

        End Sub
    ''' <summary>
    ''' If the async server was never created, the resulting exception is swallowed and nothing is
    ''' recorded.
    ''' </summary>
    Public Sub syslogwrites()
        Try
            mStatistics.ServerStatsSyslogWritesToMem(AsyncSyslogServer.TotalSyslogCounts)
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Wraps one received message as a Syslog-protocol queue item stamped with the given time and
    ''' source. If queuing fails, the message is dropped silently.
    ''' </summary>
    Public Sub PutToSyslogQueue(ByVal time As Date, ByVal source As String, ByVal data As String)
        Try
            Dim logitem As syslogQueueData
            logitem = New syslogQueueData
            logitem.datetime = time
            logitem.SourceAddresse = source
            logitem.data = data
            logitem.EvtProtocol = EventProtocol.Syslog
            SyslogInputQueue.Putsyslogdata(logitem)

        Catch ex As Exception
        End Try
    End Sub
    Public Sub InputQueueEvent()
        Try

            ' The drain runs on the thread that raised the event. While a drain is running, new
            ' events return at once in StartDeQueuing and their items are picked up by the running
            ' drain's re-check.
            StartDeQueuing()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub StartDeQueuing()
        Try

            Dim q As syslogQueueData
            q = New syslogQueueData


            ' The check and the set sit in one lock, so two events arriving together cannot both
            ' start a drain.
            SyncLock DeQueueLock
                If DeQueing = True Then
                    Exit Sub
                End If
                DeQueing = True
            End SyncLock

            Do
            ' The iteration count is the queue size read once when Parallel.For starts, and each
            ' iteration calls Getsyslogdata once. Items queued during a pass wait for the re-check
            ' below. For example, if 3 items are queued and 2 arrive mid-pass, the pass handles 3,
            ' then the re-check sees 2 and loops again. DataReceived calls run concurrently, so
            ' they can finish in a different order than items were taken.
            System.Threading.Tasks.Parallel.For(0, SyslogInputQueue.GetSyslogQueueSize, Sub(thread)
                                                                                            Dim item As syslogQueueData = SyslogInputQueue.Getsyslogdata
                                                                                            DataReceived(item.datetime, item.SourceAddresse, item.data, item.EventQueueData, item.EvtProtocol)


                                                                                        End Sub)


            SyncLock DeQueueLock
                ' The flag stays True only while items remain, so the loop and the flag end
                ' together. If it were left True, every later event would return at once.
                DeQueing = SyslogInputQueue.GetSyslogQueueSize >= 1
            End SyncLock
            Loop While DeQueing


        Catch ex As Exception

            ' Clearing the flag after a failure lets the next QueueEvent start a fresh drain.
            ' Items still queued wait for that event.
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("ServerBase.StartDeQueuing", ex.Message.ToString)
            SyncLock DeQueueLock
                DeQueing = False
            End SyncLock
        End Try

    End Sub


    ''' <summary>
    ''' Replies "RPY" when "END" appears anywhere in the command, since InStr returns a 1-based
    ''' position or 0. For example, "SENDX" also gets a reply.
    ''' </summary>
    Public Sub RemotetestCommand(ByVal sender As RemoteClient, ByVal command As String)
        Try
            If InStr(command, "END") > 0 Then
                sender.Send("RPY")
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Stamps a TCP syslog command with the current time and the sender's IP, so it follows the
    ''' same queue and drain path as the async server's data.
    ''' </summary>
    Public Sub RemoteTCPSyslogCommand(ByVal sender As TCPSyslogClass, ByVal command As String)
        PutToSyslogQueue(Date.Now, sender.RemoteIP, command)
    End Sub

    Public Sub PutToLogArchiveHandler(ByVal LogProp As PelbeVel.FileLogProperties)
        Try

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The existence check keeps a repeated LogFileCreated event for the same device and file from
    ''' inserting a second row. The creation time is stored in UTC, and a failed insert is ignored.
    ''' </summary>
    Public Sub LogfilecreatedHandler(ByVal LogProp As PelbeVel.FileLogProperties)
        Try
            If Not ServerDBlog.checkLogfileExist(LogProp.Device, LogProp.Filename) Then
                If Not ServerDBlog.CreateLogFile(LogProp.Device, LogProp.Filename, _
                                                 LogProp.FilePath, DateTimeToUtc(Now)) Then
                    ' Error All Ready Inserted
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Passes the event's values to the database unchanged. The Boolean result and any exception
    ''' are ignored.
    ''' </summary>
    Public Sub UpdateLogfileHandler(ByVal Device As String, ByVal Filename As String, _
                                ByVal MD5 As String, ByVal FilePath As String, ByVal ArchivePath As String, _
                                ByVal Status As Integer)
        Try
            If ServerDBlog.UpdateLogFile(Device, Filename, _
                                     MD5, FilePath, ArchivePath, Status) Then
                ' Error All Ready Inserted
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Records whether the file has been archived, along with its status. The result and any
    ''' exception are ignored.
    ''' </summary>
    Public Sub UpdateArchiveStatusOnLogfileHandler(ByVal Device As String, ByVal Filename As String, _
                                     ByVal Archived As Boolean, ByVal Status As Integer)
        Try
            If ServerDBlog.UpdateArchiveStatusOnLogFile(Device, Filename, Archived, Status) Then
                ' Error All Ready Inserted
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The start time is converted to UTC before it is stored, as in StopArchiveLogfileHandler.
    ''' </summary>
    Public Sub StartArchiveLogfileHandler(ByVal Device As String, ByVal Filename As String, ByVal StartTime As Date)
        Try
            If Not ServerDBlog.StartArchiveOnLogFile(Device, Filename, DateTimeToUtc(StartTime)) Then
                ' Error All Ready Inserted
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The stop time is converted to UTC. A False result or an exception leaves nothing recorded
    ''' and is not reported.
    ''' </summary>
    Public Sub StopArchiveLogfileHandler(ByVal Device As String, ByVal Filename As String, ByVal StopTime As Date)

        Try
            If Not ServerDBlog.StopArchiveOnLogFile(Device, Filename, DateTimeToUtc(StopTime)) Then
                ' Error All Ready Inserted
            End If
        Catch ex As Exception

        End Try
    End Sub


End Class
