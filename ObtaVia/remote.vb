Imports System.ComponentModel
Imports System.Net.Sockets
Imports System.Text
Imports System.Net

''' <summary>
''' Runs a TCP listener on a background thread that accepts management connections, wraps each one
''' in a RemoteClient and keeps it in a Hashtable keyed by client ID. Client events come back here:
''' a disconnect removes the entry, and each received line is stripped of CR and LF and re-raised as
''' RemoteCommand for the host to handle. SendErrorEvent sends one string to every client in the
''' table. The table is shared by the listener thread and the client callbacks, so each change to it
''' locks its SyncRoot. initRemote must run first, because it supplies the port.
''' </summary>
Public Class remote
    Dim ASCII As Encoding = Encoding.ASCII
    Dim mcolClients As Hashtable = New Hashtable
    Dim BuildXML As New BuildRemoteXML
    Dim tRemote As Threading.Thread
    Dim mPort As Integer


    Public Sub initRemote(port As Integer)
        ' The port is stored before the thread starts, so StartRemote reads the intended value.
        mPort = port
        tRemote = New Threading.Thread(AddressOf StartRemote)
        tRemote.Start()
    End Sub


    ReadOnly Property getRemoteClientCount() As Integer
        Get
            Return mcolClients.Count
        End Get
    End Property

    Public Sub StartRemote()
        Try

            Dim iplistener As IPAddress = getLocalIPAddress()
            Dim server As New TcpListener(iplistener, mPort)
            server.Start()

            DebugEventlog.WriteEntry("Startet RemoteLisetener at port " & mPort, EventLogEntryType.SuccessAudit)
            ' AcceptTcpClient blocks until a connection arrives, and any exception leaves the loop
            ' and stops listening after the error is logged.
            Do
                Dim client As New RemoteClient(server.AcceptTcpClient())
                AddHandler client.Connected, AddressOf OnConnected
                AddHandler client.Disconnected, AddressOf OnDisconnected
                AddHandler client.Linereceived, AddressOf OnLineReceived
                SyncLock mcolClients.SyncRoot
                    ' Hashtable.Add throws on a duplicate ID, and the outer Catch handles that
                    ' exception.
                    mcolClients.Add(client.ID, client)
                End SyncLock
            Loop

        Catch ex As Exception
            DebugEventlog.WriteEntry("RemoteLisetener Failed : " & ex.Message, EventLogEntryType.Error)
        End Try

    End Sub

    Private Sub OnConnected(sender As RemoteClient)
        Try
            DebugEventlog.WriteEntry("Connection Accepted " & sender.ID, EventLogEntryType.SuccessAudit)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub OnDisconnected(sender As RemoteClient)
        Try
            SyncLock mcolClients.SyncRoot
                ' Hashtable.Remove does nothing when the key is absent.
                mcolClients.Remove(sender.ID)
            End SyncLock
            DebugEventlog.WriteEntry("Management Client Disconnected " & sender.ID, EventLogEntryType.FailureAudit)

        Catch ex As Exception

        End Try
    End Sub

    Private Sub OnLineReceived(sender As RemoteClient, Data As String)
        Try
            ' Line breaks are removed wherever they occur, so "STATUS" followed by CR and LF
            ' becomes "STATUS".
            Data = Data.Replace(vbCr, "")
            Data = Data.Replace(vbLf, "")
            RaiseEvent RemoteCommand(sender, Data)

        Catch ex As Exception
        End Try
    End Sub

    Sub EnableRealTimeData(sender As RemoteClient, State As Boolean)
        Try
            sender.RealTimeData = State
        Catch ex As Exception
        End Try
    End Sub

    Public Sub SendErrorEvent(xmlErrorEvent As String)
        Try
            Dim RealTimeClient As RemoteClient
            Dim entries() As DictionaryEntry
            SyncLock mcolClients.SyncRoot
                ' The table is copied under the lock so that sending happens outside it. Three
                ' clients give indices 0 to 2, and an empty table gives a zero-length array, so
                ' nothing is sent.
                entries = New DictionaryEntry(mcolClients.Count - 1) {}
                mcolClients.CopyTo(entries, 0)
            End SyncLock
            For Each clientEntry As DictionaryEntry In entries
                RealTimeClient = clientEntry.Value
                RealTimeClient.Send(xmlErrorEvent)
            Next
        Catch ex As Exception

        End Try
    End Sub


    Public Delegate Sub RemoteCommandEventHandler(sender As RemoteClient, Command As String)
    Public Event RemoteCommand As RemoteCommandEventHandler


    Public Delegate Sub RemoteConnectedEventHandler()
    Public Event RemoteConnected As RemoteConnectedEventHandler

End Class
