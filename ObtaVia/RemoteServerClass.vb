Imports System.ServiceModel
Imports PelbeVel
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting

''' <summary>
''' Opens a .NET Remoting TCP connection to a server manager and logs in. ConnectToServerWithChannel
''' registers a new TcpChannel, builds an ISyslogServerManager proxy for the host and channel port,
''' and calls ServerLogin. Only a Login status sets LoginState True and leaves mgr usable. Otherwise
''' the proxy is dropped, the channel is unregistered and a message box is shown.
''' </summary>
Public Class RemoteServerClass
    Public RemoteServerName As String
    Public Host As String
    Public LoginState As Boolean
    Public mgr As ISyslogServerManager

    Public Sub ConnectToServerWithChannel(ByVal host As String, ByVal UserName As String, ByVal Password As String, _
                                          ByVal RemoteChannelPort As Integer, ByVal RemoteDataPort As Integer)

        Dim m_channel As New TcpChannel
        'Register a channel and prepare for the client to server communication
        Try
            ChannelServices.RegisterChannel(m_channel, False)
            ' Activator.GetObject only builds a proxy, so an unreachable server first shows up at
            ' the ServerLogin call as a RemotingException.
            mgr = CType(Activator.GetObject(GetType(ISyslogServerManager), "tcp://" & host & ":" & RemoteChannelPort & "/ObtaVia.soap"), ISyslogServerManager)

            'This section of code is simply for checking that our connection is valid
            Try
                Dim Usercred As UserCredential

                Usercred = mgr.ServerLogin(UserName, Password)
                If Usercred.Status = UserCredentialsStatus.Login Then
                    LoginState = True
                Else
                    If Usercred.Status = UserCredentialsStatus.PasswordExpired Then

                    ElseIf Usercred.Status = UserCredentialsStatus.Disabled Then
                    ElseIf Usercred.Status = UserCredentialsStatus.UserforcechangedPW Then
                    End If
                End If

                ' Unregistering on failure lets a later attempt register a channel again instead
                ' of failing on a duplicate channel name.
                If LoginState = False Then
                    mgr = Nothing
                    ChannelServices.UnregisterChannel(m_channel)
                    MsgBox("Wrong Username or Password, Please try again", MsgBoxStyle.Exclamation)
                End If
            Catch ex As RemotingException
                MsgBox("Error when connecting to the Server at " & host & " With Username " & UserName, MsgBoxStyle.Information, "Login Error")
                mgr = Nothing
                ChannelServices.UnregisterChannel(m_channel)
            End Try

        Catch ex As Exception
            MsgBox("Error when connectiong to the Server ", MsgBoxStyle.Information, "Login Error")
            ' The channel is unregistered only if it was registered, which is the case when the
            ' failure came after RegisterChannel.
            If Array.IndexOf(ChannelServices.RegisteredChannels, m_channel) >= 0 Then
                ChannelServices.UnregisterChannel(m_channel)
            End If
        End Try

    End Sub

End Class
