Imports System.ServiceModel


Imports torrafen.Evtelin.Agent.BO
Imports torrafen.Evtelin.Agent.Contracts
Imports torrafen.Evtelin.Agent.Contracts.Classes
Imports PelbeVel
Imports System.Net
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description

Public Module AgentServiceChannel

    ''' <summary>
    ''' Shared ServiceHost for the agent endpoint; assigned on each call to
    ''' StartAgentServiceRemoteChannel and aborted there if setup or Open throws.
    ''' </summary>
    Public Host As ServiceHost
    Public hostAgentCallback As torrafen.Evtelin.Agent.Contracts.ICallBackEvtelinAgent

    Public Sub StartAgentServiceRemoteChannel()
        Try


            Dim myBinding As New CustomBinding()

            Dim reliableSession As New ReliableSessionBindingElement()
            reliableSession.MaxPendingChannels = 1000
            ' Reliable session is added before the transport because a CustomBinding needs its
            ' transport element last in the stack.
            myBinding.Elements.Add(reliableSession)


            Dim prot As New TcpTransportBindingElement


            prot.MaxReceivedMessageSize = Integer.MaxValue
            ' In buffered mode WCF requires MaxBufferSize to equal MaxReceivedMessageSize, so both
            ' are set to Integer.MaxValue.
            prot.MaxBufferSize = Integer.MaxValue
            prot.TransferMode = TransferMode.Buffered
            myBinding.Elements.Add(prot)

            'Create the Throtling behavior
            Dim serviceThrottlingBehavior As New ServiceThrottlingBehavior()
            ' These limits take effect only once the behavior is added to the host description
            ' before Open.
            serviceThrottlingBehavior.MaxConcurrentSessions = 10000
            serviceThrottlingBehavior.MaxConcurrentCalls = 10000
            serviceThrottlingBehavior.MaxConcurrentInstances() = 10000

            ' Clients must reach this machine by its DNS host name on fixed port 3898.
            Dim addr As New Uri([String].Format("net.tcp://{0}:{1}", Dns.GetHostName(), 3898))

            Host = New ServiceHost(GetType(AgentService), addr)


            Try
                Dim TheServiceBehavior As New ServiceBehaviorAttribute()
                TheServiceBehavior.ConcurrencyMode = ConcurrencyMode.Multiple
                TheServiceBehavior.InstanceContextMode = InstanceContextMode.PerCall
                TheServiceBehavior.MaxItemsInObjectGraph = Integer.MaxValue
                TheServiceBehavior.UseSynchronizationContext = False
                TheServiceBehavior.IncludeExceptionDetailInFaults = True


                ' Changes the ServiceBehaviorAttribute taken from the host description, assumed to
                ' be at index 0; if that entry is another behavior type the CType throws and the
                ' inner Catch aborts the host. PerCall gives each call a new AgentService
                ' instance, and with no synchronization context calls run on pool threads.
                CType(Host.Description.Behaviors(0), ServiceBehaviorAttribute).MaxItemsInObjectGraph = Integer.MaxValue
                CType(Host.Description.Behaviors(0), ServiceBehaviorAttribute).InstanceContextMode = InstanceContextMode.PerCall
                CType(Host.Description.Behaviors(0), ServiceBehaviorAttribute).ConcurrencyMode = ConcurrencyMode.Multiple
                CType(Host.Description.Behaviors(0), ServiceBehaviorAttribute).UseSynchronizationContext = False
                CType(Host.Description.Behaviors(0), ServiceBehaviorAttribute).IncludeExceptionDetailInFaults = True


                Host.Description.Behaviors.Add(serviceThrottlingBehavior)

                Host.AddServiceEndpoint(GetType(IEvtelinAgent), myBinding, "AgentService")
                ' Handlers are attached before Open so HostOpening runs during this Open call.
                AddHandler Host.Faulted, AddressOf HostFaulted
                AddHandler Host.UnknownMessageReceived, AddressOf HostUnknownRequest
                AddHandler Host.Opening, AddressOf HostOpening
                Host.Open()
            Catch ex As CommunicationException
                ' CommunicationException is caught ahead of the general Exception clause; in both
                ' cases Abort tears down the partly built host.
                Host.Abort()
                ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("AgentService.StartAgentServiceChannel " & ex.Message, "Error in StartAgentServiceChannel : Comm Fault")
                ServerDBlog.SendErrorMessage("AgentService.StartAgentServiceChannel ", "Error in StartAgentServiceChannel : Comm Fault : " & ex.Message)
            Catch ex As Exception
                Host.Abort()
                ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("AgentService.StartAgentServiceChannel " & ex.Message, "Error in StartAgentServiceChannel")
                ServerDBlog.SendErrorMessage("AgentService.StartAgentServiceChannel ", "Error in StartAgentServiceChannel : " & ex.Message)
            End Try
        Catch ex As Exception
            ' Reached for failures before the host exists, such as binding or DNS errors, so no
            ' Abort is attempted.
            ServerDBlog.SendErrorMessage("AgentService.StartAgentServiceChannel ", "Error in StartAgentServiceChannel : " & ex.Message)
        End Try

    End Sub
    Public Sub HostUnknownRequest(ByVal sender As Object, ByVal e As UnknownMessageReceivedEventArgs)
        Try
            ' Logging errors are swallowed so no exception escapes into WCF's event dispatch.
            ServerDBlog.SendErrorMessage("AgentService.HostUnknownRequest ", "Error in HostUnknownRequest")

        Catch ex As Exception

        End Try

    End Sub

    Public Sub HostFaulted(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ServerDBlog.SendErrorMessage("AgentService.HostFaulted ", "Error in HostFaulted")
        Catch ex As Exception

        End Try
    End Sub
    Public Sub HostOpening(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ServerDBlog.SendErrorMessage("AgentService.HostFaulted ", "Error in HostFaulted")
        Catch ex As Exception

        End Try
    End Sub


End Module
