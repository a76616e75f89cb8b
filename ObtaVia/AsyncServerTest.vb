' Listens for UDP datagrams on port 514, the standard syslog port. Each datagram reaches
' subscribers as text through the Datareceived event, with the sender's address and the local
' receive time. Start binds the socket and posts the first asynchronous receive. From then on,
' AcceptCallBack runs on a thread-pool thread: it decodes the datagram, updates the running totals
' and posts the next receive. The receive buffer and the remote endpoint field are shared between
' those calls. Failures are reported through AsyncServerError rather than thrown to the caller.
Imports System.Net
Imports System.Net.Sockets

Public Class AsyncServerTest
    ''' <summary>
    ''' Raised synchronously inside the receive callback before the next receive is posted, so a
    ''' slow handler delays reading of further datagrams.
    ''' </summary>
    Public Event Datareceived(ByVal inDatetime As DateTime, ByVal IPaddress As String, ByVal Data As String)
    ''' <summary>
    ''' SubRoutine carries a fixed label naming the method that failed, and Message is the exception
    ''' text.
    ''' </summary>
    Public Event AsyncServerError(ByVal SubRoutine As String, ByVal Message As String)
    Private _ServerSocket As Socket
    Private _Port As Integer
    Private SocketThread As System.Threading.Thread
    Private _Buffer() As Byte
    Private _SyslogCounter As Long
    Private _RemoteEndpoint As IPEndPoint
    ''' <summary>
    ''' The running totals are advanced only in AcceptCallBack. The Old fields change only through
    ''' their property setters, so whatever they hold is written by the caller.
    ''' </summary>
    Private mTotalSyslogCounts As Long
    Private mOldTotalSyslogCounts As Long
    Private mTotalByteCounts As Long
    Private mOldTotalByteCounts As Long
    ''' <summary>
    ''' State object for the stream-style path in ReceiveCallBack, holding the socket to read from
    ''' and the buffer that read fills.
    ''' </summary>
    Public Class ConnectionInfo
        Friend Socket As Socket
        Friend Buffer() As Byte
    End Class

    Public Property TotalSyslogCounts As Long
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
    Public Property OldTotalSyslogCounts As Long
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
    Public Property TotalByteCounts As Long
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
    Public Property OldTotalByteCounts As Long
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

    ''' <summary>
    ''' Call once before any data is expected. If binding fails, for example because the port is
    ''' already in use, the error goes to AsyncServerError and no receive is posted.
    ''' </summary>
    Public Sub Start()
        Try

            SetupServerSocket()
        Catch ex As Exception
            RaiseEvent AsyncServerError("AsyncServer Start", ex.Message)
        End Try
    End Sub

    Private Sub SetupServerSocket()
        Try
            Dim endpoint As New IPEndPoint(IPAddress.Any, 514)
            ' Placeholder sender, which EndReceiveFrom overwrites with the address and port of
            ' each datagram's sender.
            _RemoteEndpoint = New IPEndPoint(IPAddress.Any, 0)
            _ServerSocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            _ServerSocket.Bind(endpoint)
            ' New Byte(1024) makes 1025 elements, while every receive asks for at most 1024 bytes.
            _Buffer = New Byte(1024) {}
            _ServerSocket.BeginReceiveFrom(_Buffer, 0, 1024, SocketFlags.None, _RemoteEndpoint, New AsyncCallback(AddressOf AcceptCallBack), _ServerSocket)
        Catch ex As Exception
            RaiseEvent AsyncServerError("AsyncServer SetupServerSocket", ex.Message)
        End Try
    End Sub

    Private Sub AcceptCallBack(Result As IAsyncResult)
        Try
            Dim availableThreads, availableIOThreads As Integer
            ' The check only reports an exhausted pool; the datagram is still processed below.
            System.Threading.ThreadPool.GetAvailableThreads(availableThreads, availableIOThreads)
            If availableThreads = 0 Then
                RaiseEvent AsyncServerError("AcceptCallback", "No more space in threadpool")
            End If
            Dim sender As EndPoint = _RemoteEndpoint
            ' _RemoteEndpoint is passed by reference and comes back holding this datagram's
            ' sender, which the event below reads.
            Dim read As Integer = _ServerSocket.EndReceiveFrom(Result, _RemoteEndpoint)

            ' Only the bytes read are decoded. ASCII turns bytes above 127 into "?".
            Dim streamdata As String = System.Text.Encoding.ASCII.GetString(_Buffer, 0, read)

            RaiseEvent Datareceived(DateTime.Now, _RemoteEndpoint.Address.ToString(), streamdata)

            ' Clearing comes before the next receive, so no bytes of an earlier message remain
            ' in the buffer.
            System.Array.Clear(_Buffer, 0, _Buffer.Length)
            ' Counts are updated only after the handlers return. Example: datagrams of 100 and 60
            ' bytes raise the message total by 2 and the byte total by 160.
            mTotalSyslogCounts = mTotalSyslogCounts + 1
            mTotalByteCounts = mTotalByteCounts + read
            _ServerSocket.BeginReceiveFrom(_Buffer, 0, 1024, SocketFlags.None, _RemoteEndpoint, New AsyncCallback(AddressOf AcceptCallBack), _ServerSocket)

        Catch ex As Exception
            RaiseEvent AsyncServerError("AsyncServer AcceptCallBack", ex.Message)
            ' Re-posting the receive here keeps the listener running after a datagram or a handler
            ' throws.
            _ServerSocket.BeginReceiveFrom(_Buffer, 0, 1024, SocketFlags.None, _RemoteEndpoint, New AsyncCallback(AddressOf AcceptCallBack), _ServerSocket)
        End Try
    End Sub



    ''' <summary>
    ''' Reads through a ConnectionInfo state object. A read of zero bytes means the peer has closed,
    ''' so the socket is closed instead of reading again.
    ''' </summary>
    Private Sub ReceiveCallBack(Result As IAsyncResult)
        Dim ci As ConnectionInfo = DirectCast(Result.AsyncState, ConnectionInfo)
        Try
            Dim read As Integer = ci.Socket.EndReceive(Result)
            If read > 0 Then
                ' Decodes the whole buffer, not just the number of bytes read.
                Dim Streamdata = System.Text.Encoding.ASCII.GetString(ci.Buffer)

                ci.Socket.BeginReceive(ci.Buffer, 0, 1024, SocketFlags.None, New AsyncCallback(AddressOf ReceiveCallBack), ci)
            Else
                CloseConnection(ci)
            End If
        Catch ex As Exception
            RaiseEvent AsyncServerError("AsyncServer ReceiveCallBack", ex.Message)
        End Try
    End Sub
    Private Sub CloseConnection(ci As ConnectionInfo)
        ci.Socket.Close()
    End Sub

End Class
