' Buffers log entries from callers and appends them to per-device log files on a background thread
' that the constructor starts. Each entry names its target file, and a hashtable keyed by device
' records that device's current file. When a device's entries switch to a new file name, a
' snapshot of the old file's properties can be queued for archiving. A second background thread
' takes one queued file at a time: it hashes the file with MD5, zips it into the archive folder,
' waits until nothing else has the file open, and deletes it, raising events at each stage. Both
' queues are only touched under their SyncRoot locks, and each loop sleeps between passes.
Imports PelbeVel
Imports System.IO
Imports System.Threading
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text

Public Class LogFile

    Private mFileName As String = ""
    Private mFilePath As String = ""
    ''' <summary>
    ''' Holds LogFileQueueData entries added by PutToLogQueue; newWriteLogThread empties it in bulk
    ''' on each pass.
    ''' </summary>
    Private LogQueue As System.Collections.Queue = New System.Collections.Queue
    ''' <summary>
    ''' Holds FileLogProperties of files that have been replaced and are waiting to be zipped;
    ''' ArchivingThread removes one per pass.
    ''' </summary>
    Private ArchiveQueue As Queue = New System.Collections.Queue
    Private mLogfileType As LogFileType
    Private ArchiveTimer As System.Threading.Timer
    Private mArchiveTimerInterval As Long
    Private ArchiveThread As System.Threading.Thread
    ''' <summary>
    ''' Besides starting the archive thread, this delegate instance is the Monitor lock object that
    ''' ArchivingThread holds during each pass.
    ''' </summary>
    Private ArchiveThreadStart As ThreadStart = New ThreadStart(AddressOf ArchivingThread)
    Public Event PutLogToArchive(LogProp As FileLogProperties)
    Public Event LogFileCreated(LogProp As FileLogProperties)
    Public Event UpdateLogfile(Device As String, Filename As String, MD5 As String, FilePath As String, ArchivePath As String, Status As Integer)
    Public Event UpdateArchiveStatusOnLogfile(Device As String, Filename As String, Archived As Boolean, Status As Integer)
    Public Event StartArchive(Device As String, Filename As String, TimeStarted As DateTime)
    Public Event StopArchive(Device As String, Filename As String, TimeStopped As DateTime)
    Private FileTimer As System.Threading.Timer
    Private logFileThread As Thread
    ''' <summary>
    ''' Besides starting the writer thread, this delegate instance is the Monitor lock object that
    ''' newWriteLogThread holds during each pass.
    ''' </summary>
    Private logFileThreadStart As ThreadStart = New ThreadStart(AddressOf newWriteLogThread)
    Public Event LogError(SubRoutine As String, ErrorMessage As String)
    Public Event LogArchive(Logfilename As String, Logfilepath As String)
    Public dontCheckNewFile As Boolean
    ''' <summary>
    ''' Internal errors are written here; initDebugLogFileEventlog sets its Source and Log, and
    ''' WriteEntry needs those before it works.
    ''' </summary>
    Dim DebugLogFileEventLog As System.Diagnostics.EventLog = New System.Diagnostics.EventLog()
    Dim CurrentSize As Long
    ''' <summary>
    ''' The constructor sets this to False; when True, the writer loop raises LogError with start
    ''' and end timestamps for each pass.
    ''' </summary>
    Dim debuglogFileQueueDataThread As Boolean
    ''' <summary>
    ''' Same as above, for the archive loop.
    ''' </summary>
    Dim debugArchiveQueueDataThread As Boolean
    Dim mLogString As String
    ''' <summary>
    ''' Milliseconds the writer sleeps between passes, and before it restarts after an error; it is
    ''' read on each pass, so a new value applies after the current sleep.
    ''' </summary>
    Dim mLogFileTimerInterval As Integer
    ''' <summary>
    ''' Keyed by device name, with a FileLogProperties for that device's current file as the value;
    ''' newWriteLogThread creates and updates entries, and SaveLogdata refreshes size and last write
    ''' time.
    ''' </summary>
    Dim LogFileCollection As System.Collections.Hashtable = New System.Collections.Hashtable
    ''' <summary>
    ''' Its RawValue is set to the pending queue length on each writer pass, for external
    ''' monitoring.
    ''' </summary>
    Private _LogfileQueueCount As System.Diagnostics.PerformanceCounter

    ''' <summary>
    ''' Reads the count under a lock on the Queue type object; if that fails, the error goes to the
    ''' event log and the property returns Integer's default, 0.
    ''' </summary>
    Public ReadOnly Property LogQueueCount() As Integer
        Get
            Try
                Dim mLogqueueCount As Integer
                SyncLock GetType(Queue)
                    mLogqueueCount = LogQueue.Count
                End SyncLock
                Return mLogqueueCount
            Catch ex As Exception
                DebugLogFileEventLog.WriteEntry("LogQueueCount " & mLogString & " " & ex.Message, System.Diagnostics.EventLogEntryType.Error)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Same pattern as LogQueueCount, for files waiting to be archived.
    ''' </summary>
    Public ReadOnly Property ArchiveQueueCount() As Integer
        Get
            Try
                Dim mArchivequeueCount As Integer
                SyncLock GetType(Queue)
                    mArchivequeueCount = ArchiveQueue.Count
                End SyncLock
                Return mArchivequeueCount
            Catch ex As Exception
                DebugLogFileEventLog.WriteEntry("ArchiveQueueCount " & mLogString & " " & ex.Message, System.Diagnostics.EventLogEntryType.Error)
            End Try
        End Get
    End Property
    Public Property LogfileTimerInterval() As Integer
        Get
            LogfileTimerInterval = Me.mLogFileTimerInterval
        End Get
        Set(ByVal Value As Integer)
            Me.mLogFileTimerInterval = Value
        End Set
    End Property
    Public ReadOnly Property LogFileSize() As Long
        Get
            Try
                Return CurrentSize
            Catch ex As Exception

            End Try
        End Get
    End Property
    ''' <summary>
    ''' Default indexer; returns the recorded properties for a device, or Nothing when no entry for
    ''' that device has been processed yet.
    ''' </summary>
    Default Public ReadOnly Property getLogFileProperties(ByVal Device As String) As FileLogProperties
        Get
            If LogFileCollection.ContainsKey(Device) Then
                Return DirectCast(LogFileCollection(Device), FileLogProperties)
            End If
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' The event log and the counter are set up before the threads start, because both loops use
    ''' them on their first pass. Both threads are background threads, so they do not keep the
    ''' process alive. If any step throws, it is logged, and the threads after that step are not
    ''' started.
    ''' </summary>
    Public Sub New(ByVal logtype As PelbeVel.LogFileType, Optional ByVal logstring As String = "", Optional ByVal LogFileTimerInterval As Integer = 5000)
        Try
            Me.mLogfileType = logtype
            mLogString = logstring
            mLogFileTimerInterval = LogFileTimerInterval
            initDebugLogFileEventlog()
            debuglogFileQueueDataThread = False
            debugArchiveQueueDataThread = False
            InitLogfileQueuePerformanceCounter()
            ' The writer thread runs newWriteLogThread, which loops until an exception ends it.
            logFileThread = New Thread(logFileThreadStart)
            logFileThread.IsBackground = True
            logFileThread.Priority = ThreadPriority.Normal
            logFileThread.SetApartmentState(ApartmentState.MTA)
            logFileThread.Name = "WriteTimerlog - logFileThreadStart"
            logFileThread.Start()

            ' The archive thread runs ArchivingThread, which also loops until an exception ends
            ' it.
            ArchiveThread = New Thread(ArchiveThreadStart)
            ArchiveThread.IsBackground = True
            ArchiveThread.Priority = ThreadPriority.Normal
            ArchiveThread.SetApartmentState(ApartmentState.MTA)
            ArchiveThread.Name = "WriteTimerlog - ArchiveThreadStart"
            ArchiveThread.Start()


        Catch ex As Exception
            DebugLogFileEventLog.WriteEntry("Logfile - new " & mLogString & " " & ex.Message, System.Diagnostics.EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' ReadOnly must be False so the loops can assign RawValue; MachineName "." means the local
    ''' machine. Errors are ignored here.
    ''' </summary>
    Public Sub InitLogfileQueuePerformanceCounter()
        Try
            _LogfileQueueCount = New System.Diagnostics.PerformanceCounter()
            _LogfileQueueCount.CategoryName = "Evtelin Security Server"
            _LogfileQueueCount.CounterName = "Log file Queue Count"
            _LogfileQueueCount.MachineName = "."
            _LogfileQueueCount.ReadOnly = False
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Registers the event source in the Application log if it is missing; creating an event source
    ''' usually needs administrative rights, and any failure is reported through LogError instead of
    ''' being thrown.
    ''' </summary>
    Public Sub initDebugLogFileEventlog()
        Try
            If Not System.Diagnostics.EventLog.SourceExists("Neo_LogFile") Then
                System.Diagnostics.EventLog.CreateEventSource("Neo_LogFile", "Application")
            End If
            DebugLogFileEventLog.Source = "Neo_LogFile"
            DebugLogFileEventLog.Log = "Application"
            DebugLogFileEventLog.WriteEntry("InitDebugLogFileEventLog Started " & mLogString, System.Diagnostics.EventLogEntryType.Information)
        Catch ex As Exception
            RaiseEvent LogError("initDebugLogFileEventLog ", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Null entries are dropped silently. Enqueueing under SyncRoot keeps additions from
    ''' interleaving with the writer's clone-and-clear step.
    ''' </summary>
    Public Sub PutToLogQueue(ByVal LogData As LogFileQueueData)
        Try
            SyncLock LogQueue.SyncRoot
                If Not IsNothing(LogData) Then
                    LogQueue.Enqueue(LogData)
                End If

            End SyncLock
        Catch ex As Exception
            DebugLogFileEventLog.WriteEntry("PutToLogQueue " & mLogString & " " & ex.Message, System.Diagnostics.EventLogEntryType.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Reports the file through LogError before queuing it; null input is ignored.
    ''' </summary>
    Public Sub PutToArchiveQueue(ByVal FileProp As FileLogProperties)
        Try
            SyncLock ArchiveQueue.SyncRoot
                If Not IsNothing(FileProp) Then
                    RaiseEvent LogError("PutToArchiveQueue", "Putting " & FileProp.Filename & " from " & FileProp.Device & " to ArchiveQueue")
                    ArchiveQueue.Enqueue(FileProp)
                End If
            End SyncLock
        Catch ex As Exception
            RaiseEvent LogError("PutToArchiveQueue", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Takes a snapshot with ToArray under the lock and copies it into a new list, so callers can
    ''' walk it while the archive thread keeps dequeuing. Returns Nothing on error. Clearing
    ''' FilePropList in Finally does not affect the caller, because the return value is already
    ''' captured by then.
    ''' </summary>
    Public Function getArchiveQueue() As System.Collections.Generic.List(Of FileLogProperties)
        Dim TmpFileProperties As Object = New Object
        Dim FilePropList As System.Collections.Generic.List(Of FileLogProperties) = New System.Collections.Generic.List(Of FileLogProperties)
        Try
            SyncLock ArchiveQueue.SyncRoot
                TmpFileProperties = Me.ArchiveQueue.ToArray()
                For Each tmpProp As FileLogProperties In TmpFileProperties
                    FilePropList.Add(tmpProp)
                Next
                Return FilePropList

            End SyncLock
        Catch ex As Exception
            Return Nothing
        Finally
            TmpFileProperties = Nothing
            FilePropList = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Timer-style writer that the constructor does not start. It captures the queue length,
    ''' dequeues up to that many entries under the queue lock, and re-arms FileTimer in Finally.
    ''' </summary>
    Public Sub WriteLogThread()
        Dim ipcounter As Integer
        Dim LogData As LogFileQueueData = New LogFileQueueData
        Dim count As Integer
        Dim newFile As Boolean = True
        Dim StartTimer As DateTime
        Dim StopTimer As DateTime
        Dim StartTimer_str As String
        Dim StopTimer_str As String
        Try
            SyncLock LogQueue.SyncRoot
                ' The counter shows how many entries were pending at the start of the pass.
                count = LogQueue.Count
                Me._LogfileQueueCount.RawValue = count
            End SyncLock

            If count > 0 Then
                If debuglogFileQueueDataThread = True Then
                    StartTimer = DateTime.Now
                    StartTimer_str = StartTimer.ToString("dd-MM-yyyy HH:mm:ss.fff")
                End If
                Try
                    SyncLock LogQueue.SyncRoot
                        ' The upper bound is fixed from the earlier count, so the Count check
                        ' guards each iteration against a queue that shrank in the meantime.
                        For ipcounter = 1 To count
                            If LogQueue.Count > 0 Then
                                LogData = LogQueue.Dequeue
                                If newFile = True Then
                                    Using FStream As New FileStream(LogData.LogFilePath & "\" & LogData.LogfileName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                                        Me.mFileName = LogData.LogfileName
                                        newFile = False
                                        If LogData.LogfileName = Me.mFileName Then
                                            Using sw As New StreamWriter(FStream)
                                                ' The format depends on the instance's mLogfileType:
                                                ' FullOutPut writes date, device and data separated
                                                ' by spaces; StatusTypeOutPut writes date, severity,
                                                ' device and data separated by tabs; OnlyEventData
                                                ' writes the data alone.
                                                If Me.mLogfileType = PelbeVel.LogFileType.FullOutPut Then
                                                    sw.WriteLine(LogData.LogDate & " " & LogData.Device & " " & LogData.EventData)
                                                ElseIf Me.mLogfileType = LogFileType.StatusTypeOutPut Then
                                                    sw.WriteLine(LogData.LogDate & vbTab & LogData.LogSeverityText & vbTab & LogData.Device & vbTab & LogData.EventData)
                                                ElseIf Me.mLogfileType = LogFileType.OnlyEventData Then
                                                    sw.WriteLine(LogData.EventData)
                                                End If
                                            End Using
                                        Else
                                            Using sw As StreamWriter = New StreamWriter(LogData.LogFilePath & "\" & LogData.LogfileName, True)
                                                Me.mFileName = LogData.LogfileName
                                                newFile = False
                                                sw.WriteLine(LogData.LogDate & " " & LogData.EventData)
                                            End Using
                                        End If
                                    End Using
                                End If
                            End If
                        Next
                        If debuglogFileQueueDataThread = True Then
                            StopTimer = DateTime.Now
                            StopTimer_str = StopTimer.ToString("dd-MM-yyyy HH:mm:ss.fff")
                        End If

                    End SyncLock
                Catch ex As Exception
                    DebugLogFileEventLog.WriteEntry("WriteLogThread " & mLogString & " " & ex.Message, System.Diagnostics.EventLogEntryType.Error)
                End Try
            End If
            LogData = Nothing

        Catch ex As Exception
            DebugLogFileEventLog.WriteEntry("WriteLogThread end " & mLogString & " " & ex.Message, System.Diagnostics.EventLogEntryType.Error)

        Finally
            ' FileTimer is re-armed even when the pass failed, as long as a timer has been
            ' assigned.
            Try
                If Not IsNothing(Me.FileTimer) Then
                    Me.FileTimer.Change(mLogFileTimerInterval, mLogFileTimerInterval)
                End If

            Catch ex As Exception
                DebugLogFileEventLog.WriteEntry("WriteLogThread end Finally " & mLogString & " " & ex.Message, System.Diagnostics.EventLogEntryType.Error)
            End Try
        End Try

    End Sub
    ''' <summary>
    ''' Writer loop. Each pass takes the delegate's Monitor lock, moves all pending entries out of
    ''' LogQueue, updates the per-device bookkeeping, and appends each entry with SaveLogdata. For
    ''' example, if device "A" is recorded with "x.log" and an event count of 5, two more "x.log"
    ''' entries raise the count to 7; an entry naming "y.log" then counts as a rollover.
    ''' </summary>
    Public Sub newWriteLogThread()
        Dim LogData As LogFileQueueData = New LogFileQueueData
        Try

            Dim LogQueueCount As Integer = 0
            Dim StartTimer_str As String = ""
            Dim StopTimer_str As String = ""
            Dim LogQueueCopy As Queue = New Queue
            Dim index As Integer = 0

            Do
                ' The lock is released at the end of every pass, and in Finally if an exception
                ' ends the loop.
                System.Threading.Monitor.Enter(Me.logFileThreadStart) ' <== Lock this function

                SyncLock LogQueue.SyncRoot
                    LogQueueCount = LogQueue.Count

                    Me._LogfileQueueCount.RawValue = LogQueueCount
                    If LogQueueCount > 0 Then
                        ' Clone gives a shallow copy, and Clear then empties the shared queue.
                        ' Producers are blocked only for this brief step, not while files are
                        ' written, and anything added afterwards waits for the next pass.
                        LogQueueCopy = LogQueue.Clone
                        LogQueueCount = LogQueueCopy.Count
                        LogQueue.Clear()
                    End If
                End SyncLock
                If LogQueueCount > 0 Then
                    If debuglogFileQueueDataThread = True Then
                        Dim myDateTime As DateTime = DateTime.Now
                        StartTimer_str = myDateTime.ToString("dd-MM-yyyy HH:mm:ss.fff")
                        RaiseEvent LogError("newWriteLogThread ", mLogString & " - Starttimer " & StartTimer_str & " " & mLogString)
                    End If
                    For index = 1 To LogQueueCount
                        If LogQueueCopy.Count > 0 Then
                            LogData = LogQueueCopy.Dequeue
                            ' An entry with a null or empty Device skips the bookkeeping, but it
                            ' is still written to disk by SaveLogdata below.
                            If Not IsNothing(LogFileCollection) AndAlso Not IsNothing(LogData.Device) Then
                                If LogData.Device.Length > 0 Then
                                    If Not LogFileCollection.Contains(LogData.Device) Then
                                        ' First entry seen for a device: its file, path and
                                        ' archive folder are recorded with an event count of 1; no
                                        ' rollover is involved.
                                        Dim Fileproperties As FileLogProperties = New FileLogProperties
                                        Fileproperties.Device = LogData.Device
                                        Fileproperties.Filename = LogData.LogfileName
                                        Fileproperties.FilePath = LogData.LogFilePath
                                        Fileproperties.ArchivePath = LogData.ArchiveFolder
                                        Fileproperties.EventCount = 1
                                        LogFileCollection.Add(LogData.Device, Fileproperties)
                                        RaiseEvent LogError("PutToLogQueue - Add new logfile to Logfilecollection", "Device " & Fileproperties.Device & " " & Fileproperties.Filename)
                                    ElseIf LogFileCollection.Contains(LogData.Device) Then
                                        ' The comparison uses late binding on the Hashtable item
                                        ' and is case-sensitive, so "Log.txt" and "log.txt" count
                                        ' as different files and trigger a rollover.
                                        If LogData.LogfileName.Equals(LogFileCollection.Item(LogData.Device).filename) Then
                                            LogFileCollection.Item(LogData.Device).Eventcount += 1
                                        Else
                                            ' The stored object is about to be changed in place,
                                            ' so its fields are first copied into a new object
                                            ' that keeps describing the finished file for the
                                            ' archive queue and the messages below.
                                            Dim tmp As FileLogProperties = DirectCast(LogFileCollection.Item(LogData.Device), FileLogProperties)
                                            Dim LFile As String = tmp.Filename
                                            Dim LFilesize As Long = tmp.Filesize
                                            Dim LWrite As DateTime = tmp.LastWrite
                                            Dim LEventcount As Long = tmp.Eventcount
                                            Dim LFilepath As String = tmp.FilePath
                                            Dim LArchiveFilename As String = tmp.ArchiveFilename
                                            Dim LArchivepath As String = tmp.ArchivePath
                                            Dim LDevice As String = tmp.Device
                                            Dim Fileproperties As FileLogProperties = New FileLogProperties
                                            Fileproperties.Filename = LFile
                                            Fileproperties.Filesize = LFilesize
                                            Fileproperties.LastWrite = LWrite
                                            Fileproperties.Eventcount = LEventcount
                                            Fileproperties.FilePath = LFilepath
                                            Fileproperties.ArchiveFilename = LArchiveFilename
                                            Fileproperties.ArchivePath = LArchivepath
                                            Fileproperties.Device = LDevice

                                            ' The stored entry now points at the new file, and its
                                            ' count restarts at 1. Filesize and LastWrite keep the
                                            ' old file's values until SaveLogdata writes to the
                                            ' new file.
                                            LogFileCollection.Item(LogData.Device).Filename = LogData.LogfileName
                                            LogFileCollection.Item(LogData.Device).FilePath = LogData.LogFilePath
                                            LogFileCollection.Item(LogData.Device).ArchivePath = LogData.ArchiveFolder
                                            LogFileCollection.Item(LogData.Device).Eventcount = 1
                                            ' Subscribers receive the stored object, which already
                                            ' describes the new file.
                                            RaiseEvent LogFileCreated(DirectCast(LogFileCollection(LogData.Device), FileLogProperties))
                                            ' The old file is queued for archiving only when the
                                            ' entry that caused the rollover has PutToArchive set;
                                            ' otherwise it stays where it is.
                                            If LogData.PutToArchive Then
                                                Me.PutToArchiveQueue(Fileproperties)
                                                RaiseEvent LogError("PutToLogQueue " & LogData.Device, "Logfile " & LFile & " Taken to archiving")
                                            Else
                                                RaiseEvent LogError("PutToLogQueue " & LogData.Device, "Logfile " & LFile & " Is not Taken to archiving")
                                            End If
                                            RaiseEvent LogError("PutToLogQueue " & LogData.Device, "Logfile Changed from " & LFile & " to " & LogData.LogfileName)
                                            RaiseEvent LogError("PutToLogQueue " & LogData.Device, "Logfile Size " & LFilesize)
                                            RaiseEvent LogError("PutToLogQueue " & LogData.Device, "Logfile Event count " & LEventcount)
                                            RaiseEvent LogError("PutToLogQueue " & LogData.Device, "Logfile LastWrite " & LWrite.ToString)
                                        End If
                                    End If
                                Else
                                    RaiseEvent LogError("PutToLogQueue", "Logdata.device.length > 0")
                                End If
                            End If
                            ' SaveLogdata opens and closes the file for each entry; a failure is
                            ' reported, and the loop moves on to the next entry.
                            If Not SaveLogdata(LogData) Then
                                RaiseEvent LogError("newWriteLogThread", mLogString & " error writing data to disk ")
                            End If
                        End If
                        ' Reads the live shared queue, so the counter also includes entries that
                        ' arrived during this pass.
                        Me._LogfileQueueCount.RawValue = LogQueue.Count
                    Next
                    LogQueueCopy = Nothing
                    If debuglogFileQueueDataThread = True Then
                        Dim myDateTime As DateTime = DateTime.Now
                        StopTimer_str = myDateTime.ToString("dd-MM-yyyy HH:mm:ss.fff")
                        RaiseEvent LogError("newWriteLogThread ", mLogString & " - Endtimer " & StopTimer_str & " " & mLogString)

                    End If

                End If

                System.Threading.Monitor.Exit(Me.logFileThreadStart) ' <== Unlock this function
                ' The sleep happens after the lock is released, so the lock is not held while the
                ' thread is idle.
                System.Threading.Thread.Sleep(mLogFileTimerInterval)

            Loop
        Catch ex As Exception
            ' The event log write is wrapped so that a failure there cannot stop the restart
            ' below.
            Try
                DebugLogFileEventLog.WriteEntry("newWriteLogThread " & mLogString & " " & ex.Message, System.Diagnostics.EventLogEntryType.Error)
            Catch
            End Try
            ' The restart path: re-arm FileTimer if it is set, wait one interval, then start a new
            ' thread on the same method. The new thread blocks on Monitor.Enter until this
            ' thread's Finally releases the lock.
            If Not IsNothing(Me.FileTimer) Then
                Me.FileTimer.Change(5000, 5000)
            End If
            System.Threading.Thread.Sleep(mLogFileTimerInterval)
            logFileThread = New Thread(logFileThreadStart)
            logFileThread.IsBackground = True
            logFileThread.Priority = ThreadPriority.Normal
            logFileThread.Name = "WriteTimerlog - logFileThreadStart"
            logFileThread.Start()
        Finally

            If Not IsNothing(Me.FileTimer) Then
                Me.FileTimer.Change(5000, 5000)
            End If
            ' IsEntered checks whether the current thread holds the lock, so Exit is called only
            ' then; calling Exit without holding it would throw SynchronizationLockException.
            If System.Threading.Monitor.IsEntered(Me.logFileThreadStart) Then System.Threading.Monitor.Exit(Me.logFileThreadStart) '<== ALways release the lock no matter what
        End Try

    End Sub
    ''' <summary>
    ''' Archive loop. Each pass dequeues at most one file, so the inner loop runs once or not at
    ''' all. For that file it raises StartArchive, computes the MD5, and reports status 1 through
    ''' UpdateLogfile. It then zips the file; on success it reports status 3, waits for exclusive
    ''' access, and deletes the source; on failure it reports status 2. With a 5 s sleep after each
    ''' file and another per pass, three queued files need at least about 30 s.
    ''' </summary>
    Public Sub ArchivingThread()
        Dim LogData As Queue = New Queue
        Dim Propdata As FileLogProperties = New FileLogProperties
        Try

            Dim LogQueueCount As Integer = 0
            Dim StartTimer_str As String = ""
            Dim StopTimer_str As String = ""
            Dim index As Integer = 0
            Do
                System.Threading.Monitor.Enter(Me.ArchiveThreadStart) ' <== Lock this function

                SyncLock ArchiveQueue.SyncRoot
                    If Me.ArchiveQueue.Count > 0 Then
                        LogData = New Queue
                        ' Only one item is moved per pass, even when more are waiting; the rest
                        ' stay in ArchiveQueue for later passes.
                        LogData.Enqueue(ArchiveQueue.Dequeue)
                        LogQueueCount = LogData.Count
                    End If

                End SyncLock
                If LogQueueCount > 0 Then
                    For index = 1 To LogQueueCount
                        If LogData.Count > 0 Then
                            Propdata = LogData.Dequeue
                            If debugArchiveQueueDataThread = True Then
                                Dim myDateTime As DateTime = DateTime.Now
                                StartTimer_str = myDateTime.ToString("dd-MM-yyyy HH:mm:ss.fff")
                                RaiseEvent LogError("ArchivingThread ", mLogString & " - Starttimer " & StartTimer_str & " " & mLogString)
                            End If
                            RaiseEvent StartArchive(Propdata.Device, Propdata.Filename, DateTime.Now)
                            Dim MD5Stopwatch As System.Diagnostics.Stopwatch = New System.Diagnostics.Stopwatch
                            MD5Stopwatch.Start()
                            Dim MD5 As String = ""
                            ' The MD5 stays an empty string when the source file no longer exists;
                            ' ComputeMD5 also returns an empty string when it fails.
                            If System.IO.File.Exists(Propdata.FilePath & "\" & Propdata.Filename) Then
                                MD5 = ComputeMD5(Propdata.FilePath & "\" & Propdata.Filename)
                            End If
                            MD5Stopwatch.Stop()
                            If debugArchiveQueueDataThread = True Then
                                RaiseEvent LogError("ArchivingThread ", "ArchivingThread - " & mLogString & " - File MD5 took " & MD5Stopwatch.ElapsedMilliseconds & " ms")
                            End If
                            RaiseEvent UpdateLogfile(Propdata.Device, Propdata.Filename, MD5, Propdata.FilePath, Propdata.ArchivePath, 1)
                            ' Arguments are the full source path, the entry name inside the zip,
                            ' and the target path without ".zip", which Zipit appends.
                            If Zipit(Propdata.FilePath & "\" & Propdata.Filename, Propdata.Filename, Propdata.ArchivePath & "\" & Propdata.Filename) Then
                                RaiseEvent LogError("ArchivingThread", "Archived " & Propdata.Filename & " to " & Propdata.ArchivePath)
                                RaiseEvent UpdateArchiveStatusOnLogfile(Propdata.Device, Propdata.Filename, True, 3)
                                RaiseEvent StopArchive(Propdata.Device, Propdata.Filename, DateTime.Now)
                                If System.IO.File.Exists(Propdata.FilePath & "\" & Propdata.Filename) Then
                                    Try
                                        Dim LogFileSizeCheckWatch As System.Diagnostics.Stopwatch = New System.Diagnostics.Stopwatch
                                        LogFileSizeCheckWatch.Start()
                                        ' Retries an exclusive open for up to about 45 s. Delete
                                        ' runs even when those retries give up, and any error it
                                        ' throws is reported by the Catch below.
                                        StartFileCheck(Propdata.FilePath & "\" & Propdata.Filename)
                                        LogFileSizeCheckWatch.Stop()
                                        System.IO.File.Delete(Propdata.FilePath & "\" & Propdata.Filename)
                                    Catch ex As Exception
                                        RaiseEvent LogError("ArchivingThread - Delete logfile : " & Propdata.Device & " - " & Propdata.FilePath & "\" & Propdata.Filename, ex.Message)
                                    End Try
                                End If
                            Else
                                RaiseEvent LogError("ArchivingThread", "Failed to Zip the file")
                                RaiseEvent UpdateArchiveStatusOnLogfile(Propdata.Device, Propdata.Filename, False, 2)
                                RaiseEvent StopArchive(Propdata.Device, Propdata.Filename, DateTime.Now)
                            End If

                            If debugArchiveQueueDataThread = True Then
                                Dim myDateTime As DateTime = DateTime.Now
                                StopTimer_str = myDateTime.ToString("dd-MM-yyyy HH:mm:ss.fff")
                                RaiseEvent LogError("ArchivingThread ", mLogString & " - Endtimer " & StopTimer_str & " " & mLogString)
                            End If
                            System.Threading.Thread.Sleep(5000)
                        End If
                    Next
                    LogData = Nothing

                End If
                ' Reset so that a later pass with an empty queue does not repeat the inner loop on
                ' stale data.
                LogQueueCount = 0
                System.Threading.Monitor.Exit(Me.ArchiveThreadStart) ' <== Unlock this function
                System.Threading.Thread.Sleep(5000)
            Loop
        Catch ex As Exception
            ' Any exception ends the loop and ArchiveTimer is re-armed if set; unlike the writer,
            ' no replacement thread is started here.
            RaiseEvent LogError("Error in ArchivingThread", mLogString & " - End " & ex.Message)
            If Not IsNothing(Me.ArchiveTimer) Then
                Me.ArchiveTimer.Change(5000, 5000)
            End If

        Finally
            If Not IsNothing(Me.ArchiveTimer) Then
                Me.ArchiveTimer.Change(5000, 5000)
            End If
            ' The lock is released only if this thread holds it, which avoids an exception from
            ' Exit.
            If System.Threading.Monitor.IsEntered(Me.ArchiveThreadStart) Then System.Threading.Monitor.Exit(Me.ArchiveThreadStart)
            LogData = Nothing
            Propdata = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Tries to open the file with FileShare.None, which succeeds only when no other handle is
    ''' open, up to 10 times with 5 s between attempts. It ends on success or after the tenth
    ''' attempt without a final sleep, and returns nothing either way, so the caller cannot tell
    ''' which happened.
    ''' </summary>
    Public Sub StartFileCheck(ByVal Filename As String)
        Dim ChekcedCounter As Integer = 0
        Do
            Try
                ChekcedCounter += 1
                Using FStream As New FileStream(Filename, FileMode.Open, FileAccess.Read, FileShare.None)
                    RaiseEvent LogError("StartFileCheck", "!!!!!!!!!!!!!!!!!!!!! " & Filename & " Will be put to process queue. File has been checked " & ChekcedCounter & " Time's")
                    ' Exit Do skips the retry message and the sleep below, so they run only after
                    ' a failed attempt.
                    Exit Do
                End Using
            Catch ex As Exception

            End Try
            RaiseEvent LogError("StartFileCheck", "Trying to check file again, checked : " & ChekcedCounter & " Time/s")
            If ChekcedCounter = 10 Then
                Exit Do
            End If
            System.Threading.Thread.Sleep(5000)
        Loop
    End Sub
    ''' <summary>
    ''' Appends a single entry to its file and returns True, or returns False for a null entry or
    ''' any IO error, so no exception reaches the writer loop. FileShare.ReadWrite lets other
    ''' readers and writers keep the file open at the same time.
    ''' </summary>
    Public Function SaveLogdata(ByVal Logdata As LogFileQueueData) As Boolean
        Try
            If IsNothing(Logdata) Then
                Return False
            End If
            Try
                Using FStream As New FileStream(Logdata.LogFilePath & "\" & Logdata.LogfileName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                    Using sw As New StreamWriter(FStream)
                        ' Unlike WriteLogThread, the format comes from the entry's own FileType; a
                        ' FileType of Nothing falls back to the full date, device and data format.
                        If IsNothing(Logdata.FileType) Then
                            sw.WriteLine(Logdata.LogDate & " " & Logdata.Device & " " & Logdata.EventData)
                        ElseIf Logdata.FileType = LogFileType.FullOutPut Then
                            sw.WriteLine(Logdata.LogDate & " " & Logdata.Device & " " & Logdata.EventData)
                        ElseIf Logdata.FileType = LogFileType.OnlyEventData Then
                            sw.WriteLine(Logdata.EventData)
                        ElseIf Logdata.FileType = LogFileType.StatusTypeOutPut Then
                            sw.WriteLine(Logdata.LogDate & vbTab & Logdata.LogSeverityText & vbTab & Logdata.Device & vbTab & Logdata.EventData)
                        End If
                        ' Flushing first makes FStream.Length include the line just written, so
                        ' the size recorded below is current.
                        sw.Flush()
                        If Not IsNothing(Logdata.Device) AndAlso Logdata.Device.Length > 0 Then
                            ' Only devices already in the collection are updated;
                            ' newWriteLogThread adds them before calling this method.
                            If LogFileCollection.Contains(Logdata.Device) Then
                                LogFileCollection.Item(Logdata.Device).filesize = FStream.Length
                                LogFileCollection.Item(Logdata.Device).lastwrite = DateTime.Now
                            End If
                        End If
                    End Using
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Zips one file into ZipPath plus ".zip", using ZipFilename as the entry name. Any existing
    ''' archive at that path is deleted first, so the result always holds just this file. Returns
    ''' False when the source is missing or an error occurs; otherwise True.
    ''' </summary>
    Public Function Zipit(ByVal FilePath As String, ByVal ZipFilename As String, ByVal ZipPath As String) As Boolean
        Dim I As Integer
        Dim chunkSize As Integer = 8096
        Dim buffer As Byte()

        Try
            If File.Exists(FilePath) Then
                Dim FName As String = FilePath
                Console.WriteLine(FName)
                If System.IO.File.Exists(ZipPath & ".zip") Then
                    Console.WriteLine("ZIP File already exist " & ZipPath & ".zip")
                    RaiseEvent LogError("ZipIt", "Archive Error - Zip fil eksisterer allerede " & ZipPath & ".zip" & " - sletter arkivet")
                    System.IO.File.Delete(ZipPath & ".zip")
                End If
                If Not System.IO.File.Exists(ZipPath & ".zip") Then
                    RaiseEvent LogError("ZipIt", "Putting " & FilePath & " To Zip Archive : " & ZipPath & ".zip")
                    Using Zip As ZipOutputStream = New ZipOutputStream(File.Create(ZipPath & ".zip"))
                    Zip.SetLevel(5)

                    Using fs1 = System.IO.File.OpenRead(FName)
                        ' Files larger than 8096 bytes are read in 8096-byte chunks. Smaller files
                        ' get a buffer of length+1, because ReDim takes an upper bound. For
                        ' example, a 100-byte file gets a 101-byte buffer; the first read returns
                        ' 100 bytes and the next returns 0.
                        If fs1.Length > chunkSize Then
                            ReDim buffer(chunkSize - 1)
                        Else
                            ReDim buffer(fs1.Length)
                        End If

                        Zip.PutNextEntry(New ZipEntry(ZipFilename))

                        Dim totalLen As Long = fs1.Length
                        Dim chunkCount As Long
                        If totalLen >= chunkSize Then
                            chunkCount = CLng(CDbl(totalLen) / CDbl(chunkSize)) / 10
                        End If

                        Dim chunksRead As Long = 0

                        ' Each read is written to the entry, including the final zero-length read;
                        ' the loop stops when Read returns 0 at end of file.
                        Do
                            I = fs1.Read(buffer, 0, buffer.Length)

                            Zip.Write(buffer, 0, I)



                            chunksRead += 1
                        Loop While I > 0
                        Console.WriteLine("Adding file : to zip " & FName)

                        ' Finish writes the zip's central directory; without it the archive would
                        ' not be a readable zip.
                        Zip.Finish()
                        Zip.Close()

                    End Using
                    End Using
                End If
            Else
                RaiseEvent LogError("ZipIt", "Archive Error - Source fil eksisterer ikke " & FilePath & " Zip arkivering afsluttet")
                Return False
            End If

            Return True
        Catch ex As Exception
            Console.WriteLine("Error in Zipit " & ex.Message)
            Return False
        Finally
            buffer = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Hashes the file as a stream without loading it fully into memory, and returns 32 lowercase
    ''' hex characters with BitConverter's dashes removed. Returns an empty string on any failure,
    ''' for example a missing or inaccessible file.
    ''' </summary>
    Public Function ComputeMD5(ByVal Filename As String) As String
        Try
            Dim MD5Hash As String = ""
            Using FStream As New FileStream(Filename, FileMode.Open)
                Dim md5 As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()

                md5.ComputeHash(FStream)

                MD5Hash = BitConverter.ToString(md5.Hash).Replace("-", "").ToLower

            End Using
            Return MD5Hash
        Catch ex As Exception
            Console.WriteLine("Error in ComputeMD5 " & ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Gives the same result format as ComputeMD5, but reads the whole file into memory first.
    ''' </summary>
    Public Function ComputeMD5New(ByVal Filename As String) As String
        Try
            Dim md5 As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()
            md5.ComputeHash(File.ReadAllBytes(Filename))

            Return BitConverter.ToString(md5.Hash).Replace("-", "").ToLower
        Catch ex As Exception
            Console.WriteLine("Error in ComputeMD5 " & ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns the SHA-256 hash as Base64 (44 characters), not hex, so its output cannot be
    ''' compared directly with the MD5 strings; returns an empty string on failure.
    ''' </summary>
    Public Function ComputeSHA256(ByVal Filename As String) As String
        Try
            Dim FS As FileStream = New FileStream(Filename, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
            Dim sha256 As SHA256Managed = New SHA256Managed
            sha256.ComputeHash(FS)
            FS.Close()

            Return Convert.ToBase64String(sha256.Hash)
        Catch ex As Exception
            Console.WriteLine("Error in ComputeMD5 " & ex.Message)
            Return ""
        End Try
    End Function

End Class
