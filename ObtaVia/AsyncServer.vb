Imports System.Net
Imports System.Net.Sockets



''' <summary>
''' Receives syslog datagrams on UDP port 514 through one shared buffer and raises Datareceived with
''' the time, sender address and ASCII text of each one.
''' </summary>
Public Class AsyncServer
    Public Class ConnectionInfo
        Friend Socket As Socket
        Friend Buffer() As Byte
    End Class
    Private _ServerSocket As Socket
    Private _Port As Integer
    Private SocketThread As Threading.Thread
    ''' <summary>
    ''' Sets the size of the receive request; the buffer itself is one byte longer, as ReDim gives
    ''' an upper bound.
    ''' </summary>
    Private _BufferSize As Integer = 2048
    Private _Buffer() As Byte
    Private _SyslogCounter As Long
    Public Event Datareceived(ByVal inDatetime As DateTime, ByVal IPaddress As String, ByVal Data As String)
    Public Event AsyncServerError(ByVal SubRoutine As String, ByVal Message As String)
    Private _RemoteEndpoint As IPEndPoint

    Private mTotalSyslogCounts As Long
    Private mOldTotalSyslogCounts As Long
    Private mTotalByteCounts As Long
    Private mOldTotalByteCounts As Long


    ''' <summary>
    ''' The Total values only grow inside this class, in AcceptCallBack, while the Old values are
    ''' just stored and returned here.
    ''' </summary>
    Property TotalSyslogCounts As Long
        Get
            Try
                Return mTotalSyslogCounts
            Catch ex As Exception
            End Try
        End Get
        Set(value As Long)
            Try
                mTotalSyslogCounts = value
            Catch ex As Exception
            End Try
        End Set
    End Property
    Property OldTotalSyslogCounts As Long
        Get
            Try
                Return mOldTotalSyslogCounts
            Catch ex As Exception
            End Try
        End Get
        Set(value As Long)
            Try
                mOldTotalSyslogCounts = value
            Catch ex As Exception
            End Try
        End Set
    End Property
    Property TotalByteCounts As Long
        Get
            Try
                Return mTotalByteCounts
            Catch ex As Exception
            End Try
        End Get
        Set(value As Long)
            Try
                mTotalByteCounts = value
            Catch ex As Exception
            End Try
        End Set
    End Property
    Property OldTotalByteCounts As Long
        Get
            Try
                Return mOldTotalByteCounts
            Catch ex As Exception
            End Try
        End Get
        Set(value As Long)
            Try
                mOldTotalByteCounts = value
            Catch ex As Exception
            End Try
        End Set
    End Property

    Public Sub Start()
        Try
            SetupServerSocket()
        Catch ex As Exception
            RaiseEvent AsyncServerError("AsyncServer Start", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Start calls this once; every later receive is posted by AcceptCallBack, so there is only
    ''' ever one receive pending.
    ''' </summary>
    Private Sub SetupServerSocket()
        Try

            ' Establish the local endpoint for the socket.

            Dim localEndPoint As New IPEndPoint(IPAddress.Any, 514)
            ' EndReceiveFrom overwrites this endpoint with the sender of each datagram, and
            ' Datareceived takes the address from it.
            _RemoteEndpoint = New System.Net.IPEndPoint(IPAddress.Any, 0)
            ' Create a UDP socket.
            _ServerSocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

            ' Bind the socket to the local endpoint.
            _ServerSocket.Bind(localEndPoint)
            ' ReDim _Buffer(2048) allocates 2049 bytes (indices 0 to 2048), but each receive asks
            ' for at most 2048, so the last byte is never written by a receive.
            ReDim _Buffer(_BufferSize)
            'Start the receiving process.
            _ServerSocket.BeginReceiveFrom(_Buffer, 0, _BufferSize, SocketFlags.None, _RemoteEndpoint, New AsyncCallback(AddressOf AcceptCallBack), _ServerSocket)
        Catch ex As Exception
            RaiseEvent AsyncServerError("AsyncServer SetupServerSocket", ex.Message)
        End Try

    End Sub
    Private Sub AcceptCallBack(ByVal Result As IAsyncResult)
        Try
            Dim availableWorkerThreads As Integer
            Dim availableCompletionPortThreads As Integer
            ' The thread pool check only reports exhaustion, and the datagram is still processed
            ' afterwards.
            Threading.ThreadPool.GetAvailableThreads(availableWorkerThreads, availableCompletionPortThreads)

            If availableWorkerThreads = 0 Then
                RaiseEvent AsyncServerError("AcceptCallback", "No more space in threadpool")
            End If
            ' This completes the pending receive, returns the byte count and stores the sender in
            ' _RemoteEndpoint.
            Dim bytesRead As Integer = _ServerSocket.EndReceiveFrom(Result, _RemoteEndpoint)
            If bytesRead > 1024 Then
            End If
            Dim Data As String

            ' Read data from the client socket.
            Data = System.Text.Encoding.ASCII.GetString(_Buffer, 0, bytesRead)
            ' The counters are updated without locking, which relies on only one callback running
            ' at a time.
            TotalSyslogCounts += 1
            TotalByteCounts += bytesRead
            ' Handlers run on the callback thread before the next receive is posted, so a slow
            ' handler delays every later datagram.
            RaiseEvent Datareceived(Date.Now, _RemoteEndpoint.Address.ToString, Data)
            ' The buffer is cleared before the next receive, so no bytes of an earlier message
            ' remain in it.
            Array.Clear(_Buffer, 0, _Buffer.Length)

            _ServerSocket.BeginReceiveFrom(_Buffer, 0, _BufferSize, SocketFlags.None, _RemoteEndpoint, New AsyncCallback(AddressOf AcceptCallBack), _ServerSocket)

        Catch ex As Exception
            ' After an error, the whole buffer is reported as text, and a new receive is posted so
            ' that listening continues; this repost asks for at most 1024 bytes rather than
            ' _BufferSize.
            RaiseEvent AsyncServerError("AsyncServer AcceptCallBack", ex.Message)
            Dim Data As String = System.Text.Encoding.ASCII.GetString(_Buffer)
            RaiseEvent AsyncServerError("AsyncServer AcceptCallBack Data", Data)
            _ServerSocket.BeginReceiveFrom(_Buffer, 0, 1024, SocketFlags.None, _RemoteEndpoint, New AsyncCallback(AddressOf AcceptCallBack), _ServerSocket)
        End Try


    End Sub
    Private Sub ReceiveCallBack(ByVal Result As IAsyncResult)
        ' The state object must be a ConnectionInfo whose Socket and Buffer are set before the
        ' receive is posted.
        Dim ci As ConnectionInfo = Result.AsyncState
        Try
            Dim bytesRead As Integer = ci.Socket.EndReceive(Result)
            ' A read of zero bytes means the peer has closed, so the socket is closed instead of
            ' posting another receive.
            If bytesRead > 0 Then
                Dim Data As String = System.Text.Encoding.ASCII.GetString(ci.Buffer)
                ci.Socket.BeginReceive(ci.Buffer, 0, _BufferSize, SocketFlags.None, New AsyncCallback(AddressOf ReceiveCallBack), ci)
            Else
                CloseConnection(ci)
            End If
        Catch ex As Exception
            RaiseEvent AsyncServerError("AsyncServer ReceiveCallBack", ex.Message)
        End Try

    End Sub
    Private Sub CloseConnection(ByVal ci As ConnectionInfo)
        ci.Socket.Close()
    End Sub

End Class
