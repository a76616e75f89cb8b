' Drains the shared syslog input queue on a background thread and routes each event either to its
' granted host's handler or into device discovery. StartSyslogQueueListener sets up the
' performance counter and then starts newSyslogQueueThread. Every five seconds that thread takes
' what is waiting in SyslogInputQueue, but only while the drive-space alert is NONE or _25. It
' hands each item to DataReceived. DataReceived decides by source address whether the host is
' granted, promoted, newly registered or counted as not granted.
Imports System.Collections

Imports PelbeVel

Imports System.Threading
Public Module SyslogQueueListener

#Region "..:: Variables ::.."

    ''' <summary>
    ''' This delegate starts the worker thread and also serves as the lock object that
    ''' newSyslogQueueThread holds for each processing pass.
    ''' </summary>
    Private syslogFileThreadStart As Threading.ThreadStart = AddressOf newSyslogQueueThread

    ''' <summary>
    ''' Before each dequeue this holds the size of the local queue. For a batch of 3 it reads 3,
    ''' then 2, then 1, so it never shows the final 0.
    ''' </summary>
    Public InnerQueueCount As Long
    Private syslogFileThread As Threading.Thread

    ''' <summary>
    ''' The counter is written with the size of SyslogInputQueue, so it reports the backlog and not
    ''' the work done.
    ''' </summary>
    Private _SyslogQueueCount As PerformanceCounter
