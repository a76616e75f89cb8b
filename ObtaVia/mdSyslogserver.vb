Imports System.Threading
Imports PelbeVel

''' <summary>
''' Listens for syslog datagrams on UDP port 514 on its own thread and turns each one into a
''' DataRecieved event carrying receive time, sender address and text. Call SyslogServerStart before
''' any data can arrive and SyslogServerStop to end the thread.
''' </summary>
Public Class SyslogServerClass
    ' Provides Events when data is recieved . The .Net API does not provide any events raised when data is recieved on a socket

    Public Event DataRecieved(ByVal time As DateTime, ByVal source As String, ByVal data As String)
    Public Event WrongDataRecieved(ByVal source As String, ByVal data As String)
    Public Event SyslogserverStopped()
    Public Event SyslogServerStarted()
    ''' <summary>
    ''' Only the receive loop increments these counters. The Old fields are never changed inside
    ''' this class; they are only exposed through their properties for callers to set and read.
    ''' </summary>
    Dim mTotalSyslogCounts As Long ' Keep Track of the total number of Syslogs recieved in the time that this monitor has been active
    Dim mOldTotalSyslogCounts As Long ' Keep Track of the total number of Syslogs recieved in the time that this monitor has been active
    Dim mTotalByteCounts As Long ' Keep Track of the totoal bytes recieved in the time that this monitor has been active
    Dim mOldTotalByteCounts As Long ' Keep Track of the totoal bytes recieved in the time that this monitor has been active
    ''' <summary>
    ''' Nothing in this class increments this counter; it changes only through OverSizeSyslogCounts.
    ''' </summary>
    Dim mOverSizeSyslogCounts As Long

    Dim SyslogQueue As New Queue

    Public newUDPServer As Net.Sockets.Socket
    Dim UDPServer As Net.Sockets.UdpClient
    Dim tServer As Thread
    Dim tNewlog As Thread
    Dim FS As SyslogFilesClass

    'Public properties for keeping track of Traffic in and out
    Public Property TotalSyslogCounts() As Long
        Get
            Try

                Return mTotalSyslogCounts
            Catch ex As Exception

            End Try
        End Get
        Set(ByVal value As Long)
            Try
                mTotalSyslogCounts = value
            Catch ex As Exception

            End Try
        End Set
    End Property
    Public Property OldTotalSyslogCounts() As Long
        Get
            Try
                Return mOldTotalSyslogCounts
            Catch ex As Exception

            End Try
        End Get
        Set(ByVal value As Long)
            Try
                mOldTotalSyslogCounts = value
            Catch ex As Exception

            End Try
        End Set
    End Property
    Public Property TotalByteCounts() As Long
        Get
            Try
                Return mTotalByteCounts
            Catch ex As Exception

            End Try
        End Get
        Set(ByVal value As Long)
            Try
                mTotalByteCounts = value
            Catch ex As Exception

            End Try
        End Set

    End Property
    Public Property OldTotalByteCounts() As Long
        Get
            Try
                Return mOldTotalByteCounts
            Catch ex As Exception

            End Try
        End Get
        Set(ByVal value As Long)
            Try
                mOldTotalByteCounts = value
            Catch ex As Exception

            End Try
        End Set
    End Property
    Public Property OverSizeSyslogCounts() As Long
        Get
            Try
                Return mOverSizeSyslogCounts
            Catch ex As Exception

            End Try
        End Get
        Set(ByVal value As Long)
            Try
                mOverSizeSyslogCounts = value
            Catch ex As Exception

            End Try
        End Set
    End Property
    Public Property getBufferStats() As Long
        Get

        End Get
        Set(ByVal value As Long)
        End Set
    End Property

    ''' <summary>
    ''' The UdpClient is created before the thread starts because SyslogServer uses UDPServer
    ''' straight away. If port 514 is already bound, the constructor throws, the failure is logged
    ''' and rethrown, and no thread is started.
    ''' </summary>
    Public Sub SyslogServerStart()
        ' Initiates new UDP Server , sets callback handles for any wrong data recieveds , and starts the UDP Listener
        Try
            UDPServer = New Net.Sockets.UdpClient(514)

            DebugEventlog.WriteEntry("SyslogServer Startet", EventLogEntryType.Information)
            AddHandler WrongDataRecieved, AddressOf WrongSysEventHandler
            ' Start Independant UDP Server Thread 
            tServer = New Thread(AddressOf SyslogServer)
            tServer.Start()

        Catch ex As Exception
            DebugEventlog.WriteEntry("SyslogServer failed to start : " & ex.Message, EventLogEntryType.Error)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Closing the client first makes the blocking Receive in SyslogServer throw, and the loop's
    ''' outer Catch swallows that so the thread ends. Abort and Join then wait for the thread before
    ''' returning. Each step is skipped when its object was never created.
    ''' </summary>
    Public Sub SyslogServerStop()
        'For Stoping the UDP Server thread
        If UDPServer IsNot Nothing Then
            UDPServer.Close()
        End If
        If tServer IsNot Nothing Then
            tServer.Abort()
            tServer.Join()
        End If
    End Sub
    ''' <summary>
    ''' Runs on tServer until the socket is closed or an exception escapes the loop; any such
    ''' exception ends the loop silently because the outer Catch is empty.
    ''' </summary>
    Public Sub SyslogServer()
        Try

            Dim asci = System.Text.Encoding.ASCII
            Dim utf8 = System.Text.Encoding.ASCII

            ' Loop contiuously to recieve Syslog packets
            While True


                Dim eRemoteEndPoint As Net.IPEndPoint
                ' Receive overwrites this endpoint with the sender's address and port, and the
                ' source text is taken from it.
                eRemoteEndPoint = New Net.IPEndPoint(Net.IPAddress.Any, 514)
                ' Receive replaces this preallocated buffer with a new array exactly as long as
                ' the datagram.
                Dim aryReceive(1024) As Byte


                ' Recieve and read bytes from socket
                aryReceive = UDPServer.Receive(eRemoteEndPoint)

                ' Counts are taken before the empty check, so a zero-length datagram still adds
                ' one to the syslog count and nothing to the byte count; a 120-byte datagram adds
                ' 1 and 120.
                mTotalSyslogCounts = mTotalSyslogCounts + 1
                mTotalByteCounts = mTotalByteCounts + aryReceive.Length

                If aryReceive.Length = 0 Then
                    Continue While
                End If


                Dim sReceiveStr As String
                ' Convert to string
                sReceiveStr = System.Text.Encoding.ASCII.GetString(aryReceive)
                ' ASCII GetString yields one character per byte, so a non-empty array gives a
                ' non-empty string; if the string were empty, Return would leave the loop and stop
                ' receiving.
                If sReceiveStr.Length = 0 Then
                    Return
                End If

                ' The time comes from the local clock when the datagram is processed, not from any
                ' header inside the message.
                Dim timeold = DateTime.Now
                Dim time As DateTime = timeold

                Dim pTextReceived = sReceiveStr


                ' Every time data is recieved fire the DataRecieved Event.
                If pTextReceived.EndsWith(ChrW(2)) Then
                End If


                Dim pTextsource = eRemoteEndPoint.Address.ToString


                ' Exceptions from DataRecieved handlers are discarded so a failing subscriber does
                ' not end the receive loop. Handlers run on the receiving thread, so a slow
                ' handler delays the next Receive.
                Try

                    RaiseEvent DataRecieved(time, pTextsource.ToString, pTextReceived.ToString)


                Catch ex As Exception
                    ex = Nothing
                End Try

            End While

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Attached by SyslogServerStart to WrongDataRecieved; the code here never raises that event.
    ''' </summary>
    Sub WrongSysEventHandler(ByVal source As String, ByVal data As String)
        ' raised if the received data is not Syslog format

    End Sub

End Class


''' <summary>
''' Accepts TCP clients on a background thread, keeps each one as a TCPSyslogClass in mcolClients
''' keyed by its ID, and forwards every received line as a RemoteCommand event.
''' </summary>
Public Class TCPSyslog
    Private ASCII As System.Text.Encoding = System.Text.Encoding.ASCII
    ''' <summary>
    ''' Guarded by its SyncRoot because the listener thread adds clients while the clients' read
    ''' callbacks remove them.
    ''' </summary>
    Private mcolClients As Hashtable = New Hashtable
    Dim BuildXML As New BuildRemoteXML
    Public Event RemoteCommand(ByVal sender As TCPSyslogClass, ByVal Command As String)
    Public Event RemoteConnected()
    Dim tRemote As Thread
    Dim mPort As Integer
    ''' <summary>
    ''' The thread is marked background so it does not keep the process alive once the foreground
    ''' threads exit.
    ''' </summary>
    Public Sub initRemote(ByVal port As Integer)
        mPort = port
        tRemote = New Thread(AddressOf StartRemote)
        tRemote.IsBackground = True
        tRemote.Start()
    End Sub
    Public ReadOnly Property getRemoteClientCount() As Integer
        Get
            Return mcolClients.Count
        End Get
    End Property

    ''' <summary>
    ''' Binds to the address returned by getLocalIPAddress rather than to all interfaces.
    ''' AcceptTcpClient blocks, and any exception, including a failed bind, is logged and ends the
    ''' listener for good.
    ''' </summary>
    Public Sub StartRemote()
        Try
            Dim ipaddress = getLocalIPAddress()
            Dim listener As New Net.Sockets.TcpListener(ipaddress, mPort)
            listener.Start()
            DebugEventlog.WriteEntry("Startet TCPSyslog at port " & mPort, EventLogEntryType.SuccessAudit)
            While (True)
                Dim Client As Net.Sockets.TcpClient = listener.AcceptTcpClient


                ' The constructor already starts reading, and the handlers are attached just after
                ' it. Each ID is a new GUID, so Add does not meet a duplicate key.
                Dim TCPSyslogClient As New TCPSyslogClass(Client)
                AddHandler TCPSyslogClient.Connected, AddressOf OnConnected
                AddHandler TCPSyslogClient.Disconnected, AddressOf OnDisconnected
                AddHandler TCPSyslogClient.Linereceived, AddressOf OnLineReceived
                SyncLock mcolClients.SyncRoot
                    mcolClients.Add(TCPSyslogClient.ID, TCPSyslogClient)
                End SyncLock
            End While
        Catch ex As Exception

            DebugEventlog.WriteEntry("TCP Syslog Lisetener Failed : " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub
    Private Sub OnConnected(ByVal sender As TCPSyslogClass)

        DebugEventlog.WriteEntry("TCP Syslog Connection Accepted " & sender.ID, EventLogEntryType.SuccessAudit)

    End Sub
    ''' <summary>
    ''' Called on the client's read callback thread when the connection ends or a read fails;
    ''' Hashtable.Remove does nothing for an ID that is not present.
    ''' </summary>
    Private Sub OnDisconnected(ByVal sender As TCPSyslogClass)

        SyncLock mcolClients.SyncRoot
            mcolClients.Remove(sender.ID)
        End SyncLock
        DebugEventlog.WriteEntry("TCPSyslog Client Disconnected " & sender.ID, EventLogEntryType.FailureAudit)
    End Sub
    ''' <summary>
    ''' Raised on the client's read callback thread, once per newline-terminated line.
    ''' </summary>
    Private Sub OnLineReceived(ByVal sender As TCPSyslogClass, ByVal Data As String)
        RaiseEvent RemoteCommand(sender, Data)

    End Sub
    ''' <summary>
    ''' Only sets the flag; no code here reads it.
    ''' </summary>
    Public Sub EnableRealTimeData(ByVal sender As TCPSyslogClass, ByVal State As Boolean)
        sender.RealTimeData = State
    End Sub
End Class

''' <summary>
''' Wraps one accepted TcpClient. It reads the stream with chained asynchronous reads into one
''' buffer and splits the bytes into lines on newline.
''' </summary>
Public Class TCPSyslogClass
    Public Event Connected(ByVal sender As TCPSyslogClass)
    Public Event Disconnected(ByVal sender As TCPSyslogClass)
    Public Event Linereceived(ByVal sender As TCPSyslogClass, ByVal data As String)
    Private newTcpClient As Net.Sockets.TcpClient
    ''' <summary>
    ''' New Byte(1024) gives 1025 bytes, and each read asks for at most 1024, so index 1024 is never
    ''' filled.
    ''' </summary>
    Private mardata() As Byte = New Byte(1024) {}
    ''' <summary>
    ''' Holds the partial line carried between reads until a newline arrives.
    ''' </summary>
    Private mobjText As New System.Text.StringBuilder
    Private mgID As Guid = System.Guid.NewGuid
    Public RemoteIP As String
    Public ReadOnly Property ID() As String
        Get
            Return mgID.ToString
        End Get
    End Property
    Private mRealTimeData As Boolean
    Public Property RealTimeData() As Boolean
        Get
            Return mRealTimeData
        End Get
        Set(ByVal Value As Boolean)
            mRealTimeData = Value
        End Set
    End Property
    Public Sub New(ByVal client As Net.Sockets.TcpClient)
        newTcpClient = client
        RealTimeData = False
        RemoteIP = CType(client.Client.RemoteEndPoint, Net.IPEndPoint).Address.ToString
        ' Reading begins here, so a callback may fire on a pool thread before the creator has
        ' attached its handlers.
        newTcpClient.GetStream.BeginRead(mardata, 0, 1024, AddressOf DoStreamReceive, Nothing)
    End Sub
    ''' <summary>
    ''' Each callback finishes the current read, processes its bytes and only then starts the next
    ''' read. This keeps a single read outstanding, so mardata is never written by two reads at
    ''' once.
    ''' </summary>
    Private Sub DoStreamReceive(ByVal ar As IAsyncResult)
        'Called when streamreadend
        Try

            Dim intcount As Integer
            SyncLock (newTcpClient.GetStream)
                intcount = newTcpClient.GetStream.EndRead(ar)
            End SyncLock
            'ending and starting new read must be atomic. Don't.. and you will
            'loose or receive corrupt bytes

            If intcount < 1 Then
                'Called when the client closes the connection. (EndRead returns 0)

                RaiseEvent Disconnected(Me)
                ' Disconnected is raised before closing so handlers still receive the sender with
                ' its ID.
                newTcpClient.Close()
                Exit Sub
            End If
            BuildString(mardata, 0, intcount)
            SyncLock (newTcpClient.GetStream)
                newTcpClient.GetStream.BeginRead(mardata, 0, 1024, AddressOf DoStreamReceive, Nothing) 'ready for the next bytes
            End SyncLock

        Catch ex As Exception
            RaiseEvent Disconnected(Me)
            newTcpClient.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Each byte becomes one character by its code (0 to 255), so multi-byte UTF-8 text is not
    ''' decoded. Byte 10 ends a line and is dropped, while a carriage return (13) stays in the text.
    ''' For example, reads of "ab\ncd" and then "e\n" raise "ab" and then "cde".
    ''' </summary>
    Private Sub BuildString(ByVal Bytes() As Byte, ByVal offset As Integer, ByVal count As Integer)
        Dim i As Integer
        For i = offset To offset + count - 1
            If Bytes(i) = 10 Then
                RaiseEvent Linereceived(Me, mobjText.ToString)
                mobjText = New System.Text.StringBuilder
            Else
                mobjText.Append(ChrW(Bytes(i)))
            End If
        Next
    End Sub
    ''' <summary>
    ''' The lock uses the same stream object as the read callback. A new StreamWriter, with its
    ''' default UTF-8 encoding, is created on each call and flushed so the data goes out at once.
    ''' </summary>
    Public Sub Send(ByVal Data As String)
        ' To send String to the Client
        SyncLock (newTcpClient.GetStream)
            Dim WriterStream As New IO.StreamWriter(newTcpClient.GetStream)
            WriterStream.Write(Data)
            WriterStream.Flush()
        End SyncLock
    End Sub
End Class

Friend Module vmInfrastructure
    ''' <summary>
    ''' Loads every stored infrastructure configuration and registers one connection for each ID not
    ''' already present, so a repeat call adds only new ones. Disabled configurations are registered
    ''' without connecting, and any exception is written to the event log.
    ''' </summary>
    Public Sub InitVirtualInfrastructure()
        Dim lResult As VMActionResult

        Try

            ' We get list of Servers to monitor from DeviceList table using ESXServer as type
            Dim lvmInfrastructureConfigurations As List(Of vmInfrastructureConfiguration) = ServerDBlog.vmgetAllInfrastructureConfigurations
            If Not IsNothing(lvmInfrastructureConfigurations) Then
                For Each pvmInfrastructureConfiguration In lvmInfrastructureConfigurations
                    'First locate if there are any dublicates in VMInfrastructureConnection
                    If Not VirtualInfrastructureConnections.checkIfInfrastructureIDExist(pvmInfrastructureConfiguration.vmInfrastructureID) Then
                        'Not already there, create it and connect only if enabled
                        Dim lvmInfrastructureConnection As New vmInfrastructureConnection
                        lvmInfrastructureConnection.Infrastructure = pvmInfrastructureConfiguration
                        If pvmInfrastructureConfiguration.Enabled = True Then
                            ' The result's status text is passed to SendErrorMessage whether or
                            ' not the connection succeeded; a missing result gets its own message.
                            lResult = lvmInfrastructureConnection.InitialiseConnection
                            If Not IsNothing(lResult) Then
                                ServerDBlog.SendErrorMessage("InitVirtualInfrastructue", lResult.StatusText)
                            Else
                                ServerDBlog.SendErrorMessage("InitVirtualInfrastructue", "No result returned from InitialiseConnection")
                            End If
                        End If
                        ' Added even when disabled or when connecting failed, so the ID check
                        ' above skips this configuration next time.
                        VirtualInfrastructureConnections.AddConnection(lvmInfrastructureConnection)
                    End If
                Next
            End If

        Catch ex As Exception
            DebugEventlog.WriteEntry("InitVirtualInfrastructure failed : " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub
    ''' <summary>
    ''' These lookup wrappers pass DeviceID to ServerDBlog and return Nothing if the call throws.
    ''' </summary>
    Public Function vmCheckIfExistVirtualInfrastructureDeviceByDeviceID(ByVal DeviceID As String) As VMActionResult
        Try
            Return ServerDBlog.vmcheckIfExistInfrastructureDeviceByDeviceID(DeviceID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function vmGetVirttualInfrastructureDeviceByDeviceID(ByVal DeviceID As String) As vmInfrastructureDevice
        Try
            Return ServerDBlog.vmgetInfrastructureDeviceByDeviceID(DeviceID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function vmCheckIfExistVirtualInfrastructureHostByDeviceID(ByVal DeviceID As String) As Boolean
        Try
            Return ServerDBlog.vmcheckIfExistInfrastructureHostByDeviceID(DeviceID)
        Catch ex As Exception
            ' In a Boolean function, Return Nothing yields False, so an exception reads the same
            ' as a host that does not exist.
            Return Nothing
        End Try
    End Function

    Public Function vmGetVirtualInfrastructureHostByDeviceID(ByVal DeviceID As String) As vmInfrastructureHost
        Try
            Return ServerDBlog.vmgetInfrastructureHostByDeviceID(DeviceID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Module
