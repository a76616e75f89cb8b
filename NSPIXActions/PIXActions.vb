Imports System.Net
Imports PelbeVel
''' <summary>
''' Cisco PIX firewall and Cisco switch actions over the device's HTTPS admin interface.
''' Each CLI command runs through the PIXCode functions at https://Host:Port.
''' </summary>
Public Class PIXActions

    Public Event PIXError(SubRoutine As String, Message As String)

    Private mUsername As String
    Private mPassword As String
    Private mHost As String
    Private mPort As Integer = 443

    Public Sub New()
        ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateCertificate
    End Sub

    Public Property Host As String
        Get
            Return mHost
        End Get
        Set(value As String)
            mHost = value
        End Set
    End Property

    Public Property Port As Integer
        Get
            Return mPort
        End Get
        Set(value As Integer)
            mPort = value
        End Set
    End Property

    ''' <summary>
    ''' The PIX admin login may have an empty username (enable password only); the password is required.
    ''' </summary>
    Public Function InitCredentials(Username As String, Password As String) As Boolean
        If Password = "" Then
            RaiseEvent PIXError("InitCredentials", "No password specified")
            Return False
        End If
        mUsername = Username
        mPassword = Password
        Return True
    End Function

    Private ReadOnly Property BaseURL As String
        Get
            Return "https://" & mHost & ":" & mPort
        End Get
    End Property

    Private Function RunCommand(url As String) As String
        AddHandler PIXActionError, AddressOf PIXCode_PIXActionError
        Try
            Return ClearHTTP(CiscoPIX_HTTPS_Action(url, mUsername, mPassword))
        Finally
            RemoveHandler PIXActionError, AddressOf PIXCode_PIXActionError
        End Try
    End Function

    Private Sub PIXCode_PIXActionError(SubRoutine As String, Message As String)
        RaiseEvent PIXError(SubRoutine, Message)
    End Sub

    Public Function PIX_CLI(Command As String) As String
        Return RunCommand(BaseURL & "/exec/" & Uri.EscapeDataString(Command))
    End Function

    Public Function PIX_Write_Terminal() As String
        Return PIX_CLI("write terminal")
    End Function

    Public Function PIX_Write_Net(TFTPServer As String, Filename As String) As String
        Return PIX_CLI("write net " & TFTPServer & ":" & Filename)
    End Function

    Public Function PIX_Show_Interface() As String
        Return PIX_CLI("show interface")
    End Function

    Public Function PIX_Show_Version() As String
        Return PIX_CLI("show version")
    End Function

    Public Function PIX_Show_Crypto_ISAKMP() As String
        Return PIX_CLI("show crypto isakmp sa")
    End Function

    Public Function PIX_Show_Crypto_SA() As String
        Return PIX_CLI("show crypto ipsec sa")
    End Function

    Public Function PIX_Show_User() As String
        Return PIX_CLI("show uauth")
    End Function

    Public Function PIX_Copy_From_TFTP(TFTPServer As String, Filename As String, FlashLocation As String) As String
        Return PIX_CLI("copy tftp://" & TFTPServer & "/" & Filename & " flash:" & FlashLocation)
    End Function

    Public Function PIX_Reload_Noconfirm() As String
        Return PIX_CLI("reload noconfirm")
    End Function

    ''' <summary>
    ''' Sends the lines as one configuration batch; WriteToMemory saves the result to the startup configuration.
    ''' </summary>
    Public Function PIX_Push_CLI(Commands As ArrayList, WriteToMemory As Boolean) As String
        Dim Lines As New ArrayList(Commands)
        If WriteToMemory Then
            Lines.Add("write memory")
        End If
        Return ClearHTTP(CiscoPIX_HTTPS_Push_CLI_Action(BaseURL & "/config", mUsername, mPassword, Lines))
    End Function

    ''' <summary>
    ''' Starts the upload in the background; its answer comes back through PIXCode's PIXImageReturn.
    ''' </summary>
    Public Function PIX_Push_CiscoPIXImage(FileArea As FlashFileArea, Filename As String) As String
        Return SendCiscoPIXImage(mHost, FileArea, Filename, mUsername, mPassword, mPort)
    End Function

    ''' <summary>
    ''' Cisco IOS switches take each command as path words at privilege level 15.
    ''' </summary>
    Private Function Switch_Exec(Command As String) As String
        Return RunCommand(BaseURL & "/level/15/exec/-/" & Replace(Command, " ", "/") & "/CR")
    End Function

    Public Function CiscoSwitch_Show_Interfaces() As String
        Return Switch_Exec("show interfaces")
    End Function

    Public Function CiscoSwitch_Show_Configuration() As String
        Return Switch_Exec("show running-config")
    End Function

End Class
