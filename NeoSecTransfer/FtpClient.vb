Imports System.IO

''' <summary>
''' Uploads files to an FTP server ("host" or "host:port").
''' </summary>
Public Class FtpClient
    Public Server As String
    Public Username As String
    Public Password As String

    Private Client As FluentFTP.FtpClient

    Public Sub Login()
        Dim ServerParts() As String = Split(Server, ":")
        Client = New FluentFTP.FtpClient(ServerParts(0), Username, Password, If(ServerParts.Length > 1, CInt(ServerParts(1)), 21))
        Client.Connect()
    End Sub

    ''' <summary>
    ''' Uploads the local file under its own name into the login directory.
    ''' </summary>
    Public Sub Upload(ByVal Filename As String)
        Dim Status = Client.UploadFile(Filename, Path.GetFileName(Filename))
        If Status = FluentFTP.FtpStatus.Failed Then Throw New IOException("Upload of " & Filename & " failed")
    End Sub

    Public Sub Close()
        If Client IsNot Nothing Then
            If Client.IsConnected Then Client.Disconnect()
            Client.Dispose()
            Client = Nothing
        End If
    End Sub
End Class
