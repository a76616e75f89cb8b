' Service contract a network agent calls on the server to log on, register, read server time,
' connect and forward syslog packets.
Imports System.ServiceModel
Imports PelbeVel

''' <summary>
''' SessionMode.Required keeps a session per agent, and that session's channel carries the
''' ICallBackEvtelinNetworkAgent calls.
''' </summary>
<ServiceContract(SessionMode:=SessionMode.Required, CallbackContract:=GetType(ICallBackEvtelinNetworkAgent))>
Public Interface IEvtelinNetworkAgent

    <OperationContract()>
    Function NetworkAgentLogon(ByVal NetworkAgentID As String, ByVal UniqeID As String, Optional ByVal AgentIP As String = "") As Boolean

    ''' <summary>
    ''' One-way, so the agent gets no reply or fault.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub NetworkAgentConnectFirstTime(ByVal Hostname As String, ByVal IPAddress As String, ByVal UniqeID As String)

    <OperationContract()>
    Function NetworkAgentGetServerTime() As Date

    <OperationContract()>
    Sub NetworkAgentConnect(ByVal NetworkAgentID As String)

    '******************************************
    'Syslog part
    '******************************************

    <OperationContract(IsOneWay:=True)>
    Sub NetworkAgentSendSyslog(NetworkAgentID As String, SyslogData As SyslogPacket)



End Interface
