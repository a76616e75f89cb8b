Imports System.Net
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Authentication
Imports System.DirectoryServices
Imports System.Net.NetworkInformation
Imports PelbeVel
Imports EnterpriseDT.Net.Ftp
Imports EnterpriseDT.Util.Debug
Imports System.Net.Mail
Imports System.IO
Imports System.Reflection
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


Module networkMonitors

    ''' <summary>
    ''' Prefixes the scheme picked by Protocol to URL, sends one request and reports the HTTP status
    ''' code as an integer Value, with the elapsed milliseconds in ResponseTime. Timeout is in
    ''' milliseconds, as HttpWebRequest.Timeout expects. There are three outcomes: a response
    ''' (DataLoss 0, Status True), a WebException (DataLoss 100 but Status still True, Value the
    ''' status code when the server answered, otherwise 0), and any other exception (Status False,
    ''' every number 0).
    ''' </summary>
    Public Function HTTPTest(ByVal Protocol As PelbeVel.WebProtocols, ByVal URL As String, ByVal Timeout As Integer, Optional Username As String = "", Optional Password As String = "", Optional Domain As String = "") As PelbeVel.SNMP_Data
        Dim returndata As PelbeVel.SNMP_Data
        Dim respData As New PelbeVel.SNMP_Data()
        Dim response As HttpWebResponse
        Dim URLWithProtocol = ""

        Dim _Stopwatch As New Stopwatch
        Dim networkCred As System.Net.NetworkCredential

        Try
            Dim Proto = ""

            ' If Protocol matches neither case, Proto stays empty and URL is used exactly as
            ' given, so it must then carry its own scheme. Otherwise the Create call below raises
            ' an exception that lands in the general Exception handler.
            Select Case Protocol

                Case PelbeVel.WebProtocols.HTTP
                    Proto = "HTTP://"

                Case PelbeVel.WebProtocols.HTTPS
                    Proto = "HTTPS://"

            End Select

            URLWithProtocol = Proto & URL

            Dim httpreq As HttpWebRequest = HttpWebRequest.Create(URLWithProtocol)
            'Add username and password if entered correctly
            If String.IsNullOrEmpty(Username) = False Then
                networkCred = New Net.NetworkCredential(Username, Password, Domain)
                httpreq.Credentials = networkCred
            End If
            'Add Agent to fake browser
            httpreq.UserAgent = "Mozilla/4.0 (compatible; MSIE 8.0; Windows NT 6.0; Trident/4.0)"
            httpreq.KeepAlive = True
            'Add Cookie container to store session info
            Dim cookieMonster1 As New Net.CookieContainer ' Required for sensored apps
            ' A new container is made for each call, so cookies the server sets during redirects
            ' within this one request are kept, but nothing carries over to the next call.
            httpreq.CookieContainer = cookieMonster1


            httpreq.Headers.Set("Pragma", "no-cache")
            httpreq.Timeout = Timeout

            ' The clock starts just before GetResponse, so name lookup, connect, the TLS handshake
            ' and waiting for the headers all count toward ResponseTime.
            _Stopwatch.Reset()
            _Stopwatch.Start()

            Dim responseTime As System.TimeSpan
            Dim responseHeaders As Net.WebHeaderCollection
            Dim statusCode As HttpStatusCode
            Dim negotiatedProtocol As SslProtocols

            ' GetResponse throws a WebException for 4xx and 5xx statuses, timeouts and name
            ' resolution failures, which routes those cases to the WebException handler instead of
            ' this block.
            Using webResponse As HttpWebResponse = httpreq.GetResponse()

                Using body As IO.Stream = webResponse.GetResponseStream()

                    ' Only the stream object is inspected for the negotiated TLS version. The body
                    ' itself is never read, so download time is not part of ResponseTime. For
                    ' plain HTTP, or when the reflection finds nothing, the result is
                    ' SslProtocols.None.
                    negotiatedProtocol = ExtractSSLProtocol(body)

                End Using

                responseHeaders = webResponse.Headers
                statusCode = webResponse.StatusCode

            End Using

            _Stopwatch.Stop()
            responseTime = New TimeSpan()
            responseTime = _Stopwatch.Elapsed
            Dim WebresponseTime As Long
            ' TotalMilliseconds is a Double, and assigning it to a Long rounds to the nearest
            ' whole number, e.g. 153.6 ms becomes 154.
            WebresponseTime = responseTime.TotalMilliseconds()
            ' Only this success path clears _Stopwatch. The handlers below test for Nothing before
            ' reading Elapsed.
            _Stopwatch = Nothing
            respData.DataType = "Integer"

            ' The first operand converts the enum to its number and ToString gives its name. For
            ' example, a 200 over TLS 1.2 gives "200 OK Tls12", and over plain HTTP it gives "200
            ' OK None".
            respData.StatusText = statusCode & " " & statusCode.ToString() & " " & negotiatedProtocol.ToString()

            respData.Value = statusCode
            respData.DataLoss = 0
            respData.Status = True
            respData.ResponseTime = WebresponseTime

            httpreq = Nothing
            response = Nothing
            returndata = respData

        Catch ex As Net.WebException

            Dim toRet As Net.HttpStatusCode
            Dim scCode As Integer
            Dim duration As Long = 0

            ' ProtocolError means the server answered with an error status, and only then is
            ' ex.Response read. The response is closed to release its connection. GetHashCode on
            ' the enum yields its underlying number, e.g. 404 for NotFound. Other statuses, such
            ' as Timeout or NameResolutionFailure, leave scCode at 0.
            If ex.Status = WebExceptionStatus.ProtocolError Then
                toRet = CType(ex.Response, HttpWebResponse).StatusCode
                ex.Response.Close()
                scCode = toRet.GetHashCode()
            End If

            ' The stopwatch is still running here, so duration is the time until the failure was
            ' caught. For a timed-out request this is close to Timeout.
            If Not IsNothing(_Stopwatch) Then
                Dim responseTime As System.TimeSpan
                responseTime = New TimeSpan()
                responseTime = _Stopwatch.Elapsed
                duration = responseTime.TotalMilliseconds()
            End If

            respData.DataType = "Integer"
            respData.StatusText = ex.Message.ToString()
            respData.DataLoss = 100
            ' Status stays True with DataLoss 100, unlike the general handler below where Status
            ' is False. This lets a caller tell a failed HTTP exchange from an error raised
            ' outside the request.
            respData.Status = True
            respData.ResponseTime = duration
            respData.Value = scCode
            returndata = respData

        Catch ex As Exception
            ' Any other exception, such as a malformed URL, is written to the console and reported
            ' with ResponseTime and Value both at 0.
            Console.WriteLine("Error in HTTPTest " & ex.Message)
            Console.WriteLine("Failed to connect to " & URLWithProtocol)
            respData.DataType = "Integer"
            respData.StatusText = ex.Message.ToString()
            respData.DataLoss = 100
            respData.Status = False
            respData.ResponseTime = 0
            respData.Value = 0
            returndata = respData

        End Try

        Return returndata

    End Function


    ''' <summary>
    ''' Reads the negotiated TLS version by reflecting into non-public members, following a chain:
    ''' the stream's Connection property, then its NetworkStream property, then that stream's
    ''' m_Worker field, then the worker's SslProtocol property. The result depends on those member
    ''' names being present on the runtime's actual types. Whenever a link is missing, the method
    ''' returns SslProtocols.None, either directly or through the handler, whose Return Nothing
    ''' yields the enum's default value, numerically equal to None.
    ''' </summary>
    Public Function ExtractSSLProtocol(ssl As System.IO.Stream) As SslProtocols

        Try
            If IsNothing(ssl) Then

                Return SslProtocols.None

            End If

            Dim Bindings As BindingFlags = BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic
            Dim Connection = ssl.[GetType]().GetProperty("Connection", Bindings).GetValue(ssl)

            If Not IsNothing(Connection) Then
                Dim pi As System.Reflection.PropertyInfo() = Connection.[GetType]().GetProperties()

                If Not IsNothing(pi) Then

                    ' The property list is scanned first, so a connection type without
                    ' NetworkStream returns None instead of throwing.
                    Dim NetworkStreamExists = False

                    For Each pinfo In pi

                        If pinfo.Name = "NetworkStream" Then

                            NetworkStreamExists = True

                            Exit For

                        End If

                    Next

                    If NetworkStreamExists = True Then

                        Dim NetworkStream As System.Net.Sockets.NetworkStream = CType(Connection.[GetType]().GetProperty("NetworkStream", Bindings).GetValue(Connection), System.Net.Sockets.NetworkStream)
                        Dim fi = NetworkStream.[GetType]().GetFields(Bindings)

                        If Not IsNothing(fi) Then
                            Dim WorkerExists = False

                            For Each fInfo In fi

                                If fInfo.Name = "m_Worker" Then

                                    WorkerExists = True

                                    Exit For

                                End If

                            Next

                            ' m_Worker must exist on the stream's actual type. When it doesn't,
                            ' control falls through to the None return below.
                            If WorkerExists = True Then

                                Dim worker = NetworkStream.[GetType]().GetField("m_Worker", Bindings).GetValue(NetworkStream)
                                Dim meth = worker.[GetType]().GetProperty("SslProtocol", Bindings)
                                ' GetValue returns the SslProtocols value boxed as Object, and the
                                ' Return converts it back to the enum.
                                Dim prot = meth.GetValue(worker)

                                Return prot

                            End If
                        End If
                    End If
                End If

                Return SslProtocols.None

            Else

                Return SslProtocols.None

            End If

        Catch e As Exception

            ' Exit Try leaves the handler and continues to Return Nothing, which is the same as
            ' SslProtocols.None.
            Exit Try

        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Serves as the certificate validation callback for the SslStream in getCertificate. Returning
    ''' True accepts the server's certificate whatever SslPolicyErrors reports. The handshake
    ''' therefore completes, and expired, self-signed or wrongly named certificates can still be
    ''' read and their expiry reported.
    ''' </summary>
    Private Function CheckRemoteserverCertificate(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean

        Try

            Return True

        Catch ex As Exception

            Exit Try

        End Try

    End Function

    ''' <summary>
    ''' Connects with an FTPConnection, using passive or active mode depending on PASV, and starts
    ''' in Folder, or "/" when Folder is empty. It then lists the files there. ResponseTime measures
    ''' Connect only. Any exception from connecting, logging in, changing directory or listing is
    ''' reported as "Down" with the message in StatusText.
    ''' </summary>
    Public Function FTPTest(ByVal Server As String, ByVal Username As String, ByVal Password As String, ByVal PASV As Boolean, ByVal Folder As String) As PelbeVel.SNMP_Data

        Dim ftp As New FTPConnection
        Dim reply As New PelbeVel.SNMP_Data()
        Dim _Stopwatch As New Stopwatch
        Dim responseTime As New TimeSpan()

        Try
            ftp.ServerAddress = Server
            ftp.UserName = Username
            ftp.Password = Password

            If String.IsNullOrEmpty(Folder) Then
                ftp.ServerDirectory = "/"
            Else
                ftp.ServerDirectory = Folder
            End If

            If PASV = True Then
                ftp.ConnectMode = FTPConnectMode.PASV
            Else
                ftp.ConnectMode = FTPConnectMode.ACTIVE
            End If

            _Stopwatch.Reset()
            _Stopwatch.Start()

            ' The timed span covers only Connect. The directory listing afterwards adds nothing to
            ' ResponseTime.
            ftp.Connect()

            _Stopwatch.Stop()
            responseTime = _Stopwatch.Elapsed
            Dim WebresponseTime As Long
            WebresponseTime = responseTime.TotalMilliseconds()

            If ftp.IsConnected Then
                ' Listing uses the data channel in the chosen connect mode. An empty folder is
                ' reported exactly like a non-empty one, so only an exception from GetFiles marks
                ' the server down.
                Dim sFiles() As String = ftp.GetFiles()

                If sFiles.Count > 0 Then
                    reply.StatusText = "OK"
                    reply.DataType = "String"
                    reply.Value = "Up"
                    reply.DataLoss = 0
                    reply.Status = True
                    reply.ResponseTime = WebresponseTime
                    Return reply
                Else
                    reply.StatusText = "OK"
                    reply.DataType = "String"
                    reply.Value = "Up"
                    reply.DataLoss = 0
                    reply.Status = True
                    reply.ResponseTime = WebresponseTime
                    Return reply
                End If
            Else
                ' This is reached when Connect returned without throwing but the connection does
                ' not report itself as connected.
                reply.StatusText = "DOWN"
                reply.DataType = "String"
                reply.DataLoss = 100
                reply.Status = False
                reply.ResponseTime = 0
                reply.Value = "Down"
                Return reply
            End If


        Catch ex As Exception
            reply.StatusText = "Could not connect to FTP server " + Server + " : " + ex.Message
            reply.DataType = "String"
            reply.DataLoss = 100
            reply.Status = False
            reply.ResponseTime = 0
            reply.Value = "Down"
            Return reply
        Finally
            If ftp.IsConnected Then
                ftp.Close() ' if connected, then close and dispose
                ftp.Dispose()
            Else
                ftp.Dispose() ' no need to call close. simply dispose resources.
            End If
        End Try

    End Function

    Public Function LDAPTest(ByVal Hostname As String, ByVal Timeout As Integer, Optional ByVal username As String = "", Optional ByVal password As String = "") As PelbeVel.SNMP_Data

        Dim respData As New PelbeVel.SNMP_Data()
        Dim _Stopwatch As New Stopwatch
        Dim responseTime As New System.TimeSpan()
        Dim entry As DirectoryEntry
        Dim ServerCount As Integer = 0
        Dim mySearcher As DirectorySearcher
        Dim result As SearchResultCollection

        Try
            ' An empty hostname returns at once with MonitorStatus False, without contacting any
            ' directory.
            If String.IsNullOrEmpty(Hostname) Then
                respData.DataType = "String"
                respData.StatusText = "No Hostname defined for LDAP Monitor, please edit monitor settings."
                respData.DataLoss = 100
                respData.MonitorStatus = False
                respData.Status = False
                respData.ResponseTime = 0
                respData.Value = "Down"
                Return respData
            Else

                'set stopwatch

                _Stopwatch.Reset()
                _Stopwatch.Start()


                'check if alternate credentials need to be used, or process as normal

                If String.IsNullOrEmpty(username) Or String.IsNullOrEmpty(password) Then
                    entry = New DirectoryEntry("LDAP://" & Hostname)
                Else
                    entry = New DirectoryEntry("LDAP://" & Hostname, username, password)
                End If

                'Set authentication Type
                entry.AuthenticationType = AuthenticationTypes.None

                ' The filter matches any object, and the default scope is the whole subtree.
                ' SizeLimit 10 caps the count, so a directory holding 500 objects reports
                ' "Returned 10 records".
                mySearcher = New DirectorySearcher(entry, "(objectClass=*)")
                mySearcher.SizeLimit = 10

                ' Bind and search errors surface here or at Count as exceptions and go to the
                ' handler, which reports "Down".
                result = mySearcher.FindAll()

                ServerCount = result.Count

                'stop monitoring clock and convert to milliseconds.
                _Stopwatch.Stop()
                result.Dispose()
                mySearcher.Dispose()
                entry.Close()
                entry.Dispose()

                responseTime = _Stopwatch.Elapsed
                Dim WebresponseTime As Long
                WebresponseTime = responseTime.TotalMilliseconds()


                respData.DataType = "String"
                respData.StatusText = "Returned " & ServerCount & " records"
                respData.Value = "Up"
                respData.DataLoss = 0
                respData.MonitorStatus = True
                respData.Status = True
                respData.ResponseTime = WebresponseTime
                Return respData
            End If
        Catch ex As Exception
            Console.WriteLine("Error in LDAPTest " & ex.Message)
            Console.WriteLine("Failed to connect to " & Hostname)
            respData.DataType = "String"
            respData.StatusText = ex.Message.ToString()
            respData.DataLoss = 100
            ' MonitorStatus stays True here, unlike the missing-hostname case, while Status is
            ' False.
            respData.MonitorStatus = True
            respData.Status = False
            respData.ResponseTime = 0
            respData.Value = "Down"
            Return respData
        Finally

            ' The return value has already been taken when Finally runs, so setting respData to
            ' Nothing below does not change what the caller receives. The disposals cover failures
            ' that happen after the objects were created.
            If Not IsNothing(result) Then result.Dispose()
            If Not IsNothing(mySearcher) Then mySearcher.Dispose()
            If Not IsNothing(entry) Then entry.Dispose()
            responseTime = Nothing
            _Stopwatch = Nothing
            entry = Nothing
            mySearcher = Nothing
            result = Nothing
            respData = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Applies the same credential rule as LDAPTest, then searches only the entry itself and reads
    ''' the results, so the bind happens inside the Try. On success it returns the entry still open,
    ''' and the caller becomes responsible for disposing it. Any failure returns Nothing.
    ''' </summary>
    Public Function ConnectToLdap(ByVal Hostname As String, Optional ByVal username As String = "", Optional ByVal password As String = "") As DirectoryEntry

        Try
            Dim entry As DirectoryEntry

            'check if alternate credentials need to be used, or process as normal

            If String.IsNullOrEmpty(username) Or String.IsNullOrEmpty(password) Then
                entry = New DirectoryEntry("LDAP://" & Hostname)
            Else
                entry = New DirectoryEntry("LDAP://" & Hostname, username, password)
            End If

            'Set authentication Type
            entry.AuthenticationType = AuthenticationTypes.None

            Dim mySearcher As New DirectorySearcher(entry, "(objectClass=*)")
            mySearcher.SearchScope = SearchScope.Base

            Dim result As SearchResultCollection

            result = mySearcher.FindAll()

            ' Enumerating pulls the results, so a bind or search error is raised here and caught
            ' below. The loop body does nothing.
            For Each resultEntry As SearchResult In result

                'Do nothing

            Next

            result.Dispose()
            mySearcher.Dispose()

            Return entry

        Catch ex As Exception

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Opens a TCP connection to URL:Port, performs a TLS handshake with URL as the target host,
    ''' and copies the server's certificate into an X509Certificate2. The result carries Status,
    ''' StatusMessage, Description and ResponseTime, which is the connect plus handshake time in
    ''' milliseconds.
    ''' </summary>
    Public Function getCertificate(ByVal URL As String, ByVal Port As Integer, ByVal Timeout As Integer) As ReturnCertificateClass

        Dim retcert As X509Certificate = Nothing
        Dim certificateInfo As New ReturnCertificateClass
        Dim _Stopwatch As New Stopwatch

        Try

            Dim serviceurl As New Uri("https" & "://" & URL & ":" & Port)

            _Stopwatch.Reset()
            _Stopwatch.Start()

            Using TCPClient1 As New System.Net.Sockets.TcpClient

                ' ReceiveTimeout is in milliseconds and bounds reads such as those during the
                ' handshake. It does not apply to Connect.
                TCPClient1.ReceiveTimeout = Timeout
                certificateInfo.URL = serviceurl

                Try
                    TCPClient1.Connect(serviceurl.Host, Port)
                Catch se As Sockets.SocketException
                    ' This path returns before the stopwatch is stopped, so ResponseTime keeps its
                    ' default.
                    certificateInfo.Status = False
                    certificateInfo.StatusMessage = se.Message.ToString
                    certificateInfo.Description = "Connection Error"
                    Return certificateInfo
                End Try

                ' Passing False closes the underlying TCP stream when sslStream is closed.
                ' Validation is delegated to CheckRemoteserverCertificate.
                Dim sslStream As New System.Net.Security.SslStream(TCPClient1.GetStream, _
                                                                   False, _
                                                                   AddressOf CheckRemoteserverCertificate, _
                                                                   Nothing)

                Try
                    ' URL is sent as the target host name, and any name mismatch goes to the
                    ' validation callback, which accepts it.
                    sslStream.AuthenticateAsClient(URL)
                Catch Exception As AuthenticationException

                    sslStream.Close()
                    TCPClient1.Close()
                    certificateInfo.Status = False
                    certificateInfo.StatusMessage = Exception.Message.ToString
                    certificateInfo.Description = "AuthenticationException"

                    If Not IsNothing(_Stopwatch) Then
                        _Stopwatch.Stop()
                        certificateInfo.ResponseTime = _Stopwatch.ElapsedMilliseconds
                    End If

                    Return certificateInfo
                Catch Exception As Exception

                    sslStream.Close()
                    TCPClient1.Close()
                    certificateInfo.Status = False
                    certificateInfo.StatusMessage = Exception.Message.ToString
                    certificateInfo.Description = "Exception"

                    If Not IsNothing(_Stopwatch) Then
                        _Stopwatch.Stop()
                        certificateInfo.ResponseTime = _Stopwatch.ElapsedMilliseconds
                    End If

                    Return certificateInfo
                End Try


                ' The certificate is copied before the stream is closed, so NotAfter, Subject and
                ' Thumbprint stay available after the connection is gone.
                retcert = New X509Certificate2(sslStream.RemoteCertificate)

                sslStream.Close()
                TCPClient1.Close()

                If Not IsNothing(_Stopwatch) Then
                    _Stopwatch.Stop()
                    certificateInfo.ResponseTime = _Stopwatch.ElapsedMilliseconds
                End If


                If Not IsNothing(retcert) Then
                    certificateInfo.Cert = retcert
                    certificateInfo.Status = True
                    certificateInfo.StatusMessage = "Succesfully returned Certificate"
                    certificateInfo.Description = "Success"
                Else
                    certificateInfo.Status = False
                    certificateInfo.StatusMessage = "Failed no certificate available"
                    certificateInfo.Description = "Failed"

                End If

                ' Returning inside Using disposes the TcpClient on the way out.
                Return certificateInfo

            End Using

        Catch ex As Exception

            ' The outer handler catches everything else, such as a Uri that fails to parse.
            ' Description is left unset on this path.
            certificateInfo.Status = False
            certificateInfo.StatusMessage = ex.Message.ToString


            If Not IsNothing(_Stopwatch) Then
                _Stopwatch.Stop()
                certificateInfo.ResponseTime = _Stopwatch.ElapsedMilliseconds
            End If

            Return certificateInfo

        End Try

    End Function

    ''' <summary>
    ''' Turns getCertificate's result into SNMP_Data. Value holds the whole days until the
    ''' certificate's NotAfter, and Timeout defaults to 10000 ms.
    ''' </summary>
    Public Function CheckCertificateExpiry(ByVal URL As String, Optional ByVal Port As Integer = 443, Optional ByVal Username As String = "", Optional ByVal Password As String = "", Optional ByVal Domain As String = "", Optional ByVal Timeout As Integer = 10000) As PelbeVel.SNMP_Data

        Dim returndata As PelbeVel.SNMP_Data
        Dim respData As New PelbeVel.SNMP_Data

        Dim certificate As ReturnCertificateClass

        Try

            If Not String.IsNullOrEmpty(URL) Then

                certificate = networkMonitors.getCertificate(URL, Port, Timeout)

                If Not IsNothing(certificate) Then

                    If certificate.Status Then

                        Dim daysLeftToExpiry As Long = 0
                        If Not IsNothing(certificate.Cert) Then
                            ' DateDiff counts days from now until NotAfter. For example, a
                            ' certificate expiring 45 days from now gives 45, and the number turns
                            ' negative once expiry has passed.
                            daysLeftToExpiry = DateDiff(DateInterval.Day, Date.Now, certificate.Cert.NotAfter)
                        End If

                        respData.Status = True

                        ' For example, the result could be "Expire in 45 Days, myhost, " followed
                        ' by the certificate's hex thumbprint, where the common name comes from
                        ' getCommonName in lower case.
                        respData.StatusText = "Expire in " & daysLeftToExpiry & " Days, " & getCommonName(certificate.Cert.Subject) & ", " & certificate.Cert.Thumbprint
                        respData.ResponseTime = certificate.ResponseTime
                        respData.DataLoss = 0
                        respData.MonitorStatus = True
                        respData.DataType = "Integer"
                        respData.Value = daysLeftToExpiry

                        returndata = respData

                    Else

                        ' getCertificate sets Cert only on its success path, so here
                        ' daysLeftToExpiry normally stays 0, and StatusText carries
                        ' getCertificate's failure message.
                        Dim daysLeftToExpiry As Long = 0
                        If Not IsNothing(certificate.Cert) Then
                            daysLeftToExpiry = DateDiff(DateInterval.Day, Date.Now, certificate.Cert.NotAfter)
                        End If

                        respData.Status = False
                        respData.StatusText = certificate.StatusMessage
                        respData.ResponseTime = certificate.ResponseTime
                        respData.DataLoss = 100
                        respData.MonitorStatus = False
                        respData.DataType = "Integer"
                        respData.Value = daysLeftToExpiry
                        returndata = respData

                    End If

                Else

                    respData.Status = False
                    respData.StatusText = "Failed to run CheckCertificateExpiry Monitor"
                    respData.ResponseTime = 0
                    respData.DataLoss = 100
                    respData.MonitorStatus = False
                    respData.DataType = "Integer"
                    respData.Value = 0
                    returndata = respData

                End If

            Else

                respData.Status = False
                respData.StatusText = "No URL defined for Certificate Expiry Monitor, please edit monitor settings."
                respData.ResponseTime = 0
                respData.DataLoss = 100
                respData.MonitorStatus = False
                respData.DataType = "Integer"
                respData.Value = 0
                returndata = respData

            End If

        Catch ex As Exception

            ' Only Status and StatusText are set here. DataLoss, Value and the other fields keep
            ' their defaults.
            respData.Status = False
            respData.StatusText = "Failed to Check Certificate Expiry"
            returndata = respData

        End Try

        Return returndata

    End Function

    ''' <summary>
    ''' Splits the subject on commas and returns the part after "cn=" from the last segment
    ''' containing it, lower-cased. For example, "CN=MyHost, O=Org" gives "myhost". Segments after
    ''' the first keep their leading space, so "O=Org, CN=MyHost" gives " myhost". An empty subject,
    ''' or one without cn=, gives "".
    ''' </summary>
    Public Function getCommonName(ByVal Subject As String) As String

        Dim returnVal As String = "" ' default value

        Try
            If Not String.IsNullOrEmpty(Subject) Then

                Dim SubjectSplit() As String = Split(Subject, ",")
                For Each splitVal As String In SubjectSplit
                    If splitVal.ToLower.Contains("cn=") Then
                        returnVal = splitVal.ToLower.Replace("cn=", "")
                    End If
                Next
            End If
        Catch ex As Exception
            Return "No Common Name found"
        End Try

        Return returnVal

    End Function

    ''' <summary>
    ''' Sends one ICMP echo with a timeout in milliseconds. RTT and Buffer are filled only on
    ''' Success. Any other status, such as TimedOut or DestinationHostUnreachable, gives Status
    ''' False with the status name as text. An exception, for example from an unresolvable name,
    ''' gives Status False with StatusText left unset.
    ''' </summary>
    Public Function PingDevice(ByVal device As String, ByVal timeout As Integer) As PelbeVel.PingReplyStatus

        Dim replyData As New PingReplyStatus
        Dim newPing As Net.NetworkInformation.Ping = New Net.NetworkInformation.Ping
        Dim pingReply As Net.NetworkInformation.PingReply

        Try


            pingReply = newPing.Send(device, timeout)

            If pingReply.Status = Net.NetworkInformation.IPStatus.Success Then

                replyData.RTT = pingReply.RoundtripTime
                replyData.Status = True
                replyData.StatusText = pingReply.Status.ToString
                replyData.Buffer = pingReply.Buffer

                Return replyData

            ElseIf pingReply.Status = Net.NetworkInformation.IPStatus.TimedOut Then

                replyData.Status = False
                replyData.StatusText = pingReply.Status.ToString

                Return replyData

            Else

                replyData.Status = False
                replyData.StatusText = pingReply.Status.ToString

                Return replyData

            End If

        Catch ex As Exception

            replyData.Status = False
            Return replyData

        Finally

            ' Finally runs after the return value is taken, so clearing replyData does not affect
            ' the caller. Dispose releases the Ping on every path.
            newPing.Dispose()
            newPing = Nothing
            replyData = Nothing
            pingReply = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sends a GET request, reads the whole body and, for a 200 response with a non-empty body,
    ''' passes it and JsonPath to ReadJsonData. The measured time is then stored in ResponseTime.
    ''' Unlike HTTPTest, ResponseTime here includes downloading the body.
    ''' </summary>
    Public Function HTTPQueryJson(ByVal Protocol As PelbeVel.WebProtocols, ByVal URL As String, ByVal Timeout As Integer, Optional Username As String = "", Optional Password As String = "", Optional Domain As String = "", Optional JsonPath As String = "") As PelbeVel.SNMP_Data
        Dim returndata As PelbeVel.SNMP_Data
        Dim respData As New PelbeVel.SNMP_Data()
        Dim response As HttpWebResponse
        Dim URLWithProtocol = ""

        Dim _Stopwatch As New Stopwatch
        Dim networkCred As System.Net.NetworkCredential
        Dim MyStream As Stream
        Dim sRdr As StreamReader
        Dim result As String
        Dim httpreq As HttpWebRequest

        Try
            Dim Proto = ""
            Dim requestUri As Uri

            ' The Uri built with a lower-case scheme is what gets requested. Proto and
            ' URLWithProtocol only feed the console message. An unknown Protocol leaves requestUri
            ' as Nothing, so Create throws into the general handler.
            Select Case Protocol

                Case PelbeVel.WebProtocols.HTTP
                    Proto = "HTTP://"
                    requestUri = New Uri("http://" & URL)
                Case PelbeVel.WebProtocols.HTTPS
                    Proto = "HTTPS://"
                    requestUri = New Uri("https://" & URL)

            End Select

            URLWithProtocol = Proto & URL

            httpreq = HttpWebRequest.Create(requestUri)

            'Add username and password if entered correctly
            If String.IsNullOrEmpty(Username) = False Then
                networkCred = New Net.NetworkCredential(Username, Password, Domain)
                httpreq.Credentials = networkCred
            End If
            'Add Agent to fake browser
            httpreq.UserAgent = "Mozilla/4.0 (compatible; MSIE 8.0; Windows NT 6.0; Trident/4.0)"
            httpreq.KeepAlive = True
            'Add Cookie container to store session info
            Dim cookieMonster1 As New Net.CookieContainer ' Required for sensored apps
            httpreq.CookieContainer = cookieMonster1

            'Set Headers
            httpreq.Headers.Set("Pragma", "no-cache")
            httpreq.Timeout = Timeout
            httpreq.Method = "GET"

            _Stopwatch.Reset()
            _Stopwatch.Start()

            ' Non-success statuses, timeouts and lookup failures throw a WebException here.
            response = httpreq.GetResponse()

            MyStream = response.GetResponseStream()
            sRdr = New StreamReader(MyStream)
            ' The body is read to the end before the clock stops, so a large response increases
            ' ResponseTime.
            result = sRdr.ReadToEnd()

            _Stopwatch.Stop()
            Dim responseTime As System.TimeSpan
            responseTime = New TimeSpan()
            responseTime = _Stopwatch.Elapsed
            Dim WebresponseTime As Long
            WebresponseTime = responseTime.TotalMilliseconds()
            _Stopwatch = Nothing

            response.Close()

            Dim responseHeaders As Net.WebHeaderCollection
            Dim statusCode As HttpStatusCode

            responseHeaders = response.Headers
            statusCode = response.StatusCode

            ' Only 200 sends the body to ReadJsonData. Any other success code, such as 204, or an
            ' empty body leaves the fresh respData with only ResponseTime filled in.
            Select Case (statusCode)
                Case HttpStatusCode.OK
                    If Not String.IsNullOrEmpty(result) Then
                        ' ReadJsonData returns a new object whose ResponseTime is 0. The
                        ' assignment below overwrites that with the measured time.
                        respData = ReadJsonData(result, JsonPath)
                    End If
                    Exit Select
            End Select


            respData.ResponseTime = WebresponseTime
            returndata = respData

        Catch ex As Net.WebException

            Dim toRet As Net.HttpStatusCode
            Dim scCode As Integer
            Dim duration As Long = 0

            If ex.Status = WebExceptionStatus.ProtocolError Then
                toRet = CType(ex.Response, HttpWebResponse).StatusCode
                ex.Response.Close()
                scCode = toRet.GetHashCode()
            End If

            If Not IsNothing(_Stopwatch) Then
                Dim responseTime As System.TimeSpan
                responseTime = New TimeSpan()
                responseTime = _Stopwatch.Elapsed
                duration = responseTime.TotalMilliseconds()
            End If

            respData.DataType = "Integer"
            respData.StatusText = ex.Message.ToString()
            respData.DataLoss = 100
            ' Status is False here, whereas HTTPTest's matching handler keeps it True.
            respData.Status = False
            respData.ResponseTime = duration
            respData.Value = scCode
            returndata = respData

        Catch ex As Exception
            Console.WriteLine("Error in HTTPQueryJson " & ex.Message)
            Console.WriteLine("Failed to connect to " & URLWithProtocol)
            respData.DataType = "Integer"
            respData.StatusText = ex.Message.ToString()
            respData.DataLoss = 100
            respData.Status = False
            respData.ResponseTime = 0
            respData.Value = 0
            returndata = respData

        Finally
            ' Clean up. 
            If Not IsNothing(sRdr) Then sRdr.Close()
            ' Finally runs on every path. Closing the reader also closes the response stream, and
            ' then the response itself is closed.
            If Not IsNothing(response) Then response.Close()
            MyStream = Nothing
            sRdr = Nothing
            result = Nothing
            httpreq = Nothing
            response = Nothing
            _Stopwatch = Nothing

        End Try

        Return returndata

    End Function

    ''' <summary>
    ''' Parses JsonData as a JSON object and selects one token by JsonPath with Json.NET's
    ''' SelectToken. Boolean, Date, Float, Integer and String tokens are mapped to DataType and
    ''' Value with DataLoss 0. Status is True on every path, including parse errors, so failures
    ''' show only as DataLoss 100 plus StatusText. For example, {"disk":{"free":42}} with path
    ''' "disk.free" gives DataType "Integer" and Value 42.
    ''' </summary>
    Public Function ReadJsonData(ByVal JsonData As String, ByVal JsonPath As String) As PelbeVel.SNMP_Data

        Dim respData As New PelbeVel.SNMP_Data()

        Try


            ' A top-level JSON array or invalid text makes Parse throw into the handler.
            Dim jsonObject As JObject = JObject.Parse(JsonData)

            'build Json updates 
            Dim jsonupdate As JToken = jsonObject.SelectToken(JsonPath) 'Single (json)

            If Not IsNothing(jsonupdate) Then

                ' Cases with no body, such as Null, Object or Guid, simply end the Select and
                ' reach the "Unsupported data type" result below. For example, a null value gives
                ' "Unsupported data type Null".
                Select Case jsonupdate.Type

                    Case Newtonsoft.Json.Linq.JTokenType.Boolean

                        respData.DataType = "Boolean"
                        respData.DataLoss = 0
                        respData.Status = True
                        respData.ResponseTime = 0
                        respData.Value = CBool(jsonupdate)
                        respData.StatusText = "OK"
                        Return respData

                    Case Newtonsoft.Json.Linq.JTokenType.Bytes

                    Case Newtonsoft.Json.Linq.JTokenType.Comment

                    Case Newtonsoft.Json.Linq.JTokenType.Date

                        respData.DataType = "Date"
                        respData.DataLoss = 0
                        respData.Status = True
                        respData.ResponseTime = 0
                        respData.Value = CDate(jsonupdate)
                        respData.StatusText = "OK"
                        Return respData

                    Case Newtonsoft.Json.Linq.JTokenType.Float

                        ' A Float is labelled "Integer", but Value keeps the Double, e.g. 3.75.
                        respData.DataType = "Integer"
                        respData.DataLoss = 0
                        respData.Status = True
                        respData.ResponseTime = 0
                        respData.Value = CDbl(jsonupdate)
                        respData.StatusText = "OK"
                        Return respData

                    Case Newtonsoft.Json.Linq.JTokenType.Guid

                    Case Newtonsoft.Json.Linq.JTokenType.Integer

                        respData.DataType = "Integer"
                        respData.DataLoss = 0
                        respData.Status = True
                        respData.ResponseTime = 0
                        ' CInt throws for integers outside the Int32 range, such as 3000000000,
                        ' and that case ends in the handler's "No data found" text.
                        respData.Value = CInt(jsonupdate)
                        respData.StatusText = "OK"
                        Return respData

                    Case Newtonsoft.Json.Linq.JTokenType.None

                    Case Newtonsoft.Json.Linq.JTokenType.Null

                    Case Newtonsoft.Json.Linq.JTokenType.Object

                    Case Newtonsoft.Json.Linq.JTokenType.Property

                    Case Newtonsoft.Json.Linq.JTokenType.Raw

                    Case Newtonsoft.Json.Linq.JTokenType.String

                        respData.DataType = "String"
                        respData.DataLoss = 0
                        respData.Status = True
                        respData.ResponseTime = 0
                        respData.Value = CStr(jsonupdate)
                        respData.StatusText = "OK"
                        Return respData


                    Case Newtonsoft.Json.Linq.JTokenType.TimeSpan

                    Case Newtonsoft.Json.Linq.JTokenType.Uri

                    Case Newtonsoft.Json.Linq.JTokenType.Undefined

                End Select

                respData.DataType = "String"
                respData.DataLoss = 100
                respData.Status = True
                respData.ResponseTime = 0
                respData.StatusText = "Unsupported data type " & jsonupdate.Type.ToString()
                Return respData

            Else

                respData.DataType = "String"
                respData.DataLoss = 100
                respData.Status = True
                respData.ResponseTime = 0
                respData.StatusText = "No data found"
                Return respData

            End If

        Catch ex As Exception

            'UNABLE TO READ JSON
            respData.DataType = "String"
            ' Unreadable JSON or a failing conversion is reported with DataLoss 100, the exception
            ' message appended to StatusText, and Status still True.
            respData.DataLoss = 100
            respData.Status = True
            respData.ResponseTime = 0
            respData.StatusText = "No data found " & ex.Message.ToString()
            Return respData

        End Try

    End Function

End Module
