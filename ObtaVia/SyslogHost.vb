' Holds one monitored device's runtime state and exposes it. Most properties read and write a
' shared DeviceConfiguration object; the IP address and uptime are kept in their own fields. Agent
' callbacks refresh availability data only while the device is Available or Unavailable. The SNMP
' write operations pick a route by DeviceConfiguration.NetworkAgentID: when it is empty they call
' snmpClient directly, otherwise they go through the NetworkAgent_ helpers. Each then records a
' successful change in mdDefaults.ServerDBlog and reports the outcome with SendErrorMessage. The
' interval setters retune timers that must already have been created.
Imports PelbeVel
Imports PelbeVel.mdSyslogFunctions
Imports NSWMI
Imports nsvmware


Partial Public Class SyslogHost

    ''' <summary>
    ''' Target address for every direct and agent-routed SNMP call here, and the database key for
    ''' interface updates after conversion with INET_ATON.
    ''' </summary>
    Private mIPAddress As String
    Private mDeviceID As String
    Private EventIdentity As String

    Private OldEventIdentity As String
    Private mDeviceType As String

    ''' <summary>
    ''' Raw uptime value last given to SystemUptime; its setter also derives two DeviceConfiguration
    ''' fields from it.
    ''' </summary>
    Private mSystemUptime As Long


    Private snmplog As logging.LogFile


    Private OldInOctets As Long
    Private OldOutOctets As Long

    Private AvailabilityTimer As Threading.Timer
    Private snmpTimer As Threading.Timer
    Private snmpStatisticsTimer As Threading.Timer
    Private snmpDiscoveryTimer As Threading.Timer
    Private snmpMonitorTimer As Threading.Timer
    Private PIXConnectionStatsTimer As Threading.Timer
    Private MaintenanceTimer As Threading.Timer

    ''' <summary>
    ''' Millisecond periods remembered for the timers above; each interval property stores its value
    ''' here and then applies it to the matching timer.
    ''' </summary>
    Private mSNMPStatisticsTimerInterval As Long
    Private mSNMPDiscoveryTimerInterval As Long
    Private mSNMPTimerInterval As Long
    Private mSNMPMonitorTimerInterval As Long
    Private mPixConnectionStatTimerInterval As Long
    Private mAvailabilityMonitorInterval As Long


    Private OldSNMPSysuptime As Long


    Private SNMPLastMonitorDateTime As DateTime
    Private SNMPLastStatisticsDateTime As Date
    Private SNMPDownSinceDateTime As Date
    Private SNMP_Notavailable As Boolean

    Private WMIAgent As WMIClass
    Private VMAgent As VMwareAgent

    Public Event WriteToErrorLog As WriteToErrorLogEventHandler

    Public Event Realtimeevent As RealtimeeventEventHandler
    Public Event DBwrEvent As DBwrEventEventHandler
    Public Event DBwrAlert As DBwrAlertEventHandler
    Public Event AlertByNotification As AlertByNotificationEventHandler

    Public Event WriteToLog As WriteToLogEventHandler
    Public Event DeviceIPChanged As DeviceIPChangedEventHandler

    ''' <summary>
    ''' PelbeVel.DeviceSettings - Device Internal DeviceID
    ''' </summary>
    Public Property DeviceID() As String
        Get
            ' Like most properties here, this only forwards to DeviceConfiguration, so the value
            ' lives in that shared object and not in this class.
            Return DeviceConfiguration.DeviceID
        End Get

        Set(ByVal value As String)
            DeviceConfiguration.DeviceID = value
        End Set
    End Property
    ''' <summary>
    ''' PelbeVel.DeviceSettings (DNS Hostname)
    ''' </summary>
    Public Property Hostname() As String
        Get
            Return DeviceConfiguration.HostName
        End Get
        Set(ByVal value As String)
            DeviceConfiguration.HostName = value
        End Set
    End Property
    ''' <summary>
    ''' PelbeVel.DeviceSettings 
    ''' </summary>
    Public Property DeviceType() As String
        Get
            Return DeviceConfiguration.DeviceType
        End Get
        Set(ByVal value As String)
            DeviceConfiguration.DeviceType = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the neighbouring properties, the address is kept in mIPAddress, and the SNMP methods
    ''' below read that field directly.
    ''' </summary>
    Public Property IPAddress() As String
        Get
            Return mIPAddress
        End Get
        Set(ByVal value As String)
            mIPAddress = value
        End Set
    End Property
    ''' <summary>
    ''' DeviceConfiguration.AgentVersion
    ''' </summary>
    Public Property AgentVersion() As String
        Get
            Return DeviceConfiguration.AgentVersion
        End Get
        Set(ByVal value As String)
            DeviceConfiguration.AgentVersion = value
        End Set
    End Property
    ''' <summary>
    ''' DeviceConfiguration.Location
    ''' </summary>
    Public Property Location() As String
        Get
            Return DeviceConfiguration.Location
        End Get
        Set(ByVal value As String)
            DeviceConfiguration.Location = value
        End Set
    End Property
    ''' <summary>
    ''' (Read only) Retrieve count of syslogs from a host 
    ''' </summary>
    ''' <returns>count of syslogs (Long)</returns>
    Public ReadOnly Property TotalSyslogCounts() As Long
        Get
            ' If reading the counter throws, the getter ends without a Return, so callers get the
            ' Long default of 0.
            Try
                Return Statistics.mtotalSyslogCounts
            Catch
            End Try
        End Get
    End Property
    ''' <summary>
    ''' (Read Only) Retrieve count of PIXConnectionStats
    ''' </summary>
    ''' <returns>count of PIXConnectionstats(Integer)</returns>
    Public ReadOnly Property TotalPIXConnections() As Integer
        Get
            ' On an exception the getter reaches End Get without a value and yields the Integer
            ' default of 0.
            Try
                Return PIXStats.getConnectionStatsCount
            Catch
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Get the active EventCollection
    ''' </summary>
    ''' <returns>EventActionCollection</returns>
    Public Property ActiveLogMessageEventCollection() As EventActionCollection
        Get
            Try
                Return LogMessageEventCollection
            Catch
            End Try
            Return Nothing
        End Get
        Set(ByVal value As EventActionCollection)

        End Set
    End Property
    Public Property SNMPStatisticsTimerEnabled() As Boolean
        Get
            ' Reports whether the statistics timer object exists, not whether it is currently
            ' firing.
            Return Not IsNothing(snmpStatisticsTimer)
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property
    ''' <summary>
    ''' (Long) Retrieve the Statistics Timer Interval (msec)
    ''' </summary>
    Public Property SNMPStatisticsTimerInterval() As Long
        Get
            Return mSNMPStatisticsTimerInterval
        End Get
        Set(ByVal value As Long)
            mSNMPStatisticsTimerInterval = value
            ' Passing the value as both due time and period restarts the cycle: the next tick
            ' comes one full interval from now. The timer must already exist, because Change is
            ' called on it unconditionally.
            snmpStatisticsTimer.Change(value, value)
        End Set
    End Property
    Public Property SNMPMonitorTimerEnabled() As Boolean
        Get
            Return Not IsNothing(snmpTimer)
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property
    Public Property SNMPMonitorTimerInterval() As Long
        Get
            Return mSNMPTimerInterval
        End Get
        Set(ByVal value As Long)
            mSNMPTimerInterval = value
            ' Drives snmpTimer, not snmpMonitorTimer, and uses mSNMPTimerInterval as its backing
            ' field, the same pair that SNMPMonitorTimerEnabled checks.
            snmpTimer.Change(value, value)
        End Set
    End Property
    Public Property SNMPDiscoveryTimerEnabled() As Boolean
        Get
            Return Not IsNothing(snmpDiscoveryTimer)
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property
    Public Property SNMPDiscoveryTimerInterval() As Long
        Get
            Return mSNMPDiscoveryTimerInterval
        End Get
        Set(ByVal value As Long)
            mSNMPDiscoveryTimerInterval = value
            ' As with the other interval setters, snmpDiscoveryTimer must be non-null before this
            ' property is assigned.
            snmpDiscoveryTimer.Change(value, value)
        End Set
    End Property
    Public Property SNMPObjectID() As String
        Get
            Return DeviceConfiguration.SNMP_SysObjectID
        End Get
        Set(value As String)
            DeviceConfiguration.SNMP_SysObjectID = value
        End Set
    End Property
    Public Property SystemUptime() As Long
        Get
            Return mSystemUptime
        End Get
        Set(ByVal value As Long)
            mSystemUptime = value
            ' The value is treated as seconds for the readable form kept in SNMP_SysUPTime.
            DeviceConfiguration.SNMP_SysUPTime = getPrettyTimeFromSeconds(value)


            ' Stored a hundred times larger than the input; for example, 3600 seconds becomes
            ' 360000 in AvailabilitySysUptime.
            DeviceConfiguration.AvailabilitySysUptime = value * 100

        End Set
    End Property


    Public Property Active() As Boolean
        Get
            Return DeviceConfiguration.Active
        End Get
        Set(ByVal value As Boolean)
            DeviceConfiguration.Active = value

        End Set
    End Property

    Public Property State() As DeviceState
        Get
            Return DeviceConfiguration.State
        End Get
        Set(ByVal value As DeviceState)
            DeviceConfiguration.State = value
        End Set
    End Property
    Public ReadOnly Property MaintenanceScheduledStatus() As Boolean
        Get
            Return DeviceConfiguration.MaintenanceScheduled
        End Get
    End Property
    Public ReadOnly Property MaintenanceScheduledDateTime() As Date
        Get
            Return DeviceConfiguration.MaintenanceScheduledDate
        End Get
    End Property
    Public Property Description() As String
        Get
            Return DeviceConfiguration.Description
        End Get
        Set(ByVal value As String)
            DeviceConfiguration.Description = value
        End Set
    End Property
    Public Property DeviceGroup() As Integer
        Get
            Return DeviceConfiguration.DeviceGroup
        End Get
        Set(ByVal value As Integer)
            DeviceConfiguration.DeviceGroup = value
            ' Unlike the other setters in this class, this one also persists the whole
            ' configuration at once through SaveDeviceConfiguration.
            SaveDeviceConfiguration(DeviceConfiguration)
        End Set
    End Property
    ''' <summary>
    ''' (Read Only) Get the list of Windows Services
    ''' </summary>
    Public ReadOnly Property WindowsServiceInfo() As List(Of WindowsServiceInfo)
        Get
            ' Returns the list last handed to AddWindowsServiceInfo.
            Return mWindowsServiceList
        End Get
    End Property
    ''' <summary>
    ''' Called By I AM agent to update agent response time
    ''' </summary>
    Public Sub AgentResponseTime(ResponseTime As Integer)
        Try

            ' Updates from the agent are ignored in any other state, so a device in another state
            ' keeps its previous round-trip value.
            If DeviceConfiguration.State = DeviceState.Available Or DeviceConfiguration.State = DeviceState.Unavailable Then
                DeviceConfiguration.AvailabilityAvgRTT = ResponseTime
            End If
        Catch ex As Exception

        End Try
    End Sub
    Public Sub AddWindowsServiceInfo(WindowsServiceArray As List(Of WindowsServiceInfo))
        Try
            If DeviceConfiguration.State = DeviceState.Available Or DeviceConfiguration.State = DeviceState.Unavailable Then
                ' Keeps the caller's list object itself, so later changes the caller makes to that
                ' list appear through WindowsServiceInfo.
                mWindowsServiceList = WindowsServiceArray
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Called By I AM agent to update "I am Alive" time
    ''' </summary>
    Public Sub AgentImAlive()
        Try

            If DeviceConfiguration.State = DeviceState.Available Or DeviceConfiguration.State = DeviceState.Unavailable Then
                ' Stamps the current local time as the last successful availability check, but
                ' only in the same two states that AgentResponseTime accepts.
                DeviceConfiguration.AvailabilityLastSuccesFullMonitorDateTime = Date.Now
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Update the Alias of a Cisco Networkinterface
    ''' </summary>
    ''' <param name="IfIndex">Interface Index</param>
    ''' <param name="IfAlias">new Alias</param>
    ''' <returns>SNMP_Data</returns>
    Public Function SNMPUpdateNetworkInterfaceAlias(ByVal IfIndex As Integer, ByVal IfAlias As String) As SNMP_Data
        Try
            Dim Result As SNMP_Data

            ' Both a credential ID and a resolved credential object are required. If either is
            ' missing, control falls through to the "No SNMP Credentials" result built at the end.
            If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialSNMP_ID) Then
                Dim credential As DeviceCredential = DeviceConfiguration.CredentialSNMP

                If Not IsNothing(credential) Then
                    'Get the result
                    If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                        ' Direct route: uses the write community and protocol version from the
                        ' SNMP credential. The agent route instead passes the whole credential and
                        ' its timeout.
                        Result = snmpClient.WriteInterfaceAlias(mIPAddress, credential.CommunityWrite, credential.ProtocolVersion, IfIndex, IfAlias)
                    Else
                        Result = NetworkAgent_WriteInterfaceAlias(DeviceConfiguration.NetworkAgentID, IPAddress, DeviceConfiguration.CredentialSNMP, DeviceConfiguration.CredentialSNMP.Timeout, IfIndex, IfAlias)
                    End If

                    ' A null Result and a failed Result are handled separately: a failed one is
                    ' returned as is with its StatusText logged, while a null one is replaced by a
                    ' new failure object.
                    If Not IsNothing(Result) Then
                        If Result.Status Then
                            ' The database copy of the alias is updated only after the device
                            ' confirms the write.
                            mdDefaults.ServerDBlog.SNMP_UpdateInterfaceAlias(INET_ATON(mIPAddress), IfIndex, IfAlias, 0)
                            mdDefaults.ServerDBlog.SendErrorMessage("SNMPUpdateNetworkInterfaceAlias", "Successfully Updated Network Interface Description - " & mIPAddress & " Interface Index " & IfIndex & " : " & IfAlias)

                            ' Strips one leading dot, and the change is saved back into
                            ' DeviceConfiguration. For example, ".1.3.6.1.4.1.9.1.122" becomes
                            ' "1.3.6.1.4.1.9.1.122", so the prefix test below matches either form.
                            If DeviceConfiguration.SNMP_SysObjectID.StartsWith(".") Then DeviceConfiguration.SNMP_SysObjectID = DeviceConfiguration.SNMP_SysObjectID.Remove(0, 1)
                            ' A running-configuration save is only attempted when the object ID
                            ' starts with this prefix; other devices get just the alias write.
                            If DeviceConfiguration.SNMP_SysObjectID.StartsWith("1.3.6.1.4.1.9.1.") Then
                                ' vendor = Cisco Systems, Inc
                                'Write running config
                                If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                                    ' The direct save call takes both the read and write
                                    ' communities. Whether it succeeds or fails only affects the
                                    ' log message; the alias Result is returned either way.
                                    If snmpClient.CiscoSaveRunningConfig(mIPAddress, credential.CommunityRead, credential.CommunityWrite, credential.ProtocolVersion) Then
                                        'Successfully saved the running Configuration'
                                        mdDefaults.ServerDBlog.SendErrorMessage("SNMPUpdateNetworkInterfaceAlias", "Successfully Written Running Configuration to the device - " & mIPAddress)
                                    Else
                                        mdDefaults.ServerDBlog.SendErrorMessage("SNMPUpdateNetworkInterfaceAlias", "Failed to Write Running Configuration - " & mIPAddress)
                                        'Error
                                    End If
                                Else
                                    If NetworkAgent_CiscoSaveRunningConfig(DeviceConfiguration.NetworkAgentID, mIPAddress, DeviceConfiguration.CredentialSNMP, DeviceConfiguration.CredentialSNMP.Timeout) Then
                                        'Successfully saved the running Configuration'
                                        mdDefaults.ServerDBlog.SendErrorMessage("SNMPUpdateNetworkInterfaceAlias", "Successfully Written Running Configuration to the device - " & mIPAddress)
                                    Else
                                        mdDefaults.ServerDBlog.SendErrorMessage("SNMPUpdateNetworkInterfaceAlias", "Failed to Write Running Configuration - " & mIPAddress)
                                        'Error
                                    End If
                                End If

                            End If

                            ' Returns the device's answer even when saving the running
                            ' configuration failed.
                            Return Result
                        Else
                            mdDefaults.ServerDBlog.SendErrorMessage("SNMPUpdateNetworkInterfaceAlias", "Failed to Update Network Interface Description - " & mIPAddress & " Interface Index " & IfIndex & " : " & Result.StatusText)
                            Return Result
                        End If
                    Else
                        ' Gives callers a failure object with a status text instead of a null when
                        ' the SNMP call produced no result.
                        Result = New SNMP_Data
                        Result.Status = False
                        Result.StatusText = "Failed to Update Network Interface Description"
                        mdDefaults.ServerDBlog.SendErrorMessage("SNMPUpdateNetworkInterfaceAlias", "Failed to Update Network Interface Description - " & mIPAddress & " Interface Index " & IfIndex)
                        Return Result
                    End If
                End If
            End If
            ' Reached when no SNMP credential ID is set or the credential object is null.
            Result = New SNMP_Data
            Result.Status = False
            Result.StatusText = "Failed to Update Network Interface Description - No SNMP Credentials"
            mdDefaults.ServerDBlog.SendErrorMessage("SNMPUpdateNetworkInterfaceAlias", "Failed to Update Network Interface Description - No SNMP Credentials - " & mIPAddress & " Interface Index " & IfIndex)
            Return Result
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("SNMPUpdateNetworkInterfaceAlias", "Failed to Update Network Interface Description - " & mIPAddress & " Interface Index " & IfIndex & " " & ex.Message.ToString)
            ' Any exception, including a null SNMP_SysObjectID during the prefix checks, yields
            ' Nothing, so callers must handle both a null and a Status=False result.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Enable A Network Interface on Networking Devices
    ''' </summary>
    ''' <param name="IfIndex">Interface Index</param>
    ''' <returns>SNMP_Data</returns>
    Public Function SNMPEnableNetworkInterface(ByVal IfIndex As Integer) As SNMP_Data
        Try
            ' Only the resolved credential object is checked here; CredentialSNMP_ID is not.
            If Not IsNothing(DeviceConfiguration.CredentialSNMP) Then

                Dim Result As SNMP_Data

                ' An empty NetworkAgentID means the server talks to the device itself; otherwise
                ' the request goes through the named network agent with the credential's timeout.
                If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                    Result = snmpClient.EnableSNMPInterface(mIPAddress, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion, IfIndex)
                Else
                    Result = NetworkAgent_EnableSNMPInterface(DeviceConfiguration.NetworkAgentID, mIPAddress, DeviceConfiguration.CredentialSNMP, DeviceConfiguration.CredentialSNMP.Timeout, IfIndex)
                End If

                If Not IsNothing(Result) Then
                    If Result.Status Then
                        ' Records admin status 1, the IF-MIB ifAdminStatus value for up, and does
                        ' so only once the device has accepted the change.
                        mdDefaults.ServerDBlog.SNMP_UpdateInterfaceAdminStatus(INET_ATON(mIPAddress), IfIndex, 1, 0)
                        mdDefaults.ServerDBlog.SendErrorMessage("SNMPEnableNetworkInterface", "Successfully Enabled Network Interface - " & mIPAddress & " Interface Index " & IfIndex)
                        Return Result
                    Else
                        mdDefaults.ServerDBlog.SendErrorMessage("SNMPEnableNetworkInterface", "Failed to Enable Network Interface - " & mIPAddress & " Interface Index " & IfIndex & " : " & Result.StatusText)
                        Return Result
                    End If
                Else
                    ' A null answer from either route is turned into a failed SNMP_Data that names
                    ' the interface index.
                    Result = New SNMP_Data
                    Result.Status = False
                    Result.StatusText = "Failed to Enable Network Interface - Interface Index " & IfIndex
                    mdDefaults.ServerDBlog.SendErrorMessage("SNMPEnableNetworkInterface", "Failed to Enable Network Interface - " & mIPAddress & " Interface Index " & IfIndex)
                    Return Result
                End If
            End If
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("SNMPEnableNetworkInterface", "Failed to Enable Network Interface - " & mIPAddress & " Interface Index " & IfIndex & " : " & ex.Message.ToString)
            ' Exceptions are logged with their message and returned as Nothing rather than as a
            ' failure object.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Disable an Network interface On A Networking Device
    ''' </summary>
    ''' <param name="IfIndex">Interface Index</param>
    ''' <returns>SNMP_Data</returns>
    Public Function SNMPDisableNetworkInterface(ByVal IfIndex As Integer) As SNMP_Data
        Try
            If Not IsNothing(DeviceConfiguration.CredentialSNMP) Then
                Dim Result As SNMP_Data
                If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                    Result = snmpClient.DisableSNMPInterface(mIPAddress, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion, IfIndex)
                Else
                    Result = NetworkAgent_DisableSNMPInterface(DeviceConfiguration.NetworkAgentID, mIPAddress, DeviceConfiguration.CredentialSNMP, DeviceConfiguration.CredentialSNMP.Timeout, IfIndex)
                End If

                If Not IsNothing(Result) Then
                    If Result.Status Then
                        ' Stores admin status 2, the IF-MIB ifAdminStatus value for down,
                        ' mirroring the 1 written by SNMPEnableNetworkInterface.
                        mdDefaults.ServerDBlog.SNMP_UpdateInterfaceAdminStatus(INET_ATON(mIPAddress), IfIndex, 2, 0)
                        mdDefaults.ServerDBlog.SendErrorMessage("SNMPDisableNetworkInterface", "Successfully Disabled Network Interface - " & mIPAddress & " Interface Index " & IfIndex)
                        Return Result
                    Else
                        mdDefaults.ServerDBlog.SendErrorMessage("SNMPDisableNetworkInterface", "Failed to Disable Network Interface - " & mIPAddress & " Interface Index " & IfIndex & " : " & Result.StatusText)
                        Return Result
                    End If
                Else
                    ' Same handling as the enable path: a missing answer becomes Status=False with
                    ' a status text naming the index.
                    Result = New SNMP_Data
                    Result.Status = False
                    Result.StatusText = "Failed to Disable Network Interface - Interface Index " & IfIndex
                    mdDefaults.ServerDBlog.SendErrorMessage("SNMPDisableNetworkInterface", "Failed to Disable Network Interface - " & mIPAddress & " Interface Index " & IfIndex)
                    Return Result
                End If
            End If
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("SNMPDisableNetworkInterface", "Failed to Disable Network Interface - " & mIPAddress & " Interface Index " & IfIndex & " : " & ex.Message.ToString)
            ' As in the other SNMP write methods, a thrown exception makes the result Nothing.
            Return Nothing
        End Try
    End Function
End Class
