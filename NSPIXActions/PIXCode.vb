Imports System.Text
Imports System.Net
Imports System.IO
Imports System.Threading
Imports PelbeVel
''' <summary>
''' Sends authenticated HTTPS requests to a PIX device's web interface and reports results either as
''' return values or, for failures and background image uploads, through the two module events.
''' </summary>
Module PIXCode


    ''' <summary>
    ''' Raised once per background upload with the host and either the device's reply text or an
    ''' error message; since UploadPIXImage raises it on the worker thread, handlers run on that
    ''' thread rather than the caller's.
    ''' </summary>
    Public Event PIXImageReturn(Host As String, Message As String)
    ''' <summary>
    ''' Raised with a label naming where the failure happened plus the exception text; only
    ''' CiscoPIX_HTTPS_Action and ClearHTTP raise it.
    ''' </summary>
    Public Event PIXActionError(SubRoutine As String, Message As String)
    ''' <summary>
    ''' One delegate shared by every upload started through SendCiscoPIXImage; each call gets its
    ''' own thread but the same entry point, UploadPIXImage.
    ''' </summary>
    Public CallUpdateThread As New ParameterizedThreadStart(AddressOf UploadPIXImage)


    ''' <summary>
    ''' Performs a GET with network credentials and returns the response body as text; a malformed
    ''' URL or a failed request returns the exception message instead, so callers cannot tell an
    ''' error from a body by type alone. With NocallBack set, the body is not read and Nothing is
    ''' returned.
    ''' </summary>
    Public Function CiscoPIX_HTTPS_Action(url As String, Username As String, Password As String, Optional NocallBack As Boolean = False) As String
        Dim uri As Uri
        Try
            uri = New Uri(url)
        Catch exp As Exception
            Return exp.Message
        End Try

        Dim Response As HttpWebResponse
        Try
            Dim Request As HttpWebRequest = CType(System.Net.HttpWebRequest.Create(uri), System.Net.HttpWebRequest)

            Request.Method = "GET"
            Request.KeepAlive = False
            ' 30 seconds, three times the timeout used by the POST helpers below.
            Request.Timeout = 30000
            Request.Credentials = New NetworkCredential(Username, Password)

            Response = CType(Request.GetResponse, System.Net.HttpWebResponse)
        Catch exp1 As Exception
            ' A WebException may carry the server's error response; closing it releases the
            ' connection before the message is returned.
            If TypeOf exp1 Is WebException AndAlso Not IsNothing(CType(exp1, WebException).Response) Then CType(exp1, WebException).Response.Close()
            ' With an inner exception, two events are raised: first the short message, then the
            ' message followed by the inner exception's full text.
            If Not IsNothing(exp1.InnerException) Then
                Dim ErrorText As String
                RaiseEvent PIXActionError("CiscoPIX_HTTPS_Action - Cert", exp1.Message)
                ErrorText = exp1.Message.ToString
                ErrorText &= vbCrLf
                ErrorText &= exp1.InnerException.ToString
                RaiseEvent PIXActionError("CiscoPIX_HTTPS_Action - Cert - Inner", ErrorText)
            Else
                RaiseEvent PIXActionError("CiscoPIX_HTTPS_Action - Cert", exp1.Message)
            End If
            Return exp1.Message
        End Try

        Try
            ' The two NocallBack checks are exclusive, so exactly one path closes the response.
            If NocallBack = False Then
                Dim ret As String = New StreamReader(Response.GetResponseStream()).ReadToEnd
                Response.Close()
                Return ret
            End If
            If NocallBack = True Then
                Response.Close()
            End If

            Return Nothing

        Catch exp2 As Exception
            RaiseEvent PIXActionError("CiscoPIX_HTTPS_Action", exp2.Message)
            Response.Close()
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Posts a local file's full contents as the request body and returns the device's reply text;
    ''' failure to open the file, connect or send returns the exception message. The whole file is
    ''' read into memory first, so the length is known before sending and chunking stays off.
    ''' </summary>
    Public Function CiscoPIX_HTTPS_Push_File_Action(url As String, Username As String, Password As String, Filename As String) As String
        Dim filepath As String
        filepath = Filename

        Dim uri As Uri
        Try
            uri = New Uri(url)
        Catch exp As Exception
            Return exp.Message
        End Try

        Dim Request As HttpWebRequest
        Dim Response As HttpWebResponse
        Try
            Request = WebRequest.Create(uri)
            Dim fstr As BinaryReader

            fstr = New BinaryReader(File.OpenRead(filepath))
            Dim FileBytes As Byte() = fstr.ReadBytes(Int(fstr.BaseStream.Length))

            Request.Method = "POST"
            Request.KeepAlive = True
            ' ContentLength must equal the number of bytes written below; HttpWebRequest refuses
            ' to close a request stream that received fewer bytes than announced.
            Request.ContentLength = FileBytes.Length
            Request.SendChunked = False


            Request.Timeout = 10000
            Request.Credentials = New NetworkCredential(Username, Password)
            Dim FileStream As System.IO.Stream = Request.GetRequestStream()
            Dim i As Long
            For i = 0 To FileBytes.Length - 1
                Dim Value As Byte = CByte(FileBytes.GetValue(i))
                FileStream.WriteByte(Value)
                If (i Mod 4096) = 0 Then
                End If
            Next i
            FileStream.Close()
            Response = CType(Request.GetResponse, HttpWebResponse)


        Catch exp2 As Exception
            Return exp2.Message
        End Try

        Return New StreamReader(Response.GetResponseStream()).ReadToEnd
    End Function
    ''' <summary>
    ''' Sends a list of CLI commands as one plain-text POST and returns the device's reply. Each
    ''' item is followed by a newline, so a list of show version and write memory becomes two
    ''' newline-terminated lines. URL or request failures return the exception message; any other
    ''' failure, such as a Nothing list, returns Nothing.
    ''' </summary>
    Public Function CiscoPIX_HTTPS_Push_CLI_Action(url As String, Username As String, Password As String, Commands As System.Collections.ArrayList) As String
        Try

            Dim Output As String = ""
            Dim i As Integer
            For i = 0 To Commands.Count - 1
                Output = Output & Commands.Item(i) & vbNewLine
            Next

            Dim uri As Uri
            Try
                uri = New Uri(url)
            Catch exp As Exception
                Return exp.Message
            End Try


            Dim Response As HttpWebResponse

            Dim Request As HttpWebRequest
            Try
                Request = WebRequest.Create(uri)
                ' ASCII encoding turns each non-ASCII character into a question mark, and the
                ' resulting byte count is what ContentLength must match.
                Dim postData As [Byte]() = Encoding.ASCII.GetBytes(Output)
                Request.Method = "POST"
                Request.KeepAlive = True
                Request.ContentType = "text"
                Request.ContentLength = postData.Length

                Request.SendChunked = False

                Request.Timeout = 10000
                Request.Credentials = New NetworkCredential(Username, Password)

                Dim FileStream As System.IO.Stream = Request.GetRequestStream()
                Dim i2 As Long
                For i2 = 0 To postData.Length - 1
                    Dim Value As Byte = CByte(postData.GetValue(i2))
                    FileStream.WriteByte(Value)
                    If (i2 Mod 4096) = 0 Then
                    End If
                Next i2
                FileStream.Close()

                Response = CType(Request.GetResponse, HttpWebResponse)
            Catch exp2 As Exception
                ' Closing the error response carried by a WebException frees the connection before
                ' the message is returned.
                If TypeOf exp2 Is WebException AndAlso Not IsNothing(CType(exp2, WebException).Response) Then CType(exp2, WebException).Response.Close()
                Return exp2.Message
            End Try

            Dim ret As String = New StreamReader(Response.GetResponseStream()).ReadToEnd
            Response.Close()
            Return ret
        Catch exc As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Starts an image upload on a background thread and returns an empty string at once; the
    ''' outcome arrives later only through PIXImageReturn. Exceptions while starting the thread are
    ''' swallowed, so no event is raised for them.
    ''' </summary>
    Public Function SendCiscoPIXImage(ipAddress As String, FileArea As PelbeVel.FlashFileArea, Filename As String, Username As String, Password As String, Port As Integer) As String
        Dim CiscoPIXImageSettingsData As New UploadPIXImageSettings
        CiscoPIXImageSettingsData.Username = Username
        CiscoPIXImageSettingsData.Password = Password
        CiscoPIXImageSettingsData.FlasArea = FileArea
        CiscoPIXImageSettingsData.Filename = Filename
        CiscoPIXImageSettingsData.Host = ipAddress
        CiscoPIXImageSettingsData.HostPort = Port

        Try
            Dim UpdateThread As New Thread(CallUpdateThread)
            ' Background threads do not keep the process alive, so an upload still running when
            ' the application exits is cut off.
            UpdateThread.IsBackground = True

            UpdateThread.Name = "UpdateThread"
            UpdateThread.Start(CiscoPIXImageSettingsData)
        Catch ex As Exception

        End Try


        Return ""

    End Function
    ''' <summary>
    ''' Thread entry point: unpacks the settings, builds the flash URL, posts the file and raises
    ''' PIXImageReturn with the reply or the error. The parameter is Object because
    ''' ParameterizedThreadStart requires it; a Nothing argument ends the thread without raising any
    ''' event.
    ''' </summary>
    Public Sub UploadPIXImage(CiscoPIXImageSettingsData As Object)
        Try

            Dim CiscoPIXImageSettings As UploadPIXImageSettings
            Dim Username As String
            Dim Password As String
            Dim FileArea As FlashFileArea
            Dim Filename As String
            Dim FlashFilePath As String = ""
            Dim Host As String
            Dim Port As Integer
            If Not IsNothing(CiscoPIXImageSettingsData) Then
                CiscoPIXImageSettings = CiscoPIXImageSettingsData

                With CiscoPIXImageSettings
                    FileArea = .FlasArea
                    Username = .Username
                    Password = .Password
                    Filename = .Filename
                    Host = .Host
                    Port = .HostPort
                End With
            Else
                Exit Sub
            End If
            If Port > 0 Then
                If FileArea = FlashFileArea.Image Then
                    FlashFilePath = "https://" & Host & ":" & Port & "/flash/image"
                ElseIf FileArea = FlashFileArea.ASDM Then
                    FlashFilePath = "https://" & Host & ":" & Port & "/flash/pdm"
                End If
            Else
                If FileArea = FlashFileArea.Image Then
                    FlashFilePath = "https://" & Host & "/flash/image"
                ElseIf FileArea = FlashFileArea.ASDM Then
                    FlashFilePath = "https://" & Host & "/flash/pdm"
                End If
            End If
            Dim uri As Uri

            Try
                uri = New Uri(FlashFilePath)
            Catch exp As Exception
                RaiseEvent PIXImageReturn(Host, exp.Message)
                Exit Sub
            End Try
            Dim Response As HttpWebResponse
            Response = Nothing
            Dim Request As HttpWebRequest
            Try
                Request = WebRequest.Create(uri)
                ' Only a file that exists on disk is read and posted.
                If File.Exists(Filename) = True Then

                    Dim fstr As BinaryReader

                    fstr = New BinaryReader(File.OpenRead(Filename))
                    Dim FileBytes As Byte() = fstr.ReadBytes(Int(fstr.BaseStream.Length))

                    Request.Method = "POST"
                    Request.KeepAlive = True
                    Request.ContentLength = FileBytes.Length
                    Request.SendChunked = False


                    ' 100 seconds, ten times the timeout of the other POST helpers.
                    Request.Timeout = 100000

                    Request.Credentials = New NetworkCredential(Username, Password)
                    Dim FileStream As System.IO.Stream = Request.GetRequestStream()
                    Dim i As Long
                    For i = 0 To FileBytes.Length - 1
                        Dim Value As Byte = CByte(FileBytes.GetValue(i))
                        FileStream.WriteByte(Value)
                        If (i Mod 4096) = 0 Then
                        End If
                    Next i
                    FileStream.Close()


                    Response = CType(Request.GetResponse, HttpWebResponse)
                Else
                    Response.Close()
                    Exit Sub
                End If
            Catch exp2 As Exception
                ' Releases any error response first, then reports the failure for this host
                ' through the event.
                If TypeOf exp2 Is WebException AndAlso Not IsNothing(CType(exp2, WebException).Response) Then CType(exp2, WebException).Response.Close()
                RaiseEvent PIXImageReturn(Host, exp2.Message)
                Exit Sub
            End Try

            Dim RT As Object = New StreamReader(Response.GetResponseStream()).ReadToEnd
            Response.Close()
            RaiseEvent PIXImageReturn(Host, CStr(RT))
        Catch exc As Exception
            ' Failures outside the request block report ERROR in place of the host.
            RaiseEvent PIXImageReturn("ERROR", exc.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Extracts the text between the &lt;PRE&gt;&lt;HR&gt; marker and &lt;/DL&gt;, then appends a
    ''' newline; the input comes back unchanged when the first marker is missing or begins the
    ''' string.
    ''' </summary>
    Public Function ClearHTTP(Message As String) As String
        Try
            Dim i As Integer = InStr(Message, "<PRE><HR>")
            If i > 1 Then
                ' InStr is 1-based, so keeping Length minus (i + 9) characters drops the marker's
                ' nine characters plus one more. With the marker at position 5, the first 14
                ' characters are removed.
                Message = Right(Message, Message.Length - (i + 9))
                Dim i2 As Integer = InStr(Message, "</DL>")
                If i2 > 1 Then
                    ' Keeps only what precedes </DL>; if that tag is absent or begins the
                    ' remaining text, the whole remainder is kept without the added newline.
                    Message = Left(Message, i2 - 1)
                    Message = Message & ControlChars.NewLine
                End If
            End If

            Return Message
        Catch ex As Exception
            RaiseEvent PIXActionError("ClearHTTP", ex.Message)
            Return Nothing
        End Try
    End Function
    Public Function ValidateCertificate(sender As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return True
    End Function


End Module
Public Class MyPolicy
    Implements ICertificatePolicy
    Public Function CheckValidationResult(srvPoint As System.Net.ServicePoint, cert As System.Security.Cryptography.X509Certificates.X509Certificate, request As System.Net.WebRequest, problem As Integer) As Boolean Implements System.Net.ICertificatePolicy.CheckValidationResult
        Return True
    End Function

    Public Function ValidateCertificate(sender As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return True
    End Function
End Class

''' <summary>
''' Carries one upload's parameters into the worker thread as a single object, since starting a
''' parameterized thread passes just one argument.
''' </summary>
Public Class UploadPIXImageSettings
    Public Username As String
    Public Password As String
    Public Filename As String
    Public FlasArea As FlashFileArea
    Public Host As String
    ''' <summary>
    ''' Values of zero or below leave the port out of the upload URL built in UploadPIXImage.
    ''' </summary>
    Public HostPort As Integer


End Class
