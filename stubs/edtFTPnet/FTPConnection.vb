' Stand-in for edtFTPnet's FTPConnection (EnterpriseDT.Net.Ftp): the members the monitors call, done by FluentFTP.
Imports FluentFTP

Public Enum FTPConnectMode
    ACTIVE
    PASV
End Enum

Public Class FTPConnection
    Implements IDisposable

    Public Property ServerAddress As String
    Public Property ServerPort As Integer = 21
    Public Property UserName As String
    Public Property Password As String
    Public Property ServerDirectory As String = "/"
    Public Property ConnectMode As FTPConnectMode = FTPConnectMode.PASV

    Private Client As FtpClient

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return Client IsNot Nothing AndAlso Client.IsConnected
        End Get
    End Property

    ''' <summary>
    ''' Logs in and changes to ServerDirectory.
    ''' </summary>
    Public Sub Connect()
        Client = New FtpClient(ServerAddress, UserName, Password, ServerPort)
        Client.Config.DataConnectionType = If(ConnectMode = FTPConnectMode.PASV, FtpDataConnectionType.PASV, FtpDataConnectionType.PORT)
        Client.Connect()
        Client.SetWorkingDirectory(ServerDirectory)
    End Sub

    ''' <summary>
    ''' Names of the entries in the current directory.
    ''' </summary>
    Public Function GetFiles() As String()
        Return Client.GetNameListing()
    End Function

    Public Sub Close()
        If IsConnected Then Client.Disconnect()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Client IsNot Nothing Then Client.Dispose()
        Client = Nothing
    End Sub
End Class
