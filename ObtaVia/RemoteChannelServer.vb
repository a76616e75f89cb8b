Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp


Module RemoteChannelServer


    Public Sub StartRemoteChannel()
        Try
            ' Registers a TCP channel on RemoteMgtPort; passing False turns off channel security
            ' for this registration.
            ChannelServices.RegisterChannel(New TcpChannel(RemoteMgtPort), False)
            ' In Singleton mode one CustomerManager instance serves every call arriving at the
            ' "ObtaVia.soap" URI.
            RemotingConfiguration.RegisterWellKnownServiceType(GetType(CustomerManager), "ObtaVia.soap", WellKnownObjectMode.Singleton)
            ' With RemoteOnly, remote callers receive generic error text while local callers see
            ' full exception details.
            RemotingConfiguration.CustomErrorsMode = CustomErrorsModes.RemoteOnly

            ServerDBLog_ErrorHandler("Startet RemoteChannel in  Port : " & RemoteMgtPort, "Success")
        Catch ex As Exception
            ServerDBLog_ErrorHandler("Error in StartRemoteChannel " & ex.Message, "Error")
            DebugEventlog.WriteEntry("Error in StartRemoteChannel " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

End Module


''' <summary>
''' Wraps one TCP connection: each read re-arms the next async read, and bytes build lines that are
''' raised at each carriage return.
''' </summary>
Public Class RemoteClient
    Private newTcpClient As Net.Sockets.TcpClient
    ''' <summary>
    ''' Declared with upper bound 1024 (1025 bytes), but each read fills at most 1024.
    ''' </summary>
    Private mardata(1024) As Byte
    Private mobjText As New Text.StringBuilder
    Private mgID As Guid = Guid.NewGuid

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
        Set(ByVal value As Boolean)
            mRealTimeData = value
        End Set
    End Property

    Public Sub New(ByVal client As Net.Sockets.TcpClient)

        newTcpClient = client
        RealTimeData = False
        ' The greeting is sent before reading starts.
        Send("RPY")

        newTcpClient.GetStream.BeginRead(mardata, 0, 1024, AddressOf DoStreamReceive, Nothing)
    End Sub

    Private Sub DoStreamReceive(ByVal ar As IAsyncResult)
        Try
            Dim iCount As Integer
            SyncLock newTcpClient.GetStream
                iCount = newTcpClient.GetStream.EndRead(ar)
            End SyncLock
            ' A read of zero bytes means the peer closed the connection.
            If iCount < 1 Then
                RaiseEvent Disconnected(Me)
                Exit Sub
            End If
            BuildString(mardata, 0, iCount)
            SyncLock newTcpClient.GetStream
                newTcpClient.GetStream.BeginRead(mardata, 0, 1024, AddressOf DoStreamReceive, Nothing)
            End SyncLock

        Catch ex As Exception
            RaiseEvent Disconnected(Me)
        End Try
    End Sub

    Private Sub BuildString(ByVal Bytes() As Byte, ByVal offset As Integer, ByVal count As Integer)
        Dim i As Integer
        For i = offset To offset + count - 1
            ' Each byte maps to one character, and only byte 13 ends a line; with "AB" CR LF "C"
            ' the event gets "AB" and the buffer keeps LF then "C".
            If Bytes(i) = 13 Then
                RaiseEvent Linereceived(Me, mobjText.ToString)
                mobjText = New Text.StringBuilder
            Else
                mobjText.Append(ChrW(Bytes(i)))
            End If
        Next
    End Sub

    Public Sub Send(ByVal Data As String)
        SyncLock newTcpClient.GetStream
            ' The writer is not disposed, because disposing it would close the client's stream.
            Dim newStream As New IO.StreamWriter(newTcpClient.GetStream())
            newStream.Write(Data)
            newStream.Flush()
        End SyncLock

    End Sub

    Public Event Connected(ByVal sender As RemoteClient)
    Public Event Disconnected(ByVal sender As RemoteClient)
    Public Event Linereceived(ByVal sender As RemoteClient, ByVal data As String)

End Class
