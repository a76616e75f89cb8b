''' <summary>
''' Keeps one connection to a VMware vCenter or ESXi host, described by Infrastructure, and runs
''' background work against it on three thread-pool timers. InitialiseConnection looks up the
''' credential, builds a new VMwareAgent for the infrastructure type, logs in and stores the login
''' result in _ConnectionState. The connection-state timer refreshes that flag from
''' vmAgent.isConnected. The two discovery timers call into VirtualInfrastructureConnections only
''' while the flag is True and Infrastructure is enabled. The timers start running at construction
''' and do nothing until both Infrastructure and vmAgent are set.
''' </summary>
Public Class vmInfrastructureConnection

    Public Infrastructure As PelbeVel.vmInfrastructureConfiguration
    Public vmAgent As nsvmware.VMwareAgent

    Public ReadOnly Property ConnectionState As Boolean
        Get
            ConnectionState = _ConnectionState
        End Get
    End Property
    ''' <summary>
    ''' InitialiseConnection and the connection-state timer callback write this flag, and the
    ''' discovery callbacks read it. It keeps its last value whenever the refresh is skipped.
    ''' </summary>
    Private _ConnectionState As Boolean

    ''' <summary>
    ''' Holds the credential last fetched by InitialiseConnection. It is fetched again even when the
    ''' infrastructure is disabled.
    ''' </summary>
    Private _Credential As PelbeVel.DeviceCredential

    Private ConnectionStateTimer As Threading.Timer
    Private ConnectionDiscoveryTimer As Threading.Timer
    Private SnapshotDiscoveryTimer As Threading.Timer

    Private _ConnectionStateInterval As Long = 120000

    Public Property ConnectionStateInterval As Long
        Get
            ConnectionStateInterval = _ConnectionStateInterval
        End Get
        Set(value As Long)
            ' Values under one minute are dropped without error, so setting 30000 leaves the
            ' period at 120000. A valid value also restarts the schedule: setting 180000 makes the
            ' next check one minute after the change, then every three minutes.
            If value < 60000 Then
                Exit Property
            Else
                _ConnectionStateInterval = value
                If Not IsNothing(ConnectionStateTimer) Then
                    ConnectionStateTimer.Change(CLng(New TimeSpan(0, 1, 0).TotalMilliseconds), _ConnectionStateInterval)
                End If
            End If
        End Set
    End Property

    Private _DiscoveryInterval As Long = 300000

    Public Property DiscoveryInterval As Long
        Get
            DiscoveryInterval = _DiscoveryInterval
        End Get
        Set(value As Long)
            ' Uses the same one-minute floor as ConnectionStateInterval. A valid change puts the
            ' next discovery two minutes away before the new period applies.
            If value < 60000 Then
                Exit Property
            Else
                _DiscoveryInterval = value
                If Not IsNothing(ConnectionDiscoveryTimer) Then
                    ConnectionDiscoveryTimer.Change(CLng(New TimeSpan(0, 2, 0).TotalMilliseconds), _DiscoveryInterval)
                End If
            End If
        End Set
    End Property

    Private _SnapshotDiscoveryInterval As Long = 900000

    Public Property SnapshotDiscoveryInterval As Long
        Get
            SnapshotDiscoveryInterval = _SnapshotDiscoveryInterval
        End Get
        Set(value As Long)
            ' Same rule as DiscoveryInterval, with a default of 900000 ms, which is fifteen
            ' minutes.
            If value < 60000 Then
                Exit Property
            Else
                _SnapshotDiscoveryInterval = value
                If Not IsNothing(SnapshotDiscoveryTimer) Then
                    SnapshotDiscoveryTimer.Change(CLng(New TimeSpan(0, 2, 0).TotalMilliseconds), _SnapshotDiscoveryInterval)
                End If
            End If
        End Set
    End Property


    Public Sub New()
        Try

            ' The callbacks take no parameters, so VB's relaxed delegate conversion binds them to
            ' TimerCallback. They never see the VariantType.Null state argument passed below.
            Dim ConnectionStateTimerDelegate As New System.Threading.TimerCallback(AddressOf CheckConnectionToVirtualInfrastructure)
            ' Each timer starts here with its default period of 2, 5 or 15 minutes. Setting an
            ' interval property later changes the period of the timer that already exists.
            ConnectionStateTimer = New System.Threading.Timer(ConnectionStateTimerDelegate, VariantType.Null, CLng(New TimeSpan(0, 1, 0).TotalMilliseconds), ConnectionStateInterval)

            Dim ConnectionDiscovertTimerDelegate As New System.Threading.TimerCallback(AddressOf DiscoveryVirtualInfrastructure)
            ' Discovery first fires two minutes after construction, one minute after the first
            ' connection-state check.
            ConnectionDiscoveryTimer = New System.Threading.Timer(ConnectionDiscovertTimerDelegate, VariantType.Null, CLng(New TimeSpan(0, 2, 0).TotalMilliseconds), DiscoveryInterval)

            Dim SnapshotDiscoveryTimerDelegate As New System.Threading.TimerCallback(AddressOf SnapshotDiscoveryVirtualInfrastructure)
            SnapshotDiscoveryTimer = New System.Threading.Timer(SnapshotDiscoveryTimerDelegate, VariantType.Null, CLng(New TimeSpan(0, 2, 0).TotalMilliseconds), SnapshotDiscoveryInterval)

        Catch ex As Exception

        End Try
    End Sub

    Private Sub CheckConnectionToVirtualInfrastructure()
        Try
            ' The flag is refreshed only when an infrastructure is present, enabled and has an
            ' agent. Otherwise it stays as it was.
            If Not IsNothing(Infrastructure) Then
                If Infrastructure.Enabled Then
                    If Not IsNothing(vmAgent) Then
                        _ConnectionState = vmAgent.isConnected
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub DiscoveryVirtualInfrastructure()
        Try
            If Not IsNothing(Infrastructure) Then
                If Infrastructure.Enabled Then
                    If Not IsNothing(vmAgent) Then
                        ' Discovery trusts the stored flag rather than asking the agent. After a
                        ' drop it can keep running for up to one ConnectionStateInterval until the
                        ' next check clears the flag.
                        If _ConnectionState Then
                            Call VirtualInfrastructureConnections.vmInfrastructure_DiscoverVirtualResourcesFromConnection(Infrastructure.vmInfrastructureID)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub SnapshotDiscoveryVirtualInfrastructure()
        Try
            If Not IsNothing(Infrastructure) Then
                If Infrastructure.Enabled Then
                    If Not IsNothing(vmAgent) Then
                        If _ConnectionState Then
                            Call VirtualInfrastructureConnections.vmInfrastructure_DiscoverVirtualResourcesFromConnectionGuestSnapshots(Infrastructure.vmInfrastructureID)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Function InitialiseConnection() As PelbeVel.VMActionResult
        Dim theResult As New PelbeVel.VMActionResult

        Try

            ' If Infrastructure is Nothing, this line throws and the Catch returns Status False
            ' with the exception message.
            If Infrastructure.Enabled Then

                If Not String.IsNullOrEmpty(Infrastructure.vmCredentialID) Then

                    If Not IsNothing(vmAgent) Then

                        ' Any open session is closed first, and the Disconnect result is ignored.
                        ' The agent is then replaced by a new one for the VirtualCenter and ESXi
                        ' types.
                        If vmAgent.isConnected Then
                            If vmAgent.Disconnect Then

                            End If
                        End If

                        _Credential = ServerDBlog.GetDeviceCredential(Infrastructure.vmCredentialID)

                        If Not IsNothing(_Credential) Then

                            ' For a type that matches neither case, vmAgent keeps the existing
                            ' agent and Login runs on it.
                            Select Case Infrastructure.vmInfrastructureType

                                Case PelbeVel.vmInfrastructureType.VMwareVirtualCenter

                                    vmAgent = New nsvmware.VMwareAgent(nsvmware.VMwareAgent.VMwareSessionType.VirtualCenter)

                                Case PelbeVel.vmInfrastructureType.VMwareESXi

                                    vmAgent = New nsvmware.VMwareAgent(nsvmware.VMwareAgent.VMwareSessionType.ESXi)

                            End Select

                            ' The login result becomes the flag that gates both discovery timers.
                            _ConnectionState = vmAgent.Login(Infrastructure.Hostname, _Credential)

                            If Not _ConnectionState Then
                                theResult.Status = False
                                theResult.StatusText = "Failed to Initialize Virtual Infrastructure Connection " & Infrastructure.Description
                            Else
                                theResult.Status = True
                                theResult.StatusText = "Successfully Initialized connection to Virtual Infrastructure " & Infrastructure.Description
                            End If

                        Else
                            theResult.Status = False
                            theResult.StatusText = "Failed to get Credentials for Virtual Infrastructure Connection " & Infrastructure.Description
                        End If
                    Else

                        ' Follows the same steps as the branch above, with no earlier session to
                        ' close.
                        _Credential = ServerDBlog.GetDeviceCredential(Infrastructure.vmCredentialID)

                        If Not IsNothing(_Credential) Then

                            ' With no agent yet, a type that matches neither case leaves vmAgent
                            ' Nothing. Login then throws, and the Catch reports it.
                            Select Case Infrastructure.vmInfrastructureType

                                Case PelbeVel.vmInfrastructureType.VMwareVirtualCenter

                                    vmAgent = New nsvmware.VMwareAgent(nsvmware.VMwareAgent.VMwareSessionType.VirtualCenter)

                                Case PelbeVel.vmInfrastructureType.VMwareESXi

                                    vmAgent = New nsvmware.VMwareAgent(nsvmware.VMwareAgent.VMwareSessionType.ESXi)

                            End Select

                            _ConnectionState = vmAgent.Login(Infrastructure.Hostname, _Credential)

                            If Not _ConnectionState Then
                                theResult.Status = False
                                theResult.StatusText = "Failed to Initialize Virtual Infrastructure Connection " & Infrastructure.Description
                            Else
                                theResult.Status = True
                                theResult.StatusText = "Successfully Initialized connection to Virtual Infrastructure " & Infrastructure.Description
                            End If

                        Else
                            theResult.Status = False
                            theResult.StatusText = "Failed to get Credentials for Virtual Infrastructure Connection " & Infrastructure.Description
                        End If
                    End If
                Else
                    theResult.Status = False
                    ' A blank credential ID stops the login before any agent is touched.
                    theResult.StatusText = "No Credentials supplied for Virtual Infrastructure Connection " & Infrastructure.Description
                End If
            Else
                ' A disabled infrastructure closes any open session but leaves _ConnectionState
                ' unchanged. Every timer callback checks Enabled first, so no discovery runs.
                If Not IsNothing(vmAgent) Then
                    If vmAgent.isConnected Then
                        If vmAgent.Disconnect Then

                        End If
                    End If
                End If

                If Not String.IsNullOrEmpty(Infrastructure.vmCredentialID) Then
                    _Credential = ServerDBlog.GetDeviceCredential(Infrastructure.vmCredentialID)
                End If
            End If

            ' On the disabled path, theResult is returned without Status or StatusText being set.
            InitialiseConnection = theResult

        Catch ex As Exception
            ' Any failure, including a throwing credential lookup or Login, clears the flag.
            ' Discovery then stops until a later login succeeds or a connection-state check finds
            ' the agent connected.
            _ConnectionState = False
            theResult.Status = False
            theResult.StatusText = "Error in InitializeConnection " & ex.Message.ToString
            InitialiseConnection = theResult
        End Try

    End Function

    Public Sub StopConnection()
        Try

            If Not IsNothing(vmAgent) Then

            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
