Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Channels

Public Module NetworkAgentServiceChannel
    Public Host As System.ServiceModel.ServiceHost


    Public Sub StartNetworkAgentServiceRemoteChannel()
        Try
            'initialize the binding elements
            Dim serverBinding As New CustomBinding()

            'reliable element
            Dim wsBinding As New ReliableSessionBindingElement()
            ' Elements are added in stack order: the reliable session element goes in first
            ' because a CustomBinding needs its transport element to be the last one added.
            wsBinding.MaxPendingChannels = 1000
            serverBinding.Elements.Add(wsBinding)

            Dim tcpb As New TcpTransportBindingElement()

            ' 2147483647 is Int32.MaxValue, which lifts the size limits. In Buffered mode
            ' MaxBufferSize has to match MaxReceivedMessageSize, so both are set together.
            tcpb.MaxReceivedMessageSize = 2147483647
            tcpb.MaxBufferSize = 2147483647
            tcpb.TransferMode = TransferMode.Buffered
            serverBinding.Elements.Add(tcpb)

            'throttle behavior element
            Dim throttle As New ServiceThrottlingBehavior()
            throttle.MaxConcurrentSessions = 10000
            throttle.MaxConcurrentCalls = 10000
            throttle.MaxConcurrentInstances = 10000
            Dim baseAddress As New Uri(String.Format("net.tcp://{0}:{1}", System.Net.Dns.GetHostName, 3898))

            'initialize the host Of the service
            Host = New ServiceHost(GetType(NetworkAgentService), baseAddress)

            'configure the service behavior and open the host
            Try
                Dim sb As New System.ServiceModel.ServiceBehaviorAttribute()
                sb.ConcurrencyMode = Global.System.ServiceModel.ConcurrencyMode.Multiple
                sb.InstanceContextMode = Global.System.ServiceModel.InstanceContextMode.PerCall
                sb.MaxItemsInObjectGraph = 2147483647
                sb.UseSynchronizationContext = False
                ' The cast expects the first description behavior to be the
                ' ServiceBehaviorAttribute. Any other type throws, which skips the inner Catch and
                ' is logged by the outer one. PerCall with Multiple creates a new service instance
                ' for every call, and calls may run in parallel.
                CType(Host.Description.Behaviors(0), System.ServiceModel.ServiceBehaviorAttribute).MaxItemsInObjectGraph = 2147483647
                CType(Host.Description.Behaviors(0), System.ServiceModel.ServiceBehaviorAttribute).InstanceContextMode = System.ServiceModel.InstanceContextMode.PerCall
                CType(Host.Description.Behaviors(0), System.ServiceModel.ServiceBehaviorAttribute).ConcurrencyMode = System.ServiceModel.ConcurrencyMode.Multiple
                CType(Host.Description.Behaviors(0), System.ServiceModel.ServiceBehaviorAttribute).UseSynchronizationContext = False
                CType(Host.Description.Behaviors(0), System.ServiceModel.ServiceBehaviorAttribute).IncludeExceptionDetailInFaults = True
                ' Behaviors and endpoints only take effect when Open runs, so they are all added
                ' before it.
                Host.Description.Behaviors.Add(throttle)
                ' The relative address "NetworkAgentService" is appended to the base address.
                Host.AddServiceEndpoint(GetType(torrafen.Evtelin.Agent.Contracts.IEvtelinNetworkAgent), serverBinding, "NetworkAgentService")
                AddHandler Host.Faulted, AddressOf NetworkAgentHostFaulted
                AddHandler Host.UnknownMessageReceived, AddressOf NetworkAgentHostUnknownRequest
                Host.Open()
            Catch ex As System.ServiceModel.CommunicationException
                ' A host that failed to open may be faulted, and Close would throw in that state,
                ' so Abort is used instead.
                Host.Abort()
                ServerDBlog.SendErrorMessage("NetworkAgentService.StartNetworkAgentServiceChannel ", "Error in StartNetworkAgentServiceChannel : Comm Fault : " & ex.Message)
            End Try
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("NetworkAgentService.StartNetworkAgentServiceChannel ", "Error in StartNetworkAgentServiceChannel : " & ex.Message)
        End Try
    End Sub

    Public Sub CheckHostNetworkAgentStatus()
        Try
            If IsNothing(Host) = False Then

            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Only a fixed text is logged, not the unrecognised message itself. The empty Catch keeps a
    ''' logging failure from propagating back into the host.
    ''' </summary>
    Public Sub NetworkAgentHostUnknownRequest(ByVal sender As Object, ByVal e As System.ServiceModel.UnknownMessageReceivedEventArgs)
        Try
            ServerDBlog.SendErrorMessage("NetworkAgentService.HostUnknownRequest ", "Error in HostUnknownRequest")

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The host cannot be reused once it has faulted. This handler only records the fault.
    ''' </summary>
    Public Sub NetworkAgentHostFaulted(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ServerDBlog.SendErrorMessage("NetworkAgentService.HostFaulted ", "Error in HostFaulted")

        Catch ex As Exception

        End Try
    End Sub


End Module

''' <summary>
''' support object for the agents connecting to the main app
''' </summary>
Public Class NetworkAgentDevice
    Public HostName As String
    Public AgentIP As String
    Public NetworkAgentID As String
    Public UniqeID As String
    Public LoginTime As Date
    Public LastAccess As Date
    Public LastStatus As String
    Public SessionID As String
    ''' <summary>
    ''' Callback channel for calling back to this agent.
    ''' </summary>
    Public _Callback As torrafen.Evtelin.Agent.Contracts.ICallBackEvtelinNetworkAgent
    ''' <summary>
    ''' State and LastStatus are kept as separate fields. LastAccess is separate from LoginTime so
    ''' the time of the latest contact can be tracked apart from the time of login.
    ''' </summary>
    Public State As PelbeVel.AgentState
    Public AgentVersion As String
End Class
