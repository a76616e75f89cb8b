' Wraps a WMI connection to one Windows machine and runs queries against its root\CIMV2 namespace.
' Credentials come from the constructor, the Credential property or the individual properties.
' WMIConnect turns them into ConnectionOptions and a ManagementScope, and every query method
' reuses that scope, so WMIConnect (called directly or through IsConnected) must succeed before
' querying. Query methods catch their own errors and return DateTime.MinValue, 0, Nothing or an
' error row instead of throwing. WMIConnect and WMIQueryServices also report failures through the
' WMIError event.
Imports System.Management
Imports PelbeVel
Partial Public Class WMIClass
    ''' <summary>
    ''' Built fresh on each WMIConnect call, and the credentials are copied into it at that moment,
    ''' so changing Username, Password or Domain later needs another WMIConnect.
    ''' </summary>
    Private myConnectionOptions As ConnectionOptions
    ''' <summary>
    ''' Shared by every query method; it stays Nothing until WMIConnect reaches the scope
    ''' construction, and Disconnect sets it back to Nothing.
    ''' </summary>
    Private mgmtScope As ManagementScope
    ''' <summary>
    ''' Remembers the last watcher choice so IsConnected can reconnect with the same setting.
    ''' </summary>
    Private _EnableEventlogWathcer As Boolean
#Region "Events"
    Public Event WriteWMIProcessData As WriteWMIProcessDataEventHandler
    Public Event UpdateMonitor As UpdateMonitorEventHandler
    Public Event WriteMonitorData As WriteMonitorDataEventHandler
    ''' <summary>
    ''' Raised in this file with the server name, an error code string, Nothing and a message text.
    ''' </summary>
    Public Event WMIError As WMIErrorEventHandler
    Public Event WMIProcess As WMIProcessEventHandler
    Public Event WMIEventLog As WMIEventLogEventHandler
    Public Event WMIDebug As WMIDebugEventHandler
    Public Event ReturnWMIInOutAllCounters As ReturnWMIInOutAllCountersEventHandler
#End Region
    Public ProcessList As New List(Of ProcessInfo)
    Public _DebugWMI As Boolean
