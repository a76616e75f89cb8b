''' <summary>
''' Tests whether a TCP connection can be opened to a configured host and port within a timeout, and
''' reports the outcome as a PelbeVel.SNMP_Data whose Value is the string "Up" or "Down". Hostname,
''' Port and Timeout come from the three-argument constructor or from the properties. Connect runs
''' its checks in order: the hostname is non-empty, the port lies in 1 to 65535, and the hostname
''' parses as an IP address or resolves through DNS. The first check that fails returns a "Down"
''' result. Otherwise it connects asynchronously with a bounded wait, opens and disposes a stream on
''' the connected socket, and records the elapsed milliseconds. Finally closes the client on every
''' path.
''' </summary>
Public Class TCPConnect
    Private _Hostname As String
    Public Property Hostname() As String
        Get
            Return _Hostname
        End Get
        Set(ByVal value As String)
            _Hostname = value
        End Set
    End Property
    Private _Port As Int32
    Public Property Port() As Int32
        Get
            Return _Port
        End Get
        Set(ByVal value As Int32)
            _Port = value
        End Set
    End Property
    Private _Timeout As Int32
    ''' <summary>
    ''' The setter converts seconds to milliseconds, but the getter returns milliseconds, so setting
    ''' 5 reads back as 5000.
    ''' </summary>
    Public Property Timeout() As Int32
        Get
            Return _Timeout
        End Get
        Set(ByVal value As Int32)
            _Timeout = value * 1000
        End Set
    End Property
    Private _Connected As Boolean
    Private _HostnameIsValid As Boolean
    Private _IPAddressIsValid As Boolean

    ''' <summary>
    ''' With no hostname set, Connect returns the "Down" result from its first check.
    ''' </summary>
    Public Sub New()
        Try
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Timeout is in seconds; 5 becomes 5000 ms for both the receive timeout and the connect wait.
    ''' </summary>
    Public Sub New(Hostname As String, Port As Int32, Timeout As Int32)
        Try
            _Hostname = Hostname
            _Port = Port
            _Timeout = Timeout * 1000
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the first resolved address, or Nothing when the lookup throws or the list is empty
    ''' and indexing it throws.
    ''' </summary>
    Private Function VerifyHostname(Hostname As String) As System.Net.IPAddress
        Try
            'lookup the host name
            Dim ips As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(Hostname)
            Return ips.AddressList(0)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' True only when the text parses as an IP address; the parsed value is not kept.
    ''' </summary>
    Private Function VerifiyIPAddress(IPAddress As String) As Boolean
        Try
            Dim address As String
            address = IPAddress
            Dim parsedAddress As System.Net.IPAddress = Nothing
            Return System.Net.IPAddress.TryParse(address, parsedAddress)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Every result sets DataType to "String". Failures set DataLoss to 100 and Status to False,
    ''' and success sets DataLoss to 0.
    ''' </summary>
    Public Function Connect() As PelbeVel.SNMP_Data
        Dim SNMP_Data As New PelbeVel.SNMP_Data
        Dim TCP As System.Net.Sockets.TcpClient = Nothing
        Dim sw As New Stopwatch
        Dim ts As TimeSpan = New TimeSpan

        Try
            If String.IsNullOrEmpty(_Hostname) = True Then
                SNMP_Data.DataLoss = 100
                SNMP_Data.Status = False
                SNMP_Data.MonitorStatus = False
                SNMP_Data.Value = "Down"
                SNMP_Data.DataType = "String"
                SNMP_Data.StatusText = "No Hostname supplied for the monitor configuration"
                Return SNMP_Data
            End If

            ' This is True for ports outside 1 to 65535.
            If _Port <= 0 Or _Port > 65535 Then
                SNMP_Data.DataLoss = 100
                SNMP_Data.Status = False
                SNMP_Data.MonitorStatus = False
                SNMP_Data.Value = "Down"
                SNMP_Data.DataType = "String"
                SNMP_Data.StatusText = "No Port value is defined. Please define a port between 1 and 65535."
                Return SNMP_Data
            End If

            ' An IP literal skips DNS. For a name, the resolved address only proves resolution
            ' succeeds, since BeginConnect receives _Hostname itself.
            If VerifiyIPAddress(_Hostname) = True Then
                _IPAddressIsValid = True
                _HostnameIsValid = False
            Else
                _IPAddressIsValid = False
                Dim ipaddress As System.Net.IPAddress = VerifyHostname(_Hostname)
                If IsNothing(ipaddress) = False Then
                    _HostnameIsValid = True
                Else
                    _HostnameIsValid = False
                    _IPAddressIsValid = False
                End If
            End If

            If _HostnameIsValid = False And _IPAddressIsValid = False Then
                SNMP_Data.DataLoss = 100
                SNMP_Data.Status = False
                SNMP_Data.MonitorStatus = False
                SNMP_Data.Value = "Down"
                SNMP_Data.DataType = "String"
                SNMP_Data.StatusText = "No valid Hostname or IP Address applied to the monitor"
                Return SNMP_Data
            End If

            ' _Connected is reset only here, after validation, so the catch below reads the state
            ' of this attempt.
            _Connected = False
            TCP = New Net.Sockets.TcpClient()
            TCP.ReceiveTimeout = _Timeout  ' give it a timeout
            ' Reset clears any earlier elapsed time before timing the connect.
            sw.Reset()
            sw.Start()
            Dim ar As IAsyncResult = TCP.BeginConnect(_Hostname, _Port, Nothing, Nothing)
            ' With _Timeout at 0 or less the wait is unbounded. A timed-out wait skips EndConnect,
            ' so Connected stays False and the Down branch runs.
            If ar.AsyncWaitHandle.WaitOne(If(_Timeout > 0, _Timeout, Threading.Timeout.Infinite)) Then
                TCP.EndConnect(ar)
            End If
            If TCP.Connected = True Then
                _Connected = True
                ' The stream is built without socket ownership, so disposing it leaves the socket
                ' open for TCP.Close in Finally. Its creation and disposal fall inside the timed
                ' span.
                Using netstream As Net.Sockets.NetworkStream = New Net.Sockets.NetworkStream(TCP.Client())
                    netstream.ReadTimeout = _Timeout
                    If netstream.CanRead = True Then

                    End If
                End Using
                sw.Stop()
                ts = sw.Elapsed
                SNMP_Data.ResponseTime = CInt(ts.TotalMilliseconds)
                SNMP_Data.DataLoss = 0
                SNMP_Data.Status = True
                SNMP_Data.MonitorStatus = True
                SNMP_Data.Value = "Up"
                SNMP_Data.DataType = "String"
                SNMP_Data.StatusText = "Up"

            Else
                ' After a timeout ResponseTime is left unset, and MonitorStatus stays True, unlike
                ' the validation failures.
                SNMP_Data.DataLoss = 100
                SNMP_Data.Status = False
                SNMP_Data.MonitorStatus = True
                SNMP_Data.Value = "Down"
                SNMP_Data.DataType = "String"
                SNMP_Data.StatusText = "Down"
            End If
            Return SNMP_Data
        Catch ex As Exception
            sw.Stop()
            ts = sw.Elapsed
            If _Connected = True Then
                SNMP_Data.ResponseTime = CInt(ts.TotalMilliseconds)
                SNMP_Data.DataLoss = 0
                SNMP_Data.Status = True
                SNMP_Data.MonitorStatus = True
                SNMP_Data.Value = "Up"
                SNMP_Data.DataType = "String"
                SNMP_Data.StatusText = "Up"
                Return SNMP_Data
            Else
                ' The elapsed time is kept, so a refusal after 12 ms reports ResponseTime 12.
                SNMP_Data.ResponseTime = CInt(ts.TotalMilliseconds)
                SNMP_Data.DataLoss = 100
                SNMP_Data.Status = False
                SNMP_Data.MonitorStatus = True
                SNMP_Data.Value = "Down"
                SNMP_Data.DataType = "String"
                SNMP_Data.StatusText = "Down " & ex.Message.ToString
                Return SNMP_Data
            End If
        Finally
            ' The returned object was captured by Return before Finally runs, so clearing this
            ' local does not reach the caller.
            SNMP_Data = Nothing
            If TCP IsNot Nothing Then TCP.Close()
            TCP = Nothing
            sw = Nothing
        End Try
    End Function
End Class
