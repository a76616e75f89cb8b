Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports torrafen.Evtelin.Agent.Contracts
Imports PelbeVel
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' WCF runs one instance of this class per client session, so the instance field holding the
''' callback belongs to a single agent connection. ConcurrencyMode.Multiple lets calls on the same
''' instance run at the same time. MaxItemsInObjectGraph is set to Int32.MaxValue (2147483647),
''' which lifts the serializer's object-count limit for large replies such as data sets or walk
''' results.
''' </summary>
<ServiceBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, InstanceContextMode:=InstanceContextMode.PerSession, MaxItemsInObjectGraph:=2147483647)>
Public Class NetworkAgentService
    Implements IEvtelinNetworkAgent, IDisposable

    ''' <summary>
    ''' This Shared list is the one registry of connected agents across all session instances. Logon
    ''' and first-time connect add entries. The close handler, removeNetworkAgentFromAgentList and
    ''' duplicate checks at logon remove them. Most lookups loop over a ToList snapshot, so a
    ''' removal on another thread does not break the running enumeration.
    ''' </summary>
    Public Shared NetworkAgentList As List(Of NetworkAgentDevice) = New List(Of NetworkAgentDevice)
    ''' <summary>
    ''' Callback proxy for the agent on this session, taken from the operation context at logon or
    ''' first-time connect. Each list entry also keeps its own reference in _Callback, and the
    ''' Shared helpers use that reference.
    ''' </summary>
    Private NetworkAgentCallBack As ICallBackEvtelinNetworkAgent
    ''' <summary>
    ''' Raised after an entry is added to the list. Logon passes the agent's ID; first-time connect
    ''' passes an empty string because no ID has been assigned yet.
    ''' </summary>
    Private Event NetworkAgentConnected(ByVal DeviceID As String)

    ''' <summary>
    ''' Counts every entry in the list, including agents from first-time connect that are still in
    ''' the WaitingForID state. When the Try completes without a Return, the function gives
    ''' Integer's default of 0.
    ''' </summary>
    Public Shared Function getNetworkAgentCount() As Integer
        'This method is to get no of Connected Agents
        Try
            Return NetworkAgentList.Count
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Returns the live Shared list itself rather than a snapshot. A caller enumerating it shares
    ''' the same object that logon and close handlers modify.
    ''' </summary>
    Public Shared Function getNetworkAgentList() As List(Of NetworkAgentDevice)
        'This method is to get the list of connected Agents
        Try
            Return NetworkAgentList
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function NetworkAgentSetNetworkAgentID(ByVal SessionID As String, ByVal AgentID As String) As Boolean
        ' Matches on the WCF session ID rather than the agent ID, because an agent from first-time
        ' connect is stored with an empty NetworkAgentID. The first matching entry with a callback
        ' decides the result: the assigned ID is pushed to the agent and the agent's own Boolean
        ' reply is returned. The method returns False when no entry matches or when the callback
        ' throws.
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("NetworkAgentService.NetworkAgentSetNetworkAgentID", "AgentID : " & AgentID)
            ' Loops over a copy of the list, so concurrent logons or closes cannot invalidate this
            ' enumeration.
            For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                If iDevice.SessionID = SessionID Then
                    If Not IsNothing(iDevice._Callback) Then
                        Return iDevice._Callback.NetworkAgentSetNetworkAgentID(AgentID)
                    End If
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function removeNetworkAgentFromAgentList(ByVal NetworkAgentID As String) As Boolean
        ' Only the first entry with the given ID is disconnected and removed, and then True is
        ' returned. If no entry matches, control leaves the Try without a Return, so the function
        ' yields Boolean's default of False. An exception also yields False.
        Try
            For Each iDev As NetworkAgentDevice In NetworkAgentList.ToList
                If iDev.NetworkAgentID = NetworkAgentID Then
                    Dim workingAgent = iDev._Callback
                    ' The callback proxy that WCF hands out implements ICommunicationObject. The
                    ' cast exposes the channel State so the method can check it before calling the
                    ' agent.
                    Dim wcfAgent As ICommunicationObject = DirectCast(workingAgent, ICommunicationObject)

                    ' NetworkAgentDisconnect is called only on an Opened channel, since a faulted
                    ' or closed channel cannot carry the call. Any exception from the agent is
                    ' swallowed so that the entry is still removed below.
                    If (wcfAgent.State = CommunicationState.Opened) Then
                        Try
                            'remove all registered agent information (Notifications, hosts, logconfigurations, etc)
                            workingAgent.NetworkAgentDisconnect()
                        Catch ex As Exception

                        End Try
                    End If
                    ' The callback is cleared before removal. Any code still holding this entry
                    ' then sees Nothing, and the IsNothing checks in the helpers skip it.
                    iDev._Callback = Nothing
                    ' The lock covers only the Remove itself. The search ran on the snapshot taken
                    ' above.
                    SyncLock NetworkAgentList
                        NetworkAgentList.Remove(iDev)
                    End SyncLock
                    Return True
                End If
            Next

        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function NetworkAgentLogon(ByVal NetworkAgentID As String, ByVal UniqeID As String, Optional AgentIP As String = "") As Boolean Implements IEvtelinNetworkAgent.NetworkAgentLogon
        ' Logon for an agent that already has an ID. The method logs and audits the call, then
        ' does the following under the list lock. It drops any older entries with the same ID,
        ' such as a stale session from a reconnect. It captures the callback, sets the channel
        ' timeout and hooks the close events. It adds a LoggedIn entry, raises the connected event
        ' and writes the state to the database. It returns True on success, or False after logging
        ' any exception.
        Try

            ' The debug trace records the WCF session ID and the remote URI, so log lines can be
            ' matched to a NetworkclientClosed entry for the same session.
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("NetworkAgentService.NetworkAgentLogon", "Session ID " & Global.System.ServiceModel.OperationContext.Current.SessionId & " - NetworkAgentID [" & NetworkAgentID & "] - UniqueID [" & UniqeID & "] from " & OperationContext.Current.Channel.RemoteAddress.Uri.ToString)
            mdAudit.CreateEvtelinAgentAuditEvent(getLocalIPAddress.ToString(), NetworkAgentID, "NetworkAgentService.NetworkAgentLogon : Session ID " & Global.System.ServiceModel.OperationContext.Current.SessionId & " - NetworkAgentID [" & NetworkAgentID & "] - UniqueID [" & UniqeID & "] from " & OperationContext.Current.Channel.RemoteAddress.Uri.ToString, SeverityTypes.Information)
            SyncLock NetworkAgentList
                ' FindAll returns a new list. Removing from NetworkAgentList inside the loop below
                ' therefore does not modify the collection being iterated.
                Dim existingAgents As List(Of NetworkAgentDevice) = NetworkAgentList.FindAll(Function(lcl) lcl.NetworkAgentID = NetworkAgentID)
                If existingAgents.Count > 0 Then
                    For Each existingAgent As NetworkAgentDevice In existingAgents
                        ServerDBlog.SendErrorMessage("NetworkAgentService.NetworkAgentLogon ", "Removed Device because it already exist " & existingAgent.NetworkAgentID & " " & existingAgent.UniqeID & " " & existingAgent.AgentIP)
                        NetworkAgentList.Remove(existingAgent)
                        mdAudit.CreateEvtelinAgentAuditEvent(getLocalIPAddress.ToString(), NetworkAgentID, "NetworkAgentService.NetworkAgentLogon : Removed Device because it already exist " & existingAgent.NetworkAgentID & " " & existingAgent.AgentIP, SeverityTypes.Information)
                    Next
                End If
                ' The callback is stored in the per-session instance field and again in the new
                ' entry. The Shared helpers reach the agent only through the entry.
                NetworkAgentCallBack = OperationContext.Current.GetCallbackChannel(Of ICallBackEvtelinNetworkAgent)()
                Dim receivedProperty = OperationContext.Current.IncomingMessageProperties
                Dim sendDeviceSession1 = OperationContext.Current.Channel
                ' The TimeSpan(hours, minutes, seconds) constructor gives 0 h 5 min 15 s, which is
                ' 315 seconds on this session's channel. First-time connect uses 300 seconds
                ' instead.
                OperationContext.Current.Channel.OperationTimeout = New TimeSpan(0, 5, 15)
                ' Closing and Faulted both go to NetworkclientClosed, which removes the entry by
                ' session ID. The entry is therefore cleaned up whether the agent disconnects
                ' normally or the channel faults.
                AddHandler OperationContext.Current.Channel.Closing, AddressOf NetworkclientClosed
                AddHandler OperationContext.Current.Channel.Faulted, AddressOf NetworkclientClosed

                Dim MA As New NetworkAgentDevice
                MA.NetworkAgentID = NetworkAgentID
                MA.AgentIP = AgentIP
                MA.UniqeID = UniqeID
                MA.LoginTime = DateTime.Now()
                ' The session ID is the key that NetworkclientClosed and
                ' NetworkAgentSetNetworkAgentID use to find this entry again.
                MA.SessionID = OperationContext.Current.SessionId
                MA._Callback = NetworkAgentCallBack
                MA.State = AgentState.LoggedIn
                NetworkAgentList.Add(MA)
                RaiseEvent NetworkAgentConnected(MA.NetworkAgentID)

                ' The database update runs while the list lock is still held. Other logons, closes
                ' and NetworkAgentExist calls wait until it returns.
                UpdateNetworkAgentToNetworkAgentLocalDeviceStatus(MA)

                mdAudit.CreateEvtelinAgentAuditEvent(getLocalIPAddress.ToString(), NetworkAgentID, "NetworkAgentService.NetworkAgentLogon : Added Device to NetworkAgentlist  " & MA.NetworkAgentID & " " & MA.UniqeID, SeverityTypes.Audit_Success)
                ServerDBlog.SendErrorMessage("NetworkAgentService.NetworkAgentLogon ", "Added device to NetworkAgentlist " & MA.NetworkAgentID & " " & MA.UniqeID)
            End SyncLock

            Return True
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("NetworkAgentService.NetworkAgentLogon", "Error in NetworkAgentLogon " & ex.Message.ToString)
            Return False
        End Try
    End Function

    'This method is added to update the Agent details(AgentVersion and LastStatus) to Database
    Public Sub UpdateNetworkAgentToNetworkAgentLocalDeviceStatus(ByVal NetworkAgent As NetworkAgentDevice)
        ' Copies the in-memory entry's state onto the stored record for the same agent ID and
        ' saves it. If the database has no record for the ID, nothing is written, so this method
        ' only updates existing records and never creates one. Errors are logged and not rethrown,
        ' so a database failure does not fail the logon that called it.
        Try
            If Not IsNothing(NetworkAgent) Then
                Dim NetworkAgentLocalDeviceStatus As NetworkAgentLocalDevice = ServerDBlog.getNetworkAgentByID(NetworkAgent.NetworkAgentID)
                If NetworkAgentLocalDeviceStatus IsNot Nothing Then
                    NetworkAgentLocalDeviceStatus.LastAccess = NetworkAgent.LastAccess
                    NetworkAgentLocalDeviceStatus.LoginTime = NetworkAgent.LoginTime
                    NetworkAgentLocalDeviceStatus.State = NetworkAgent.State
                    NetworkAgentLocalDeviceStatus.AgentVersion = NetworkAgent.AgentVersion
                    ' An empty host name leaves the stored host name unchanged. Logon never sets
                    ' HostName on its entry, so for example a record holding a host name keeps it
                    ' after the agent logs on again.
                    If String.IsNullOrEmpty(NetworkAgent.HostName) Then

                    Else
                        NetworkAgentLocalDeviceStatus.HostName = NetworkAgent.HostName
                    End If
                    NetworkAgentLocalDeviceStatus.AgentIP = NetworkAgent.AgentIP
                    NetworkAgentLocalDeviceStatus.UniqeID = NetworkAgent.UniqeID
                    ServerDBlog.UpdateNetworkAgent(NetworkAgentLocalDeviceStatus)
                End If
            End If

        Catch ex As Exception
            ServerDBlog.SendErrorMessage("NetworkAgentService.UpdateNetworkAgentToNetworkAgentLocalDeviceStatus", "Error " & ex.Message.ToString)
        End Try

    End Sub

    Public Sub NetworkAgentConnect(ByVal NetworkAgentID As String) Implements IEvtelinNetworkAgent.NetworkAgentConnect
        ' Runs a version check for each list entry with this agent ID. The agent is asked for its
        ' version over the callback, and the answer is compared with the version on the matching
        ' loaded SyslogHost. Errors are logged and not returned, because the operation has no
        ' result.
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("NetworkAgentService.NetworkAgentConnect", " DeviceID : " & NetworkAgentID)
            Dim Devices As List(Of NetworkAgentDevice)
            ' Only the copy is made under the lock. The remote version calls below run without
            ' holding it, so a slow agent does not block logons or closes.
            SyncLock NetworkAgentList
                Devices = NetworkAgentList.ToList
            End SyncLock
            For Each iDevice As NetworkAgentDevice In Devices
                If iDevice.NetworkAgentID = NetworkAgentID Then
                    ' NetworkAgentServiceGetAgentVersion returns the reply of the first entry with
                    ' this ID, whichever entry the loop is on. The AgentIP argument is used only
                    ' in its debug text.
                    Dim AgentVer As String = NetworkAgentServiceGetAgentVersion(iDevice.NetworkAgentID, iDevice.AgentIP)
                    Dim DevAgentVersion As String = getNetworkAgentVersionFromLoadedDevice(NetworkAgentID)
                    If ServerConfiguration.DebugAgentCommunication Then
                        ServerDBlog.SendErrorMessage("NetworkAgentService.NetworkAgentConnect", " AgentVer : " & AgentVer)
                        ServerDBlog.SendErrorMessage("NetworkAgentService.NetworkAgentConnect", " DevAgentVersion : " & DevAgentVersion)
                    End If

                    ' An empty reply or the "No Information" marker, which the version helper
                    ' returns when no agent answers, leaves the entry unchanged.
                    If Not String.IsNullOrEmpty(AgentVer) AndAlso AgentVer <> "No Information" Then
                        If Not String.IsNullOrEmpty(DevAgentVersion) Then
                            ' Suppose the agent reports 2.1 and the loaded host says 2.0. Then
                            ' LastStatus becomes "NetworkAgentService Updated to 2.1" and
                            ' AgentVersion becomes 2.1. In this branch the loaded host's stored
                            ' version is not written.
                            If AgentVer <> DevAgentVersion Then
                                If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("NetworkAgentService.NetworkAgentConnect", " Agent Updated to " & AgentVer)
                                iDevice.LastStatus = "NetworkAgentService Updated to " & AgentVer
                                iDevice.AgentVersion = AgentVer
                            Else
                                iDevice.AgentVersion = AgentVer
                            End If
                        Else
                            ' The loaded host has no version yet. The agent's answer is stored
                            ' both on the entry and on the loaded host, so the next connect
                            ' compares against it.
                            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("NetworkAgentService.NetworkAgentConnect", " AgentVer is nothing. AgentVer = " & AgentVer)
                            iDevice.AgentVersion = AgentVer
                            setNetworkAgentVersionInLoadedDevice(iDevice.NetworkAgentID, AgentVer)
                        End If

                    End If
                End If
            Next

        Catch ex As Exception
            ServerDBlog.SendErrorMessage("NetworkAgentService.NetworkAgentConnect", "Error in AgentConnect : DeviceID " & NetworkAgentID & " - " & ex.Message.ToString)
        End Try
    End Sub

    Public Sub NetworkAgentConnectFirstTime(ByVal Hostname As String, ByVal AgentIP As String, ByVal UniqeID As String) Implements IEvtelinNetworkAgent.NetworkAgentConnectFirstTime
        ' Registration for an agent that has no ID yet. The agent's version is fetched first.
        ' Then, under the lock, older entries with the same UniqeID are removed and a WaitingForID
        ' entry with an empty ID is added. Unlike logon, this path writes nothing to the database.
        ' The entry stays reachable by session ID until NetworkAgentSetNetworkAgentID sends the
        ' agent its ID.
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("NetworkAgentService.NetworkAgentConnectFirstTime", "Session ID " & Global.System.ServiceModel.OperationContext.Current.SessionId & " - Hostname [" & Hostname & "]  from " & OperationContext.Current.Channel.RemoteAddress.Uri.ToString)
            mdAudit.CreateEvtelinAgentAuditEvent(AgentIP, Hostname, "NetworkAgentService.NetworkAgentConnectFirstTime : Session ID " & Global.System.ServiceModel.OperationContext.Current.SessionId & " - Hostname [" & Hostname & "]  from " & OperationContext.Current.Channel.RemoteAddress.Uri.ToString, SeverityTypes.Audit_Success)
            ' This remote call is made before the lock is taken, so waiting on the agent does not
            ' hold up other threads that use the list. If it throws, nothing is registered and the
            ' error is logged below.
            Dim AgentVersion As String = OperationContext.Current.GetCallbackChannel(Of ICallBackEvtelinNetworkAgent)().NetworkAgentGetNetworkAgentVersion()
            SyncLock NetworkAgentList
                ' Duplicates are found by UniqeID here, because the agent ID is still empty at
                ' this point.
                Dim existingAgents As List(Of NetworkAgentDevice) = NetworkAgentList.FindAll(Function(lcl) lcl.UniqeID = UniqeID)
                If existingAgents.Count > 0 Then
                    For Each existingAgent As NetworkAgentDevice In existingAgents
                        ServerDBlog.SendErrorMessage("NetworkAgentService.NetworkAgentConnectionFirstTime ", "Removed Device because it already exist " & existingAgent.NetworkAgentID & " " & existingAgent.AgentIP)
                        NetworkAgentList.Remove(existingAgent)
                    Next
                End If
                NetworkAgentCallBack = OperationContext.Current.GetCallbackChannel(Of ICallBackEvtelinNetworkAgent)()
                Dim receivedProperty = OperationContext.Current.IncomingMessageProperties
                Dim sendDeviceSession1 = OperationContext.Current.Channel
                ' Here the timeout is TimeSpan(0, 5, 0), which is 300 seconds, compared with 315
                ' seconds at logon.
                OperationContext.Current.Channel.OperationTimeout = New TimeSpan(0, 5, 0)
                AddHandler OperationContext.Current.Channel.Closing, AddressOf NetworkclientClosed
                AddHandler OperationContext.Current.Channel.Faulted, AddressOf NetworkclientClosed

                Dim MA As New NetworkAgentDevice
                MA.HostName = Hostname
                ' The entry keeps an empty ID until one is assigned. NetworkAgentExist rejects an
                ' empty ID, so it reports such an entry as absent.
                MA.NetworkAgentID = ""
                MA.AgentIP = AgentIP
                MA.UniqeID = UniqeID
                MA.LoginTime = DateTime.Now()
                MA.SessionID = OperationContext.Current.SessionId
                MA._Callback = NetworkAgentCallBack
                MA.AgentVersion = AgentVersion
                MA.State = AgentState.WaitingForID
                NetworkAgentList.Add(MA)
                RaiseEvent NetworkAgentConnected(MA.NetworkAgentID)
                ServerDBlog.SendErrorMessage("NetworkAgentService.NetworkAgentConnectFirstTime ", "Added device to Agentlist status WaitingForID " & MA.HostName & " " & MA.AgentIP & " " & MA.NetworkAgentID)
            End SyncLock


        Catch ex As Exception
            ServerDBlog.SendErrorMessage("NetworkAgentService.NetworkAgentConnectFirstTime", "Error in NetworkAgentConnectFirstTime " & ex.Message.ToString)
        End Try
    End Sub

    Public Function NetworkAgentGetServerTime() As DateTime Implements IEvtelinNetworkAgent.NetworkAgentGetServerTime
        Try
            Return DateTime.Now
        Catch ex As Exception
            Return DateTime.Now
        End Try
    End Function

    Public Sub NetworkAgentSendSyslog(ByVal NetworkAgentID As String, ByVal SyslogData As SyslogPacket) Implements IEvtelinNetworkAgent.NetworkAgentSendSyslog
        ' Puts one syslog packet on the shared input queue and then refreshes the sending agent's
        ' last-access time, both in memory and in the database. The packet is queued even if no
        ' list entry matches the agent ID. An error, such as a Nothing packet, is logged with the
        ' agent ID.
        Try
            If ServerConfiguration.DebugAgentWindowsEventLogCommunication Then ServerDBlog.SendErrorMessage("NetworkAgentService.NetworkAgentSendSyslog ", SyslogData.IPAddress & " NetworkAgentID : " & NetworkAgentID & " Received NetworkAgentService.NetworkAgentSendSyslog Syslogs to the server")
            Dim aSyslog As New syslogQueueData
            aSyslog.datetime = SyslogData.Date
            ' The source address comes from the packet, not from the agent's IP. The queued text
            ' is the packet's ToString output, and the protocol is set to UDP on every path.
            aSyslog.SourceAddresse = SyslogData.IPAddress
            aSyslog.data = SyslogData.ToString
            aSyslog.EvtProtocol = EventProtocol.UDP
            SyslogInputQueue.Putsyslogdata(aSyslog)

            ' Only the first entry with this ID is updated, because the loop exits after it.
            For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                If NetworkAgentID = iDevice.NetworkAgentID Then
                    iDevice.LastAccess = DateTime.Now
                    ServerDBlog.UpdateNetworkAgentLastAccess(iDevice.NetworkAgentID, iDevice.LastAccess)
                    Exit For
                End If
            Next
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("NetworkAgentService.NetworkAgentSendSyslog", "Error NetworkAgentID : " & NetworkAgentID & " - " & ex.Message.ToString)
        End Try
    End Sub


    Public Shared Function NetworkAgentExist(NetworkAgentID As String) As Boolean
        ' Returns True if any entry, in any state, has this ID. Nothing or an empty ID returns
        ' False straight away, so entries from first-time connect that are still waiting are never
        ' reported. If the lookup throws, the function falls through to Boolean's default of
        ' False.
        Try
            If Not String.IsNullOrEmpty(NetworkAgentID) Then
                ' Returning from inside SyncLock still releases the lock, because the block is
                ' exited.
                SyncLock NetworkAgentList
                    Dim matchingAgents As List(Of NetworkAgentDevice) = NetworkAgentList.FindAll(Function(lcl) lcl.NetworkAgentID = NetworkAgentID)
                    If matchingAgents.Count > 0 Then
                        Return True
                    End If
                    Return False
                End SyncLock
            End If
            Return False
        Catch ex As Exception

        End Try
    End Function

    Private Function getNetworkAgentVersionFromLoadedDevice(ByVal SiteID As String) As String
        ' Loops over mHostObject as DictionaryEntry items. It returns the AgentVersion of the
        ' first SyslogHost whose DeviceID equals the given agent ID, or Nothing if none matches. A
        ' value that is not a SyslogHost makes DirectCast throw, and that case is logged and also
        ' returns Nothing.
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("NetworkAgentService.getNetworkAgentVersionFromLoadedDevice", " SiteID : " & SiteID)
            For Each iDevice As DictionaryEntry In mHostObject
                Dim lDevice As SyslogHost = DirectCast(iDevice.Value, SyslogHost)
                If lDevice.DeviceID = SiteID Then
                    Return lDevice.AgentVersion
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("NetworkAgentService.getNetworkAgentVersionFromLoadedDevices", "Error in  setAgentVersionInLoadedDevices : DeviceID " & SiteID)
            Return Nothing
        End Try
    End Function

    Private Sub setNetworkAgentVersionInLoadedDevice(ByVal SiteID As String, ByVal AgentVersion As String)
        ' Writes the version onto the first SyslogHost whose DeviceID equals the given ID. If none
        ' matches, the call is silent; errors are only logged.
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("NetworkAgentService.SetNetworkAgentVersionInLoadedDevice", " DeviceID : " & SiteID & " Version " & AgentVersion)
            For Each iDevice As DictionaryEntry In mHostObject
                Dim lDevice As SyslogHost = DirectCast(iDevice.Value, SyslogHost)
                If lDevice.DeviceID = SiteID Then
                    lDevice.AgentVersion = AgentVersion
                    Exit For
                End If
            Next
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("NetworkAgentService.SetNetworkAgentVersionInLoadedDevice", "Error in  setNetworkAgentVersionInLoadedDevices : DeviceID " & SiteID & " Version " & AgentVersion)
        End Try
    End Sub


    Public Shared Function NetworkAgentServiceGetAgentVersion(ByVal SiteID As String, ByVal Device As String) As String
        ' Returns the version reported by the first entry with this ID whose callback is set. The
        ' marker "No Information" is returned when no such entry exists or when the call throws,
        ' and NetworkAgentConnect tests for this exact string. The Device argument appears only in
        ' log text.
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("NetworkAgentService.GetAgentVersion ", Device & " SiteID : " & SiteID)
            For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                If iDevice.NetworkAgentID = SiteID Then
                    If Not IsNothing(iDevice._Callback) Then
                        Return iDevice._Callback.NetworkAgentGetNetworkAgentVersion()
                    End If
                End If
            Next
            Return "No Information"
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("NetworkAgentServiceGetNetworkAgentVersion ", "Error " & Device & " SiteID : " & SiteID & " : " & ex.Message)
            Return "No Information"
        End Try
    End Function

    Public Shared Function NetworkAgentGetDotNetVersions(ByVal SiteID As String, ByVal Device As String) As List(Of String)
        ' Forwards to the first matching agent with a callback. It returns Nothing when no agent
        ' matches or when the call fails, so callers cannot tell those two cases apart.
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("NetworkAgentService.GetDotNetVersions ", Device & " SiteID : " & SiteID)
            For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                If iDevice.NetworkAgentID = SiteID Then
                    If Not IsNothing(iDevice._Callback) Then
                        Return iDevice._Callback.NetworkAgentgetDotNetVersions()
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function NetworkAgent_SNMPGet(ByVal SiteID As String, ByVal IPAddress As String, ByVal OID As String, ByVal SNMPCredential As DeviceCredential, ByVal Timeout As Integer) As SNMP_Data
        ' Unlike most helpers here, this always returns an SNMP_Data object. Every failure is
        ' reported through Status = False and a StatusText giving the reason: no credential, a
        ' credential that is not SNMP, no reachable agent, a Nothing reply, or an exception.
        ' Entries whose callback is Nothing are skipped, so the loop can reach a later entry with
        ' the same ID.
        Dim CallBack As SNMP_Data
        Try
            If Not IsNothing(SNMPCredential) Then
                If SNMPCredential.CredentialType = DeviceCredentialType.SNMP Then
                    For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                        If iDevice.NetworkAgentID = SiteID Then
                            If Not IsNothing(iDevice._Callback) Then
                                CallBack = iDevice._Callback.NetworkAgentSNMPget(IPAddress, OID, SNMPCredential, Timeout)
                                If IsNothing(CallBack) Then
                                    CallBack = New SNMP_Data
                                    CallBack.Status = False
                                    CallBack.StatusText = "SNMP Get failed on NetworkAgent " & iDevice.HostName
                                End If
                                Return CallBack
                            End If
                        End If
                    Next
                    CallBack = New SNMP_Data
                    CallBack.Status = False
                    CallBack.StatusText = "SNMP Get failed, NetworkAgent " & SiteID & " not available"
                    Return CallBack
                Else
                    CallBack = New SNMP_Data
                    CallBack.Status = False
                    CallBack.StatusText = "SNMP Get failed for NetworkAgent, No SNMP Credentials applied"
                    Return CallBack

                End If
            Else
                CallBack = New SNMP_Data
                CallBack.Status = False
                CallBack.StatusText = "SNMP Get failed for NetworkAgent, No Credentials applied"
                Return CallBack
            End If
        Catch ex As Exception
            CallBack = New SNMP_Data
            CallBack.Status = False
            CallBack.StatusText = "SNMP Get failed for NetworkAgent, " & ex.Message.ToString
            Return CallBack
        Finally
            ' The Return value has already been taken when Finally runs. Clearing the local
            ' variable therefore does not change the object the caller receives.
            CallBack = Nothing
        End Try
    End Function

    Public Shared Function NetworkAgent_SNMPSet(ByVal SiteID As String, ByVal IPAddress As String, ByVal Values As List(Of SNMP_Data_Value), ByVal SNMPCredential As DeviceCredential, ByVal Timeout As Integer) As SNMP_Data
        ' Forwards a set to the first matching agent, but only for an SNMP-type credential. A
        ' wrong credential type, no matching agent or an exception returns Nothing. A Nothing
        ' credential skips the inner block and reaches the end of the function, which also yields
        ' Nothing.
        Try
            If Not IsNothing(SNMPCredential) Then
                If SNMPCredential.CredentialType = DeviceCredentialType.SNMP Then
                    For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                        If iDevice.NetworkAgentID = SiteID Then
                            If Not IsNothing(iDevice._Callback) Then
                                Return iDevice._Callback.NetworkAgentSNMPset(IPAddress, Values, SNMPCredential, Timeout)
                            End If
                        End If
                    Next
                    Return Nothing
                Else
                    Return Nothing
                End If
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function NetworkAgent_SNMPgetArray(ByVal SiteID As String, ByVal IPAddress As String, ByVal SNMPValues As List(Of SNMP_Data_Value), ByVal SNMPCredential As DeviceCredential, ByVal Timeout As Integer) As List(Of SNMP_Walk_Data)
        ' Has the same credential checks and Nothing results as NetworkAgent_SNMPSet, but forwards
        ' the value list as a multi-value get and returns the agent's list of walk data.
        Try
            If Not IsNothing(SNMPCredential) Then
                If SNMPCredential.CredentialType = DeviceCredentialType.SNMP Then
                    For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                        If iDevice.NetworkAgentID = SiteID Then
                            If Not IsNothing(iDevice._Callback) Then
                                Return iDevice._Callback.NetworkAgentSNMPgetArray(IPAddress, SNMPValues, SNMPCredential, Timeout)
                            End If
                        End If
                    Next
                    Return Nothing
                Else
                    Return Nothing
                End If
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function NetworkAgent_SNMPgetnextArray(ByVal SiteID As String, ByVal IPAddress As String, ByVal SNMPValues As List(Of SNMP_Data_Value), ByVal SNMPCredential As DeviceCredential, ByVal Timeout As Integer) As List(Of SNMP_Walk_Data)
        ' Has the same structure and Nothing cases as NetworkAgent_SNMPgetArray, but asks the
        ' agent for a get-next over the supplied values.
        Try
            If Not IsNothing(SNMPCredential) Then
                If SNMPCredential.CredentialType = DeviceCredentialType.SNMP Then
                    For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                        If iDevice.NetworkAgentID = SiteID Then
                            If Not IsNothing(iDevice._Callback) Then
                                Return iDevice._Callback.NetworkAgentSNMPgetnextArray(IPAddress, SNMPValues, SNMPCredential, Timeout)
                            End If
                        End If
                    Next
                    Return Nothing
                Else
                    Return Nothing
                End If
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function NetworkAgent_SNMPWalk(ByVal SiteID As String, ByVal IPAddress As String, ByVal OID As String, ByVal SNMPCredential As DeviceCredential, ByVal Timeout As Integer, ByVal Method As SNMPWalkMethod) As List(Of SNMP_Walk_Data)
        ' Unlike the other SNMP helpers, this does not check the credential. The credential and
        ' walk method go to the first matching agent unchanged, and the agent's reply or Nothing
        ' comes back.
        Try
            For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                If iDevice.NetworkAgentID = SiteID Then
                    If Not IsNothing(iDevice._Callback) Then
                        Return iDevice._Callback.NetworkAgentSNMPWalk(IPAddress, OID, SNMPCredential, Timeout, Method)
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function NetworkAgent_SNMPGetNext(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal OID As String, ByVal SNMPCredential As DeviceCredential) As SNMP_Walk_Data
        ' The result starts as an empty SNMP_Walk_Data. A missing or non-SNMP credential, no
        ' matching agent, or an exception returns that empty object instead of Nothing. Only a
        ' Nothing reply from the agent itself reaches the caller as Nothing. This call takes no
        ' timeout argument.
        Dim CallBack As New SNMP_Walk_Data
        Try
            If Not IsNothing(SNMPCredential) Then
                If SNMPCredential.CredentialType = DeviceCredentialType.SNMP Then
                    For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                        If iDevice.NetworkAgentID = NetworkAgentID Then
                            If Not IsNothing(iDevice._Callback) Then
                                Return iDevice._Callback.NetworkAgentSNMPGetNext(IPAddress, OID, SNMPCredential)
                            End If
                        End If
                    Next
                Else
                End If
            Else

            End If
            Return CallBack
        Catch ex As Exception
            Return CallBack
        Finally

        End Try
    End Function
    Public Shared Function NetworkAgent_AvailabilityPing(ByVal SiteID As String, ByVal IPAddress As String, ByVal Timeout As String, ByVal Retries As String) As SNMP_Data
        ' Timeout and Retries are strings and are forwarded to the agent without parsing. The
        ' Catch clauses run from most specific to least. A TimeoutException returns Nothing
        ' without logging, while a FaultException or any other error is logged with the agent ID
        ' and IP before returning Nothing.
        Try
            For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                If iDevice.NetworkAgentID = SiteID Then
                    If Not IsNothing(iDevice._Callback) Then
                        Return iDevice._Callback.NetworkAgentAvailabilityPing(IPAddress, Timeout, Retries)
                    End If
                End If
            Next
            Return Nothing
        Catch exTo As TimeoutException
            Return Nothing
        Catch exFa As Global.System.ServiceModel.FaultException
            ServerDBlog.SendErrorMessage("NetworkAgent_AvailabilityPing", "AgentID " & SiteID & " IP " & IPAddress & " fault " & exFa.Message.ToString)
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("NetworkAgent_AvailabilityPing", "AgentID " & SiteID & " IP " & IPAddress & " error " & ex.Message.ToString)
            Return Nothing
        End Try
    End Function

    Public Shared Function NetworkAgent_GetDNSName(ByVal SiteID As String, ByVal IPAddress As String) As String
        ' Returns the name the agent resolves for the address. An empty string is returned both
        ' when no agent matches and when the call fails.
        Try
            For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                If iDevice.NetworkAgentID = SiteID Then
                    If Not IsNothing(iDevice._Callback) Then
                        Return iDevice._Callback.NetworkAgentGetDNSName(IPAddress)
                    End If
                End If
            Next
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function NetworkAgent_GetIPAddressFromDNSName(ByVal SiteID As String, ByVal DNSName As String) As String
        ' This is the reverse lookup: the agent resolves a DNS name to an address. An empty string
        ' again covers both a missing agent and an error.
        Try
            For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                If iDevice.NetworkAgentID = SiteID Then
                    If Not IsNothing(iDevice._Callback) Then
                        Return iDevice._Callback.NetworkAgentGetIPaddressFromDNS(DNSName)
                    End If
                End If
            Next
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function NetworkAgent_PingArp(ByVal SiteID As String, ByVal IPAddress As String) As PelbeVel.PingReplyStatus
        ' Returns the agent's ARP-based reply. Return Nothing gives the default value of
        ' PingReplyStatus when no agent matches or the call fails.
        Try
            For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                If iDevice.NetworkAgentID = SiteID Then
                    If Not IsNothing(iDevice._Callback) Then
                        Return iDevice._Callback.NetworkAgentPingArp(IPAddress)
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function NetworkAgent_Ping(ByVal SiteID As String, ByVal IPAddress As String, ByVal Timeout As Integer) As PelbeVel.PingReplyStatus
        ' Works like NetworkAgent_PingArp, but passes a timeout for an ordinary ping done by the
        ' agent.
        Try
            For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                If iDevice.NetworkAgentID = SiteID Then
                    If Not IsNothing(iDevice._Callback) Then
                        Return iDevice._Callback.NetworkAgentPing(IPAddress, Timeout)
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    'Agent Ldap
    Public Shared Function NetworkAgent_LdapQuery(ByVal SiteID As String, ByVal Hostname As String, ByVal Timeout As Integer, ByVal Cred As DeviceCredential, Optional ByVal Query As String = "", Optional ByVal BaseDN As String = "", Optional ByVal PropertiesToLoad As List(Of String) = Nothing) As LDAPResults
        ' Result is created before the Try so the Catch block can fill in an error status. A
        ' Nothing reply from the agent still counts as success, with StatusText "No Results". A
        ' reply with three results gets StatusText "Successfull Query 3 results.". Only a missing
        ' agent or an exception sets Status to False. As in the SNMP get, clearing Result in
        ' Finally does not affect the returned object.
        Dim Result As New LDAPResults
        Try
            For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                If iDevice.NetworkAgentID = SiteID Then
                    If Not IsNothing(iDevice._Callback) Then
                        Result = iDevice._Callback.NetworkAgentLdapQuery(Hostname, Timeout, Cred, Query, BaseDN, PropertiesToLoad)
                        If Not IsNothing(Result) Then
                            Result.Status = True
                            If Not IsNothing(Result.Results) Then
                                Result.StatusText = "Successfull Query " & CStr(Result.Results.Count) & " results."
                            Else
                                Result.StatusText = "Successfull Query 0 results."
                            End If
                            Return Result
                        Else
                            Result = New LDAPResults
                            Result.Status = True
                            Result.StatusText = "No Results"
                            Return Result
                        End If
                    End If
                End If
            Next
            Result.StatusText = "No NetworkAgent Available for " & Hostname
            Result.Status = False
            Return Result
        Catch ex As Exception
            Result.Status = False
            Result.StatusText = "Error in NetworkAgent_LdapQuery " & ex.Message.ToString
            Return Result
        Finally
            Result = Nothing
        End Try
    End Function

    'WMI Query Changed to client
    Public Shared Function NetworkAgent_WMIQuery(ByVal SiteID As String, ByVal IPAddress As String, ByVal Credential As PelbeVel.DeviceCredential, ByVal WMIQuery As String) As System.Data.DataSet
        ' Unlike the other lookups, a Nothing reply does not end the loop. Another entry with the
        ' same ID may still answer, and Nothing is returned only if none does or if an exception
        ' occurs.
        Dim Results As System.Data.DataSet
        Try
            For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                If iDevice.NetworkAgentID = SiteID Then
                    If Not IsNothing(iDevice._Callback) Then
                        Results = iDevice._Callback.NetworkAgentWMIQuery(IPAddress, Credential, WMIQuery)
                        If Not IsNothing(Results) Then
                            Return Results
                        End If
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            Results = Nothing
        End Try
    End Function

    'Agent Ping
    Public Shared Function NetworkAgent_PingWithOptions(ByVal SiteID As String, ByVal IPAddress As String, ByVal Timeout As Integer, Optional ByVal TTL As Integer = 128, Optional ByVal DontFragment As Boolean = False, Optional ByVal MTUSize As Integer = 0) As PelbeVel.PingReplyStatus
        ' Forwards the ping options unchanged. When the caller omits them, TTL is 128,
        ' DontFragment is False and MTUSize is 0, and the agent decides what those values mean.
        Try
            For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                If iDevice.NetworkAgentID = SiteID Then
                    If Not IsNothing(iDevice._Callback) Then
                        Return iDevice._Callback.NetworkAgentPingWithOptions(IPAddress, Timeout, TTL, DontFragment, MTUSize)
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    Public Shared Function NetworkAgent_AddSyslogLogConfiguration(ByVal SiteID As String, ByVal Logconf As PelbeVel.SyslogLogConfiguration) As Boolean
        ' Returns the matching agent's reply. When no entry matches, control leaves the Try
        ' without a Return, so the result is Boolean's default of False. Exceptions also give
        ' False.
        Try
            For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                If iDevice.NetworkAgentID = SiteID Then
                    If Not IsNothing(iDevice._Callback) Then
                        Return iDevice._Callback.NetworkAgentAddSyslogLogConfiguration(Logconf)
                    End If
                End If
            Next
        Catch ex As Exception
            Return False

        End Try
    End Function

    Public Shared Function NetworkAgent_RemoveSyslogLogConfiguration(ByVal SiteID As String, ByVal Logconf As PelbeVel.SyslogLogConfiguration) As Boolean
        ' Has the same lookup and False defaults as the add call, but asks the agent to remove the
        ' given log configuration.
        Try
            For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                If iDevice.NetworkAgentID = SiteID Then
                    If Not IsNothing(iDevice._Callback) Then
                        Return iDevice._Callback.NetworkAgentRemoveSyslogLogConfiguration(Logconf)
                    End If
                End If
            Next
        Catch ex As Exception
            Return False

        End Try
    End Function

    Public Shared Function NetworkAgent_GetSyslogLogConfigurationsAsList(ByVal SiteID As String) As List(Of PelbeVel.SyslogLogConfiguration)
        ' Returns the agent's list. No match ends the function without a Return, and an error is
        ' caught; both give Nothing.
        Try
            For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                If iDevice.NetworkAgentID = SiteID Then
                    If Not IsNothing(iDevice._Callback) Then
                        Return iDevice._Callback.NetworkAgentGetSyslogLogConfigurationsAsList()
                    End If
                End If
            Next
        Catch ex As Exception
            Return Nothing

        End Try
    End Function

    Public Shared Function NetworkAgent_AddSyslogServerBinding(ByVal SiteID As String, ByVal Binding As PelbeVel.SyslogBinding) As Boolean
        ' Asks the matching agent to add a syslog server binding. It returns False when no agent
        ' matches, through the function's default, and when the call fails.
        Try
            For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                If iDevice.NetworkAgentID = SiteID Then
                    If Not IsNothing(iDevice._Callback) Then
                        Return iDevice._Callback.NetworkAgentAddSyslogServerBinding(Binding)
                    End If
                End If
            Next
        Catch ex As Exception
            Return False

        End Try
    End Function

    Public Shared Function NetworkAgent_RemoveSyslogServerBinding(ByVal SiteID As String, ByVal BindingUUID As String) As Boolean
        ' The binding is identified only by its UUID string. It returns False for no match or for
        ' an error.
        Try
            For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                If iDevice.NetworkAgentID = SiteID Then
                    If Not IsNothing(iDevice._Callback) Then
                        Return iDevice._Callback.NetworkAgentRemoveSyslogServerBinding(BindingUUID)
                    End If
                End If
            Next
        Catch ex As Exception
            Return False

        End Try
    End Function

    Public Shared Function NetworkAgent_GetSyslogServerBindingsAsList(ByVal SiteID As String) As List(Of PelbeVel.SyslogBindingInfo)
        ' Returns the agent's binding info list. Nothing is returned for no match or for an error.
        Try
            For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                If iDevice.NetworkAgentID = SiteID Then
                    If Not IsNothing(iDevice._Callback) Then
                        Return iDevice._Callback.NetworkAgentGetSyslogServerBindingsAsList()
                    End If
                End If
            Next
        Catch ex As Exception
            Return Nothing

        End Try
    End Function

    Public Shared Function NetworkAgent_StartSyslogServerBinding(ByVal SiteID As String, ByVal BindingUUID As String) As Boolean
        ' Starts the binding with this UUID on the matching agent. It returns the agent's Boolean
        ' answer, or False.
        Try
            For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                If iDevice.NetworkAgentID = SiteID Then
                    If Not IsNothing(iDevice._Callback) Then
                        Return iDevice._Callback.NetworkAgentStartSyslogServerBinding(BindingUUID)
                    End If
                End If
            Next
        Catch ex As Exception
            Return False

        End Try
    End Function

    Public Shared Function NetworkAgent_StopSyslogServerBinding(ByVal SiteID As String, ByVal BindingUUID As String) As Boolean
        ' Stops the binding with this UUID. It uses the same lookup and has the same False cases
        ' as the start call.
        Try
            For Each iDevice As NetworkAgentDevice In NetworkAgentList.ToList
                If iDevice.NetworkAgentID = SiteID Then
                    If Not IsNothing(iDevice._Callback) Then
                        Return iDevice._Callback.NetworkAgentStopSyslogServerBinding(BindingUUID)
                    End If
                End If
            Next
        Catch ex As Exception
            Return False

        End Try
    End Function


    'Client Closed
    Private Sub NetworkclientClosed(ByVal sender As Object, ByVal e As EventArgs)
        ' Handles both Closing and Faulted for the session's channel. It removes every entry
        ' registered under that session ID, whether from logon or from first-time connect, and
        ' logs and audits each removal. Because both events are hooked, it can run twice for one
        ' session; the second run finds no entries and changes nothing. Removal here does not
        ' update the database record.
        Dim client As Global.System.ServiceModel.IClientChannel = CType(sender, Global.System.ServiceModel.IClientChannel)
        Dim sessionAgents As List(Of NetworkAgentDevice)
        Try
            SyncLock NetworkAgentList
                ' Entries are matched by session ID, not agent ID. A newer session for the same
                ' agent, which has a different session ID, is left in place.
                sessionAgents = NetworkAgentList.FindAll(Function(lcl) lcl.SessionID = client.SessionId)
                If sessionAgents.Count > 0 Then
                    For Each sessionAgent As NetworkAgentDevice In sessionAgents
                        ServerDBlog.SendErrorMessage("NetworkAgentService.ClientClosed ", "Removed Device from NetworkAgentlist - session closed " & sessionAgent.NetworkAgentID & " " & sessionAgent.AgentIP)
                        mdAudit.CreateEvtelinAgentAuditEvent(sessionAgent.AgentIP, sessionAgent.NetworkAgentID, "NetworkAgentService.clientClosed : Removed Device from NetworkAgentlist - session closed " & sessionAgent.NetworkAgentID & " " & sessionAgent.AgentIP, SeverityTypes.Informational)
                        NetworkAgentList.Remove(sessionAgent)
                    Next
                End If
            End SyncLock
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("NetworkAgentService.ClientClosed ", "Error " & ex.Message)
        Finally
            ' Only the local variables are cleared here. The removed entries still hold their
            ' callbacks.
            client = Nothing
            sessionAgents = Nothing
        End Try
    End Sub

#Region "Implements IDisposable"
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
#End Region
End Class