#Region "prop"
    ''' <summary>
    ''' mServer defaults to "." for the local machine; the constructor replaces it only when a
    ''' credential is given, and WMIConnect's local branch resets it to ".".
    ''' </summary>
    Private mUsername As String = "", mPassword As String = "", mDomain As String = "", mServer As String = "."
    Public Property Username() As String
        Get
            Return mUsername
        End Get
        Set(ByVal Value As String)
            mUsername = Value
        End Set
    End Property
    Public Property Password() As String
        Get
            Return mPassword
        End Get
        Set(ByVal Value As String)
            mPassword = Value
        End Set
    End Property
    Public Property Domain() As String
        Get
            Return mDomain
        End Get
        Set(ByVal Value As String)
            mDomain = Value
        End Set
    End Property
    Public Property Server() As String
        Get
            Return mServer
        End Get
        Set(ByVal Value As String)
            mServer = Value
        End Set
    End Property

    Public Property AgentLessEventMonitoring() As Boolean
        Get
            Return _EnableEventlogWathcer
        End Get
        Set(ByVal Value As Boolean)
            _EnableEventlogWathcer = Value
        End Set
    End Property
    ''' <summary>
    ''' Each read queries the remote machine and may open a new connection, so it is not a cheap
    ''' flag check.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            If Not IsNothing(mgmtScope) Then
                ' In VB, Nothing for a DateTime is DateTime.MinValue, which is exactly what
                ' WMIgetLastBootTime returns on any failure, so a failed boot-time query counts as
                ' disconnected.
                If WMIgetLastBootTime() <> Nothing Then
                    Return True
                Else
                    ' Reading this property can reconnect. WMIConnect is called with the stored
                    ' AgentLessEventMonitoring value, so the watcher setting is kept.
                    If WMIConnect(_EnableEventlogWathcer) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Else
                ' A Nothing scope means WMIConnect never got as far as building one, so a
                ' connection is attempted here.
                If WMIConnect(_EnableEventlogWathcer) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property
    Private EventLogTimer As System.Threading.Timer
    Private mCredential As DeviceCredential
    ''' <summary>
    ''' Setting a credential copies its username, password and domain into the fields WMIConnect
    ''' reads; the server is left unchanged, and assigning Nothing keeps the previous values.
    ''' </summary>
    Public Property Credential() As DeviceCredential
        Get
            Return mCredential
        End Get
        Set(value As DeviceCredential)
            mCredential = value
            If Not IsNothing(mCredential) Then
                mUsername = mCredential.Username
                mPassword = mCredential.Password
                mDomain = mCredential.Domain
            End If
        End Set
    End Property
    Public Property DebugWMI() As Boolean
        Get
            Return _DebugWMI
        End Get
        Set(value As Boolean)
            _DebugWMI = value
        End Set
    End Property
    ''' <summary>
    ''' Holds either "No User credentials supplied" or the last connection exception message,
    ''' exposed through LoginStatus.
    ''' </summary>
    Private LastLoginError As String = ""
    Private EventTime As DateTime
    Private SystemEventTime As DateTime
    Private SecurityEventTime As DateTime
    Public ReadOnly Property LoginStatus() As String
        Get
            Return LastLoginError
        End Get
    End Property
    ''' <summary>
    ''' Server is stored only when Credential is not Nothing, so without a credential the target
    ''' stays "." whatever server name is passed. No connection is made here; the watcher flag is
    ''' only remembered for WMIConnect.
    ''' </summary>
    Sub New(ByVal Credential As DeviceCredential, ByVal Server As String, ByVal EnableWMIEventLog As Boolean)
        Try
            mCredential = Credential
            If Not IsNothing(mCredential) Then
                mUsername = mCredential.Username
                mPassword = mCredential.Password
                mDomain = mCredential.Domain
                mServer = Server
            End If
            _EnableEventlogWathcer = EnableWMIEventLog
        Catch ex As Exception

        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Returns True only after the scope reports connected. The watcher flag is stored first, so it
    ''' changes even when the connection then fails.
    ''' </summary>
    Public Function WMIConnect(Optional ByVal EventLogWathcer As Boolean = True) As Boolean
        Try
            _EnableEventlogWathcer = EventLogWathcer
            myConnectionOptions = New ConnectionOptions
            With myConnectionOptions
                ' Packet-level authentication with privileges enabled and a 20-second timeout
                ' (TimeSpan of 0 hours, 0 minutes, 20 seconds).
                .Authentication = AuthenticationLevel.Packet
                .EnablePrivileges = True
                .Timeout = New TimeSpan(0, 0, 20)
                ' Branches are tried in order. A username with a domain uses NTLM with the
                ' upper-cased domain, e.g. "corp" gives "NTLMDOMAIN:CORP". A username without a
                ' domain is accepted only for a remote server. An empty username and password with
                ' domain "." forces the local machine under the caller's identity. Anything else
                ' fails before any scope is created; for example, the default empty domain with no
                ' username lands in the Else branch.
                If Not String.IsNullOrEmpty(mUsername) And Not String.IsNullOrEmpty(mDomain) Then
                    .Username = Username
                    .Password = Password
                    .Authority = "NTLMDOMAIN:" & mDomain.ToUpper
                ElseIf Not String.IsNullOrEmpty(mUsername) And mServer <> "." Then
                    .Username = Username
                    .Password = Password
                ElseIf String.IsNullOrEmpty(mUsername) And String.IsNullOrEmpty(mPassword) And mDomain = "." Then
                    mServer = "."
                Else
                    LastLoginError = "No User credentials supplied"
                    Return False
                End If
            End With
            ' For server "srv01" the path is \\srv01\root\CIMV2; "." addresses the local
            ' namespace.
            mgmtScope = New ManagementScope("\\" & mServer & "\root\CIMV2", myConnectionOptions)
            mgmtScope.Options.Impersonation = ImpersonationLevel.Impersonate
            ' Bad credentials or an unreachable host throw here, which ends in the Catch with the
            ' message kept in LastLoginError.
            mgmtScope.Connect()
            If Not mgmtScope.IsConnected Then
                RaiseEvent WMIError(mServer, "WMI_CONNECT_ERROR", Nothing, "Kunne ikke forbinde sig til " & Server & " Tjek de indtastede data")
                Return False
            End If
            ' The watcher is started only after the connection is confirmed.
            If _EnableEventlogWathcer Then
                StartEventWathcer()
            End If
            Return True
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMICONNECT_ERROR", Nothing, "Error in WMIConnect - Server : " & mServer & " - " & ex.Message)
            LastLoginError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Dropping the scope is the whole disconnect; when mgmtScope is already Nothing, the exception
    ''' from reading IsConnected is swallowed.
    ''' </summary>
    Public Sub Disconnect()
        Try
            If mgmtScope.IsConnected Then
                mgmtScope = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Keeps the LastBootUpTime string of the last Win32_OperatingSystem row and converts it with
    ''' WMIDateStringToDateTime. It returns DateTime.MinValue when there is no row, the value is
    ''' empty or anything throws, and IsConnected relies on that value.
    ''' </summary>
    Public Function WMIgetLastBootTime() As DateTime
        Dim searcher As ManagementObjectSearcher = Nothing
        Dim query As ObjectQuery
        Try
            Dim lastBoot As String = ""
            query = New ObjectQuery("SELECT LastBootUpTime FROM Win32_OperatingSystem")
            searcher = New ManagementObjectSearcher(mgmtScope, query)
            Using results As ManagementObjectCollection = searcher.Get
                For Each mo As ManagementObject In results
                    lastBoot = CStr(mo("LastBootUpTime"))
                Next
            End Using
            If String.IsNullOrEmpty(lastBoot) Then
                Return DateTime.MinValue
            End If
            Return WMIDateStringToDateTime(lastBoot)
        Catch ex As Exception
            Return DateTime.MinValue
        Finally
            query = Nothing
            If Not IsNothing(searcher) Then
                searcher.Dispose()
                searcher = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns the SystemUpTime value of the formatted performance counter class as a Long; upTime
    ''' stays 0 when no instance comes back, and any exception also gives 0.
    ''' </summary>
    Public Function WMIgetSystemUpTime() As Long
        Dim upTime As Long
        Try
            Dim query As New ObjectQuery("Select SystemUpTime From Win32_PerfFormattedData_PerfOS_System")
            Using searcher As New ManagementObjectSearcher(mgmtScope, query)
            For Each mo As ManagementObject In searcher.Get
                upTime = CLng(mo("SystemUpTime"))
            Next
            End Using
            If String.IsNullOrEmpty(CStr(upTime)) Then
                Return 0
            End If
            Return upTime
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Lists only services whose StartMode is Auto and State is Stopped, i.e. set to start
    ''' automatically but not running. Returns an empty list when none match, and Nothing after
    ''' raising WMIError when the query throws.
    ''' </summary>
    Public Function WMIQueryServices() As IList(Of WindowsServiceInfo)
        Try
            Dim query As New ObjectQuery("SELECT DisplayName, Name, StartMode, State FROM Win32_Service WHERE State = 'Stopped' and StartMode = 'Auto'")
            Using searcher As New ManagementObjectSearcher(mgmtScope, query)
            Dim headers As New ArrayList
            Dim fields As New ArrayList
            Dim i As Integer
            Dim services As New List(Of WindowsServiceInfo)
            headers.Add("Service Display Name")
            headers.Add("Service Name")
            headers.Add("Start Mode")
            headers.Add("Service State")
            fields.Add("DisplayName")
            fields.Add("Name")
            fields.Add("StartMode")
            fields.Add("State")
            For Each mo As ManagementObject In searcher.Get
                Dim service As New WindowsServiceInfo
                ' Each selected property name is matched to its WindowsServiceInfo member;
                ' Convert.ToString turns a null WMI value into an empty string.
                For i = 0 To fields.Count - 1
                    Select Case fields(i).ToString
                        Case "DisplayName"
                            service.DisplayName = Convert.ToString(mo(fields(i).ToString))
                        Case "Name"
                            service.Name = Convert.ToString(mo(fields(i).ToString))
                        Case "State"
                            service.State = Convert.ToString(mo(fields(i).ToString))
                        Case "StartMode"
                            service.StartMode = Convert.ToString(mo(fields(i).ToString))
                    End Select
                Next
                services.Add(service)
            Next
            Return services
            End Using
        Catch ex As Exception
            Console.WriteLine("Error in WMIQueryServices " & ex.Message)
            RaiseEvent WMIError(mServer, "WINDOWS_SERVICE_ERROR", Nothing, "Error in WMIQueryServices " & ex.Message)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs any WQL string and flattens the result into one table, "wmitable", with a column per
    ''' property and a row per returned object.
    ''' </summary>
    Public Function WMIQuery(ByVal WMIString As String) As DataSet
        Dim query As ObjectQuery
        Dim ds As New DataSet
        Dim results As ManagementObjectCollection
        Try
            query = New ObjectQuery(WMIString)
            Using searcher As New ManagementObjectSearcher(mgmtScope, query)
            ds.Tables.Add("wmitable")
            results = searcher.Get
            If Not IsNothing(results) Then
                ' Column names come from the first object only because of the Exit For; a
                ' duplicate name throws in Columns.Add and is ignored.
                For Each mo As ManagementObject In results
                    For Each prop As PropertyData In mo.Properties
                        Try
                            ds.Tables(0).Columns.Add(prop.Name)
                        Catch ex As Exception

                        End Try
                    Next
                    Exit For
                Next
                For Each mo As ManagementObject In results
                    Dim row As DataRow = ds.Tables(0).NewRow
                    ' String, UInt16, UInt32 and UInt8 arrays become comma-joined text, null
                    ' values become "", and other values are stored as they are. A property that
                    ' has no matching column or whose value the column rejects is skipped by the
                    ' inner Catch, and the rest of the row is still added.
                    For Each prop As PropertyData In mo.Properties
                        Try
                            If IsNothing(prop.Value) Then
                                row(prop.Name) = ""
                            ElseIf prop.Type = CimType.String Then
                                If prop.IsArray Then
                                    row(prop.Name) = getWMIItemStringArrayToString(CType(prop.Value, String()))
                                Else
                                    row(prop.Name) = prop.Value
                                End If
                            ElseIf prop.Type = CimType.UInt16 Then
                                If prop.IsArray Then
                                    row(prop.Name) = getWMIItemUint16ArrayToString(CType(prop.Value, UShort()))
                                Else
                                    row(prop.Name) = prop.Value
                                End If
                            ElseIf prop.Type = CimType.UInt32 Then
                                If prop.IsArray Then
                                    row(prop.Name) = getWMIItemUint32ArrayToString(CType(prop.Value, UInteger()))
                                Else
                                    row(prop.Name) = prop.Value
                                End If
                            ElseIf prop.Type = CimType.UInt8 Then
                                If prop.IsArray Then
                                    row(prop.Name) = getWMIItemByteArrayToString(CType(prop.Value, Byte()))
                                Else
                                    row(prop.Name) = prop.Value
                                End If
                            Else
                                row(prop.Name) = prop.Value
                            End If
                        Catch ex As Exception

                        End Try
                    Next
                    ds.Tables(0).Rows.Add(row)
                Next
            End If
            Return ds
            End Using
        Catch ex As Exception
            ' On failure the same DataSet comes back with an "Error Message" column and a single
            ' row holding the exception text, so callers get a table rather than an exception.
            Console.WriteLine("Error in WMIQuery " & ex.Message)
            ds.Tables(0).Columns.Add("Error Message")
            Dim errorRow As DataRow = ds.Tables(0).NewRow
            errorRow("Error Message") = ex.Message.ToString
            ds.Tables(0).Rows.Add(errorRow)
            Return ds
        End Try
    End Function
    ''' <summary>
    ''' Joins the elements with commas, e.g. {"a","b"} gives "a,b", and an empty array gives "". A
    ''' Nothing array or a Nothing element throws inside the Try, so the result is "".
    ''' </summary>
    Public Function getWMIItemStringArrayToString(ByVal item As String()) As String
        Dim items As New List(Of String)
        Try
            For i As Integer = 0 To item.Length - 1
                items.Add(item(i).ToString)
            Next
            Return String.Join(",", items)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same comma join for UInteger arrays, e.g. {1,2,3} gives "1,2,3"; a Nothing array gives "".
    ''' WMIQuery calls the Uint32 variant instead.
    ''' </summary>
    Public Function getWMIItemUintArrayToString(ByVal item As UInteger()) As String
        Dim items As New List(Of String)
        Try
            For i As Integer = 0 To item.Length - 1
                items.Add(item(i).ToString)
            Next
            Return String.Join(",", items)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Used by WMIQuery for CimType.UInt16 arrays, with the same comma join and the same ""
    ''' fallback.
    ''' </summary>
    Public Function getWMIItemUint16ArrayToString(ByVal item As UShort()) As String
        Dim items As New List(Of String)
        Try
            For i As Integer = 0 To item.Length - 1
                items.Add(item(i).ToString)
            Next
            Return String.Join(",", items)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Used by WMIQuery for CimType.UInt32 arrays; it gives the same result as
    ''' getWMIItemUintArrayToString.
    ''' </summary>
    Public Function getWMIItemUint32ArrayToString(ByVal item As UInteger()) As String
        Dim items As New List(Of String)
        Try
            For i As Integer = 0 To item.Length - 1
                items.Add(item(i).ToString)
            Next
            Return String.Join(",", items)
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
