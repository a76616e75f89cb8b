' Defines the operations the server can call back on a connected network agent: SNMP get,
' get-next, set and walk, ping and DNS lookups, LDAP and WMI queries, agent version and
' configuration, and syslog binding and log-configuration management. None is marked one-way, so
' each call waits for the agent's reply over the session channel the agent opened through
' IEvtelinNetworkAgent. SNMP, LDAP and WMI operations take a DeviceCredential, and most
' device-facing calls carry a Timeout.
Imports System.ServiceModel
Imports PelbeVel

''' <summary>
''' Callback contract of IEvtelinNetworkAgent; the server invokes these on a connected agent
''' over that agent's session channel.
''' </summary>
Public Interface ICallBackEvtelinNetworkAgent

    <OperationContract()>
    Function NetworkAgentSNMPget(ByVal IPAddress As String, ByVal SNMP_OID As String, ByVal Cred As PelbeVel.DeviceCredential, ByVal Timeout As Integer) As SNMP_Data

    ''' <summary>
    ''' Unlike the other SNMP calls, this one takes no Timeout, and it returns a single
    ''' SNMP_Walk_Data rather than a list.
    ''' </summary>
    <OperationContract()>
    Function NetworkAgentSNMPGetNext(ByVal IPAddress As String, ByVal OID As String, ByVal Cred As PelbeVel.DeviceCredential) As SNMP_Walk_Data

    <OperationContract()>
    Function NetworkAgentSNMPset(ByVal IPAddress As String, ByVal SNMP_Values As List(Of SNMP_Data_Value), ByVal Cred As PelbeVel.DeviceCredential, ByVal Timeout As Integer) As SNMP_Data

    ''' <summary>
    ''' Takes a list of SNMP_Data_Value so several OIDs on one host go in a single callback, with
    ''' the answers returned together as a list.
    ''' </summary>
    <OperationContract()>
    Function NetworkAgentSNMPgetArray(ByVal IPAddress As String, ByVal SNMPValues As List(Of SNMP_Data_Value), ByVal Cred As PelbeVel.DeviceCredential, ByVal Timeout As Integer) As List(Of SNMP_Walk_Data)

    <OperationContract()>
    Function NetworkAgentSNMPgetnextArray(ByVal IPAddress As String, ByVal SNMPValues As List(Of SNMP_Data_Value), ByVal Cred As PelbeVel.DeviceCredential, ByVal Timeout As Integer) As List(Of SNMP_Walk_Data)

    ''' <summary>
    ''' Method is a SNMPWalkMethod value, and the whole walk comes back as one list in one reply.
    ''' </summary>
    <OperationContract()>
    Function NetworkAgentSNMPWalk(ByVal IPAddress As String, ByVal OID As String, ByVal Cred As PelbeVel.DeviceCredential, ByVal Timeout As Integer, ByVal Method As PelbeVel.SNMPWalkMethod) As List(Of SNMP_Walk_Data)

    <OperationContract()>
    Function NetworkAgentGetNetworkAgentVersion() As String

    <OperationContract()>
    Function NetworkAgentGetNetworkAgentConfiguration() As PelbeVel.NetworkAgentConfigurationClass

    <OperationContract()>
    Function NetworkAgentSetNetworkAgentID(ByVal AgentID As String) As Boolean

    <OperationContract()>
    Function NetworkAgentgetDotNetVersions() As List(Of String)

    <OperationContract()>
    Function NetworkAgentAvailabilityPing(ByVal IPAddress As String, ByVal Timeout As Integer, ByVal Retries As Integer) As PelbeVel.SNMP_Data

    <OperationContract()>
    Function NetworkAgentGetDNSName(ByVal IPAddress As String) As String

    <OperationContract()>
    Function NetworkAgentGetIPaddressFromDNS(ByVal DNSName As String) As String

    <OperationContract()>
    Function NetworkAgentPingArp(ByVal IPAddress As String) As PelbeVel.PingReplyStatus

    <OperationContract()>
    Function NetworkAgentPing(ByVal IPAddress As String, ByVal Timeout As Integer) As PelbeVel.PingReplyStatus

    ''' <summary>
    ''' Query, BaseDN and PropertiesToLoad are optional, so a VB caller may pass only host, timeout
    ''' and credential.
    ''' </summary>
    <OperationContract()>
    Function NetworkAgentLdapQuery(ByVal Hostname As String, ByVal Timeout As Integer, ByVal Cred As PelbeVel.DeviceCredential, Optional ByVal Query As String = "", Optional ByVal BaseDN As String = "", Optional ByVal PropertiesToLoad As List(Of String) = Nothing) As LDAPResults

    ''' <summary>
    ''' Although it is a Sub, it is not one-way, so the server's call returns only after the agent
    ''' has handled it.
    ''' </summary>
    <OperationContract()>
    Sub NetworkAgentDisconnect()

    ''' <summary>
    ''' WMI results come back as a DataSet, so the rows cross the channel in tabular form.
    ''' </summary>
    <OperationContract()>
    Function NetworkAgentWMIQuery(ByVal IPAddress As String, ByVal Credential As PelbeVel.DeviceCredential, ByVal WMIQuery As String) As DataSet

    ''' <summary>
    ''' TTL, DontFragment and MTUSize are optional with defaults 128, False and 0, so a caller can
    ''' pass only the address and timeout.
    ''' </summary>
    <OperationContract()>
    Function NetworkAgentPingWithOptions(ByVal IPAddress As String, ByVal Timeout As Integer, Optional ByVal TTL As Integer = 128, Optional DontFragment As Boolean = False, Optional MTUSize As Integer = 0) As PelbeVel.PingReplyStatus

    '******************************************************
    'Syslog part
    '******************************************************


    <OperationContract()>
    Function NetworkAgentStartSyslogServerBinding(ByVal BindingUUID As String) As Boolean

    <OperationContract()>
    Function NetworkAgentStopSyslogServerBinding(ByVal BindingUUID As String) As Boolean

    ''' <summary>
    ''' Add takes the whole SyslogBinding, while the start, stop and remove calls refer to a binding
    ''' only by its UUID string.
    ''' </summary>
    <OperationContract()>
    Function NetworkAgentAddSyslogServerBinding(Binding As SyslogBinding) As Boolean

    <OperationContract()>
    Function NetworkAgentRemoveSyslogServerBinding(BindingUUID As String) As Boolean

    <OperationContract()>
    Function NetworkAgentGetSyslogServerBindingsAsList() As List(Of SyslogBindingInfo)

    <OperationContract()>
    Function NetworkAgentGetSyslogLogConfigurationsAsList() As List(Of SyslogLogConfiguration)

    <OperationContract()>
    Function NetworkAgentAddSyslogLogConfiguration(Logconf As SyslogLogConfiguration) As Boolean

    ''' <summary>
    ''' Removal is passed the whole SyslogLogConfiguration rather than a key, unlike binding
    ''' removal, which uses a UUID.
    ''' </summary>
    <OperationContract()>
    Function NetworkAgentRemoveSyslogLogConfiguration(Logconf As SyslogLogConfiguration) As Boolean

End Interface