#End Region

    ''' <summary>
    ''' Start the Syslog Logging Thread
    ''' </summary>
    Sub StartSyslogQueueListener()
        Try
            ' The counter must exist before the thread starts, because the loop writes RawValue
            ' right away.
            InitSyslogQueuePerformanceCounter()
            syslogFileThread = New Thread(syslogFileThreadStart)

            ' As a background thread it does not keep the process alive at shutdown.
            syslogFileThread.IsBackground = True
            syslogFileThread.Priority = ThreadPriority.Lowest
            ' The apartment state must be set before Start, or the call has no effect.
            syslogFileThread.SetApartmentState(ApartmentState.MTA)
            syslogFileThread.Name = "SyslogQueuelog - logFileThreadStart"
            syslogFileThread.Start()

            ' Debug tracing is switched off once the thread starts, so the trace branches in the
            ' loop stay silent until something sets the flag again.
            DebuglogFileQueueDataThread = False
        Catch ex As System.Exception
        End Try
    End Sub

    Sub InitSyslogQueuePerformanceCounter()
        Try
            _SyslogQueueCount = New PerformanceCounter
            ' This creates a writable counter in a custom category on the local machine.
            ' MachineName "." means the local machine.
            _SyslogQueueCount.CategoryName = "Evtelin Security Server"
            _SyslogQueueCount.CounterName = "Syslog Queue Count"
            _SyslogQueueCount.MachineName = "."
            _SyslogQueueCount.ReadOnly = False

        Catch ex As System.Exception

        End Try
    End Sub

    ''' <summary>
    ''' The loop has no exit condition. It ends only through an exception, which is logged, and
    ''' Finally then releases the lock if it is still held.
    ''' </summary>
    Sub newSyslogQueueThread()

        Try
            Dim QueueData As syslogQueueData = New syslogQueueData
            Dim logcount As Integer = 0
            Dim endLogTime As String = ""
            Dim startLogTime As String = ""
            Dim reloadTime As String = ""

            Dim LocalSchedulerQueue As Collections.Queue = New Queue

            Dim loop1 As Integer = 0

            Do
                ' The lock is taken before any queue access and released before the sleep, so it
                ' is never held while the thread idles.
                Monitor.Enter(syslogFileThreadStart)

                _SyslogQueueCount.RawValue = mdDefaults.SyslogInputQueue.GetSyslogQueueSize
                ' Items are processed only when disk space is fine or at the 25 threshold. At _20
                ' an error is logged and the input queue is left untouched, so events wait for a
                ' later pass. Any other alert value does nothing.
                If ((ServerDriveSpaceAlert = DriveSpaceThreshold.NONE) Or (ServerDriveSpaceAlert = DriveSpaceThreshold._25)) Then
                    logcount = SyslogInputQueue.GetSyslogQueueSize()

                    If logcount > 0 Then
                        ' Items are taken from the queue returned by Clone, not from
                        ' SyslogInputQueue itself. logcount is then reset to that queue's Count.
                        LocalSchedulerQueue = SyslogInputQueue.Clone

                        logcount = LocalSchedulerQueue.Count
                    End If

                    If DebuglogFileQueueDataThread = True Then
                        ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("newSyslogQueueThread", "Syslog data in Queue " & logcount)
                    End If

                    If logcount > 0 Then
                        If DebuglogFileQueueDataThread = True Then
                            startLogTime = Date.Now.ToString("dd-MM-yyyy HH:mm:ss.fff")
                        End If
                        If DebuglogFileQueueDataThread = True Then
                            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("newSyslogQueueThread", "QueueCount " & LocalSchedulerQueue.Count & " SyslogQueue " & mdDefaults.SyslogInputQueue.GetSyslogQueueSize())
                        End If
                        ' The loop bound is fixed at the start. The Count > 0 guard skips the
                        ' leftover iterations if the local queue empties early.
                        For loop1 = 1 To logcount
                            If LocalSchedulerQueue.Count > 0 Then

                                InnerQueueCount = LocalSchedulerQueue.Count
                                QueueData = LocalSchedulerQueue.Dequeue

                                ' new log event
                                Dim sw As Stopwatch = New Stopwatch()

                                sw.Reset()
                                sw.Start()

                                ' The five-argument overload is used here, so the record-based
                                ' overload below is not called from this loop.
                                DataReceived(QueueData.datetime, QueueData.SourceAddresse, QueueData.data, QueueData.EventQueueData, QueueData.EvtProtocol)

                                sw.Stop()

                                Dim elapsedTime As TimeSpan = New TimeSpan()

                                elapsedTime = sw.Elapsed

                                ' Refreshing the counter after each item lets monitoring follow
                                ' the backlog during a long batch.
                                _SyslogQueueCount.RawValue = mdDefaults.SyslogInputQueue.GetSyslogQueueSize
                            End If
                        Next

                        ' The batch queue is dropped after use. The next pass builds a fresh one
                        ' only if items are waiting.
                        LocalSchedulerQueue = Nothing

                        If DebuglogFileQueueDataThread = True Then
                            endLogTime = Date.Now.ToString("dd-MM-yyyy HH:mm:ss.fff")
                        End If
                    End If

                ElseIf ServerDriveSpaceAlert = DriveSpaceThreshold._20 Then
                    ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("newSyslogQueueThread", "newSyslogQueueThread, Alert can't write to disk, because not enough disk space.")
                End If

                Monitor.Exit(syslogFileThreadStart)

                ' sleep ...
                System.Threading.Thread.Sleep(5 * 1000)
                reloadTime = Date.Now.ToString("dd-MM-yyyy HH:mm:ss.fff")
                If DebuglogFileQueueDataThread = True Then
                End If
            Loop
        Catch ex As Exception
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("newSyslogQueueThread", "Error in newSyslogQueueThread - End " & ex.Message)
        Finally
            If Monitor.IsEntered(syslogFileThreadStart) Then Monitor.Exit(syslogFileThreadStart)
        End Try
    End Sub

    Sub DataReceived(time As Date,
                     ByVal source As String,
                     ByVal data As String,
                     ByVal EventQueueData As DbQueueData,
                     ByVal EvtProtocol As EventProtocol)

        Try
            Dim SourceAry() As String = Split(source, ":")
            source = SourceAry(0)
            If checkGrantedHost(source) Then
                'host already grantet

                ' used for filestructure, from packetfilter ...
                Dim logid As Long = 0

                ' right the event 
                Try
                    If (EvtProtocol = EventProtocol.SYSLOG) Then
                        ' CR and LF are removed so that a multi-line syslog message is stored as
                        ' one line, for example "a\r\nb" becomes "ab".
                        data = data.Replace(vbCr, "")
                        data = data.Replace(vbLf, "")

                        If DebugSyslogEvents Then
                        End If

                        ' logid is always 0 here. The host object chosen by the trimmed source
                        ' address receives the event.
                        mHostObject(source).puteventdata(logid, time, source, data, EventQueueData, EvtProtocol)

                    ElseIf (EvtProtocol = EventProtocol.WINDOWSEVENTLOG) Then
                        ' Windows event log entries pass the fixed text "WindowsEventLog" instead
                        ' of the raw data. Other protocol values are dropped without notice.
                        mHostObject(source).puteventdata(logid, time, source, "WindowsEventLog", EventQueueData, EvtProtocol)
                    End If

                Catch ex As Exception
                End Try
            Else
                'new host
                If ServerConfiguration.DeviceAutoDiscovery Then
                    Try
                        ' A host already in the not-granted list is promoted. It is given a DNS
                        ' name if lookup is on and returns text, otherwise its IP. It is added to
                        ' GrantedHosts and removed from the not-granted list.
                        If checkNotGrantedHost(source) Then
                            Dim tmpGrantedDevice As New GrantedDeviceClass
                            If ServerConfiguration.DeviceNameLookup Then
                                Dim dnsName As String = getDNSName(source)
                                If (Not String.IsNullOrEmpty(dnsName)) Then
                                    tmpGrantedDevice.Hostname = dnsName
                                Else
                                    tmpGrantedDevice.Hostname = source
                                End If
                            Else
                                tmpGrantedDevice.Hostname = source
                            End If


                            ' Each newly granted device gets a fresh GUID as its ID.
                            tmpGrantedDevice.deviceID = getGuid.ToString
                            tmpGrantedDevice.IPAddress = source
                            GrantedHosts.Add(tmpGrantedDevice)
                            notGrantedHosts.DeleteSource(source)
                            AddNewDeviceToServer(source, tmpGrantedDevice.Hostname)
                        Else
                            ' A host seen for the first time is granted under its IP as hostname,
                            ' with no DNS lookup. It is registered with an empty name.
                            Dim tmpGrantedDevice As New GrantedDeviceClass
                            tmpGrantedDevice.deviceID = getGuid.ToString
                            tmpGrantedDevice.Hostname = source
                            tmpGrantedDevice.IPAddress = source

                            GrantedHosts.Add(tmpGrantedDevice)
                            AddNewDeviceToServer(source, "")

                            ' A device row is written only for MSSQL or MySQL back ends. The
                            ' result of CreateDevice does not change the flow.
                            If ServerConfiguration.DSN_DatabaseType = DatabaseType.MSSQL_SERVER Or ServerConfiguration.DSN_DatabaseType = DatabaseType.MYSQL_SERVER Then
                                If ServerDBlog.CreateDevice(tmpGrantedDevice.deviceID, source, tmpGrantedDevice.Hostname, 0, -1, 0, "") Then

                                Else
                                End If
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                Else
                    ' Without auto-discovery, events from unknown hosts are only counted. Find
                    ' runs twice to read and write the same entry's syslogCount.
                    If checkNotGrantedHost(source) Then
                        notGrantedHosts(notGrantedHosts.Find(source)).syslogCount = notGrantedHosts(notGrantedHosts.Find(source)).syslogCount + 1
                    Else
                        Dim t As New notGrantedDeviceClass
                        t.HostName = source
                        t.syslogCount = 1
                        notGrantedHosts.Add(t)
                        ' The XML file under AppPath is saved only when a new not-granted host is
                        ' added. Count increments stay in memory.
                        SaveNotGrantedHosts(AppPath & "\notgranted.xml", notGrantedHosts)
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The routing rules are the same as the five-argument overload, but this one takes the whole
    ''' queue record and unpacks its fields first.
    ''' </summary>
    Sub DataReceived(ByVal QueueData As syslogQueueData)

        Dim time As Date
        Dim source As String = ""

        Dim data As String = ""

        Try
            time = QueueData.datetime
            source = QueueData.SourceAddresse
            data = QueueData.data
            Dim EventQueueData As DbQueueData = QueueData.EventQueueData
            Dim EvtProtocol As EventProtocol = QueueData.EvtProtocol

            Dim SourceAry() As String = Split(source, ":")
            ' Only the part before the first colon is kept as the host key.
            source = SourceAry(0)
            If checkGrantedHost(source) Then
                'host already grantet

                ' used for filestructure, from packetfilter ...
                Dim logid As Long = 0

                ' right the event 
                Try
                    If (EvtProtocol = EventProtocol.SYSLOG) Then
                        ' Line breaks are stripped so that the stored syslog message is a single
                        ' line.
                        data = data.Replace(vbCr, "")
                        data = data.Replace(vbLf, "")

                        If DebugSyslogEvents Then
                        End If

                        mHostObject(source).puteventdata(logid, time, source, data, EventQueueData, EvtProtocol)

                    ElseIf (EvtProtocol = EventProtocol.WINDOWSEVENTLOG) Then
                        ' Windows event log items again carry the fixed text "WindowsEventLog" as
                        ' their data.
                        mHostObject(source).puteventdata(logid, time, source, "WindowsEventLog", EventQueueData, EvtProtocol)
                    End If

                Catch ex As Exception
                End Try
            Else
                'new host
                If ServerConfiguration.DeviceAutoDiscovery Then
                    Try
                        ' A previously rejected host that shows up again while auto-discovery is
                        ' on is promoted and removed from the not-granted list.
                        If checkNotGrantedHost(source) Then
                            Dim tmpGrantedDevice As New GrantedDeviceClass
                            If ServerConfiguration.DeviceNameLookup Then
                                Dim dnsName As String = getDNSName(source)
                                If (Not String.IsNullOrEmpty(dnsName)) Then
                                    tmpGrantedDevice.Hostname = dnsName
                                Else
                                    tmpGrantedDevice.Hostname = source
                                End If
                            Else
                                tmpGrantedDevice.Hostname = source
                            End If


                            tmpGrantedDevice.deviceID = getGuid.ToString
                            tmpGrantedDevice.IPAddress = source
                            GrantedHosts.Add(tmpGrantedDevice)
                            notGrantedHosts.DeleteSource(source)
                            AddNewDeviceToServer(source, tmpGrantedDevice.Hostname)
                        Else
                            ' A host with no earlier record is granted under its IP and registered
                            ' with an empty name.
                            Dim tmpGrantedDevice As New GrantedDeviceClass
                            tmpGrantedDevice.deviceID = getGuid.ToString
                            tmpGrantedDevice.Hostname = source
                            tmpGrantedDevice.IPAddress = source

                            GrantedHosts.Add(tmpGrantedDevice)
                            AddNewDeviceToServer(source, "")

                            ' Only MSSQL and MySQL back ends get a database device row here.
                            If ServerConfiguration.DSN_DatabaseType = DatabaseType.MSSQL_SERVER Or ServerConfiguration.DSN_DatabaseType = DatabaseType.MYSQL_SERVER Then
                                If ServerDBlog.CreateDevice(tmpGrantedDevice.deviceID, source, tmpGrantedDevice.Hostname, 0, -1, 0, "") Then

                                Else
                                End If
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                Else
                    If checkNotGrantedHost(source) Then
                        ' This increments the event count of a known not-granted host in memory
                        ' only.
                        notGrantedHosts(notGrantedHosts.Find(source)).syslogCount = notGrantedHosts(notGrantedHosts.Find(source)).syslogCount + 1
                    Else
                        Dim t As New notGrantedDeviceClass
                        t.HostName = source
                        t.syslogCount = 1
                        notGrantedHosts.Add(t)
                        ' The not-granted list is written to notgranted.xml under AppPath only
                        ' when a host is first added.
                        SaveNotGrantedHosts(AppPath & "\notgranted.xml", notGrantedHosts)
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
End Module
