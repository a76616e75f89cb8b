Imports System.ServiceModel
Imports torrafen.Evtelin.Agent.Contracts
Imports FGServerCommGeneral

''' <summary>
''' ConcurrencyMode.Multiple lets calls on one session run in parallel on the same instance.
''' PerSession gives each agent connection its own instance, so instance fields such as
''' AgentCallBack belong to one agent while the Shared AgentList is seen by every session.
''' MaxItemsInObjectGraph is raised to the largest Int32 value, so large lists and DataSets are not
''' stopped by the serializer's object-count limit.
''' </summary>
<ServiceBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, InstanceContextMode:=InstanceContextMode.PerSession, MaxItemsInObjectGraph:=2147483647)>
Public Class AgentService
    Implements IEvtelinAgent
    Implements IDisposable

    ''' <summary>
    ''' Callback channel of the agent that logged on through this session instance. AgentLogon and
    ''' AgentConnectFirstTime set it and also copy it into the AgentDevice entry; Dispose clears
    ''' only this field, never the list entry.
    ''' </summary>
    Private AgentCallBack As ICallBackEvtelinAgent
    ''' <summary>
    ''' Registry of connected agents, shared by every session instance. Additions and removals
    ''' happen inside SyncLock AgentList. Readers iterate AgentList.ToList, a snapshot, so an entry
    ''' removed by clientClosed during a loop does not break the enumeration. Lookups by DeviceID
    ''' take the first match in list order.
    ''' </summary>
    Public Shared AgentList As New List(Of AgentDevice)

    Dim getTimetimer As System.Threading.Timer

    ''' <summary>
    ''' Each private delegate below is bound to the WriteData* method of the same shape and is
    ''' called by the matching Agent_* contract method. Delegate.Invoke runs the target
    ''' synchronously on the calling thread, so the contract call returns only after the worker has
    ''' finished or queued its work.
    ''' </summary>
    Private Delegate Sub DelegateWriteDataDeviceVirtualMemUsageStatisticsToDB(DateTime As Int64, Device As Int64, Used As Int64, Free As Int64, Largest As Int64)
    Private InvokeWriteDataDeviceVirtualMemUsageStatisticsToDB As DelegateWriteDataDeviceVirtualMemUsageStatisticsToDB = AddressOf WriteDataDeviceVirtualMemUsageStatisticsToDB

    Private Delegate Sub DelegateWriteDataDeviceAddMonitorDataToDB2(DateTime As Int64, DeviceID As String, Device As Int64, MonConf As PelbeVel.SNMPMonitorConfiguration, Value As Double, valuestr As String, dataloss As Integer, ResponseTime As Integer)
    Private InvokeWriteDataDeviceAddMonitorDataToDB2 As DelegateWriteDataDeviceAddMonitorDataToDB2 = AddressOf WriteDataDeviceAddMonitorDataToDB2


    Private Delegate Sub DelegateWriteDataDeviceAddNetworkMonitorDataToDB(DateTime As Int64, DeviceID As String, Device As Int64, MonConf As PelbeVel.SNMPMonitorConfiguration, Mondata As PelbeVel.SNMP_Data)
    Private InvokeWriteDataDeviceAddNetworkMonitorDataToDB As DelegateWriteDataDeviceAddNetworkMonitorDataToDB = AddressOf WriteDataDeviceAddNetworkMonitorDataToDB

    Private Delegate Sub DelegateWriteDataDeviceVirtualMemUsageStatisticsToDB2(DateTime As Int64, DeviceID As String, Device As Int64, MonConf As PelbeVel.SNMPMonitorConfiguration, Used As Int64, Free As Int64, Largest As Int64)
    Private InvokeWriteDataDeviceVirtualMemUsageStatisticsToDB2 As DelegateWriteDataDeviceVirtualMemUsageStatisticsToDB2 = AddressOf WriteDataDeviceVirtualMemUsageStatisticsToDB2

    Private Delegate Sub DelegateWriteDataDeviceMemUsageStatisticsToDB(DateTime As Int64, Device As Int64, Used As Int64, Free As Int64, Largest As Int64)
    Private InvokeWriteDataDeviceMemUsageStatisticsToDB As DelegateWriteDataDeviceMemUsageStatisticsToDB = AddressOf WriteDataDeviceMemUsageStatisticsToDB


    Private Delegate Sub DelegateWriteDataDeviceMemUsageStatisticsToDB2(DateTime As Int64, DeviceID As String, Device As Int64, MonConf As PelbeVel.SNMPMonitorConfiguration, Used As Int64, Free As Int64, Largest As Int64)
    Private InvokeWriteDataDeviceMemUsageStatisticsToDB2 As DelegateWriteDataDeviceMemUsageStatisticsToDB2 = AddressOf WriteDataDeviceMemUsageStatisticsToDB2

    Private Delegate Sub DelegateWriteDataDeviceCPUPercentStatisticsToDB(DateTime As Int64, Device As Int64, Data As Int32)
    Private InvokeWriteDataDeviceCPUPercentStatisticsToDB As DelegateWriteDataDeviceCPUPercentStatisticsToDB = AddressOf WriteDataDeviceCPUPercentStatisticsToDB


    Private Delegate Sub DelegateWriteDataDeviceCPUPercentStatisticsToDB2(DateTime As Int64, DeviceID As String, Device As Int64, MonConf As PelbeVel.SNMPMonitorConfiguration, Data As Int32)
    Private InvokeWriteDataDeviceCPUPercentStatisticsToDB2 As DelegateWriteDataDeviceCPUPercentStatisticsToDB2 = AddressOf WriteDataDeviceCPUPercentStatisticsToDB2

    Private Delegate Sub DelegateWriteDataDeviceStorageUsageStatisticsToDB(DateTime As Int64, Device As Int64, monID As Int32, Total As Int64, Used As Int64, Free As Int64, percentfree As Int64, percentused As Int64, loss As Integer)
    Private InvokeWriteDataDeviceStorageUsageStatisticsToDB As DelegateWriteDataDeviceStorageUsageStatisticsToDB = AddressOf WriteDataDeviceStorageUsageStatisticsToDB

    Private Delegate Sub DelegateWriteDataDeviceStorageUsageStatisticsToDB2(DateTime As Int64, DeviceID As String, Device As Int64, MonConf As PelbeVel.SNMPMonitorConfiguration, Total As Int64, Used As Int64, Free As Int64, percentfree As Int64, percentused As Int64, loss As Integer)
    Private InvokeWriteDataDeviceStorageUsageStatisticsToDB2 As DelegateWriteDataDeviceStorageUsageStatisticsToDB2 = AddressOf WriteDataDeviceStorageUsageStatisticsToDB2

    ''' <summary>
    ''' Shared delegate bound to AgentServiceAgentUpdate. AgentUpdate calls it with Invoke, which
    ''' runs the update request synchronously on the caller's thread.
    ''' </summary>
    Public Delegate Sub DelegateAgentUpdate(DeviceID As String, IPAddress As String)
    Public Shared InvokeAgentUpdate As New DelegateAgentUpdate(AddressOf AgentServiceAgentUpdate)

    ''' <summary>
    ''' Gives the server's current local time as a string in the current culture's default date
    ''' format. The Catch path yields Nothing.
    ''' </summary>
    Shared Function GetOOBtime() As String
        Try

            Return Date.Now.ToString
        Catch ex As Exception

        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Number of entries in AgentList at the moment of the call. Entries still waiting for an ID
    ''' from AgentConnectFirstTime are included. If the count throws, the function ends without a
    ''' Return and gives the Integer default 0.
    ''' </summary>
    Shared Function getAgentCount() As Integer
        Try
            Return AgentList.Count
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the shared list object itself rather than a copy. Callers that change it or
    ''' enumerate it directly are not covered by the SyncLock or snapshot rules the rest of this
    ''' class follows.
    ''' </summary>
    Shared Function getAgentList() As List(Of AgentDevice)
        Try
            Return AgentList
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the first entry whose DeviceID matches. If its callback channel is open, the channel
    ''' is closed, then the entry is detached and removed under the lock, and the function returns
    ''' True. When no entry matches, the loop ends and the function falls to End Function, which
    ''' gives the Boolean default False.
    ''' </summary>
    Shared Function removeAgentFromAgentList(DeviceID As String) As Boolean
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    ' The callback proxy is read through ICommunicationObject to see its channel
                    ' state. An entry whose _Callback is Nothing throws on the State read, so the
                    ' Catch returns False and that entry stays in the list.
                    Dim icomm As System.ServiceModel.ICommunicationObject = Agent._Callback
                    If icomm.State = CommunicationState.Opened Then icomm.Close()
                    Agent._Callback = Nothing
                    ' The lock is taken only around the removal. The search above ran on a
                    ' snapshot taken without the lock.
                    SyncLock AgentList
                        AgentList.Remove(Agent)
                    End SyncLock
                    Return True
                End If
            Next
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Request/reply variant for delivering a batch of Windows event log data. The batch is wrapped
    ''' in a syslogQueueData stamped with the server's receive time, the reported IP address, the
    ''' fixed data text "WindowsEventLog" and the AgentEvtelin protocol, so the syslog input queue
    ''' can tell it apart from network syslog. A FaultException is caught with an empty handler,
    ''' which leaves the default False as the result.
    ''' </summary>
    Public Function AgentSendEventDbQueue(ByVal DeviceID As String, IPAddress As String, Eventlog As PelbeVel.DbQueueData) As Boolean Implements IEvtelinAgent.AgentSendEventDbQueue
        Try
            If ServerConfiguration.DebugAgentWindowsEventLogCommunication Then ServerDBlog.SendErrorMessage("AgentService.AgentSendEventDbQueue ", IPAddress & " DeviceID : " & DeviceID & " Received AgentService.SendEventDbQueue Eventlogs to the server")
            Dim queueevent As New syslogQueueData
            queueevent.datetime = Date.Now
            queueevent.SourceAddresse = IPAddress
            queueevent.data = "WindowsEventLog"
            queueevent.EvtProtocol = PelbeVel.EventProtocol.AgentEvtelin
            queueevent.EventQueueData = Eventlog
            ' Enqueueing and the LastAccess update run on a thread-pool task, so the agent gets
            ' its True answer without waiting. A failure inside the task is not seen by this Catch
            ' and does not change the reply.
            Threading.Tasks.Task.Run(Sub()
                                         SyslogInputQueue.Putsyslogdata(queueevent)
                                         'Update Agent Lastaccess
                                         For Each Agent As AgentDevice In AgentList.ToList
                                             If DeviceID = Agent.DeviceID Then
                                                 Agent.LastAccess = Date.Now
                                                 Exit For
                                             End If
                                         Next
                                     End Sub)

            Return True
        Catch ex As ServiceModel.FaultException
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.AgentSendEventDbQueue ", "Error in AgentSendEventDbQueue : From " & IPAddress & " : " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' One-way form of AgentSendEventDbQueue with the same wrapping and background enqueue. There
    ''' is no reply, so a failure only shows in the server error log.
    ''' </summary>
    Public Sub AgentSendEventDbQueueOneWay(ByVal DeviceID As String, IPAddress As String, Eventlog As PelbeVel.DbQueueData) Implements IEvtelinAgent.AgentSendEventDbQueueOneWay
        Try
            If ServerConfiguration.DebugAgentWindowsEventLogCommunication Then ServerDBlog.SendErrorMessage("AgentService.AgentsendEventDbQueueOneWay ", IPAddress & " DeviceID : " & DeviceID & " Received AgentService.AgentsendEventDbQueueOneWay Eventlogs to the server")
            Dim queueevent As New syslogQueueData
            queueevent.datetime = Date.Now
            queueevent.SourceAddresse = IPAddress
            queueevent.data = "WindowsEventLog"
            queueevent.EvtProtocol = PelbeVel.EventProtocol.AgentEvtelin
            queueevent.EventQueueData = Eventlog
            Threading.Tasks.Task.Run(Sub()
                                         SyslogInputQueue.Putsyslogdata(queueevent)
                                         'Update Agent Lastaccess
                                         For Each Agent As AgentDevice In AgentList.ToList
                                             If DeviceID = Agent.DeviceID Then
                                                 Agent.LastAccess = Date.Now
                                                 Exit For
                                             End If
                                         Next
                                     End Sub)
        Catch ex As ServiceModel.FaultException
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.AgentsendEventDbQueueOneWay ", "Error in AgentsendEventDbQueueOneWay : From " & IPAddress & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the server's local clock. If reading it throws, the function falls through and
    ''' returns the Date default value.
    ''' </summary>
    Public Function AgentGetServerTime() As Date Implements IEvtelinAgent.AgentGetServerTime
        Try
            Return Date.Now
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Returns True whenever the call reaches the server. It does not touch LastAccess or any list
    ''' entry, so it only proves the session is still usable from the agent's side.
    ''' </summary>
    Public Function AgentImAlive(ByVal DeviceID As String, DeviceIP As String) As Boolean Implements IEvtelinAgent.AgentImAlive
        Try

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub AgentSendResponseTime(ByVal DeviceID As String, ByVal IPAddress As String, ByVal ResponseTime As Integer) Implements IEvtelinAgent.AgentSendResponseTime
        Try

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Registers a known agent by its device ID. Earlier entries with the same ID are removed, the
    ''' callback channel is captured, close and fault handlers are hooked to the channel, and a
    ''' Connected entry is added. AgentConnected is then raised so AgentConnect can read the agent's
    ''' version and configuration. The function returns False only if something before the final
    ''' Return throws.
    ''' </summary>
    Public Function AgentLogon(deviceid As String, AgentIP As String) As Boolean Implements IEvtelinAgent.AgentLogon
        Try
            Dim clientEndpoint As ServiceModel.Channels.RemoteEndpointMessageProperty

            Dim incomingProperties As ServiceModel.Channels.MessageProperties = OperationContext.Current.IncomingMessageProperties
            ' TryCast yields Nothing when the message has no remote endpoint property. The audit
            ' text below always reads clientEndpoint.Address, so such a message ends the logon in
            ' the Catch with False before anything is registered.
            clientEndpoint = TryCast(incomingProperties(ServiceModel.Channels.RemoteEndpointMessageProperty.Name), ServiceModel.Channels.RemoteEndpointMessageProperty)
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.AgentLogon", "Session ID " & OperationContext.Current.SessionId & " - Device ID [" & deviceid & "]  from " & clientEndpoint.Address.ToString)
            CreateEvtelinAgentAuditEvent(AgentIP, deviceid, "AgentService.AgentLogon : Session ID " & OperationContext.Current.SessionId & " - Device ID [" & deviceid & "]  from " & clientEndpoint.Address.ToString, PelbeVel.SeverityTypes.Notice)
            ' The lock covers the whole replace-and-add step. This keeps two concurrent logons for
            ' the same device from both seeing an empty list and both adding an entry.
            SyncLock AgentList
                ' A reconnecting agent arrives on a new session. Dropping entries with the same
                ' DeviceID keeps one entry per device ID. The old session's channel can still
                ' close later, but clientClosed matches on SessionID, so it will not remove the
                ' new entry.
                Dim alist = AgentList.FindAll(Function(lcl As AgentDevice) lcl.DeviceID = deviceid)
                If alist.Count > 0 Then
                    For Each at In alist
                        ServerDBlog.SendErrorMessage("AgentService.AgentLogon ", "Removed Device because it already exist " & at.DeviceID & " " & at.AgentIP)
                        AgentList.Remove(at)
                        CreateEvtelinAgentAuditEvent(AgentIP, deviceid, "AgentService.AgentLogon : Removed Device because it already exist " & at.DeviceID & " " & at.AgentIP, PelbeVel.SeverityTypes.Notice)
                    Next
                End If

                ' GetCallbackChannel returns the proxy for calling the agent back on this same
                ' duplex session. Every Shared AgentService* function uses this proxy through
                ' AgentDevice._Callback.
                AgentCallBack = OperationContext.Current.GetCallbackChannel(Of ICallBackEvtelinAgent)()
                Dim incomingProps As ServiceModel.Channels.MessageProperties = OperationContext.Current.IncomingMessageProperties
                Dim IContextChan As IContextChannel = OperationContext.Current.Channel
                ' The channel's OperationTimeout is set to five minutes for a logged-on agent,
                ' compared with fifteen seconds for a first-time connection.
                OperationContext.Current.Channel.OperationTimeout = New TimeSpan(0, 5, 0)

                ' Closing and Faulted both go to clientClosed, so the entry leaves AgentList
                ' whether the session ends cleanly or breaks. If both events fire for one channel,
                ' the second call finds no entry and does nothing.
                AddHandler OperationContext.Current.Channel.Closing, AddressOf clientClosed
                AddHandler OperationContext.Current.Channel.Faulted, AddressOf clientClosed

                ' The device ID doubles as the display Name here. The session ID is stored so
                ' clientClosed and SetDeviceIDOnAgent can find this entry by session later.
                Dim AgentDevice As New AgentDevice
                AgentDevice.Name = deviceid
                AgentDevice.DeviceID = deviceid
                AgentDevice.AgentIP = AgentIP
                AgentDevice.LoginTime = Date.Now
                AgentDevice.SessionID = OperationContext.Current.SessionId
                AgentDevice._Callback = AgentCallBack
                AgentDevice.State = PelbeVel.AgentState.Connected
                AgentList.Add(AgentDevice)
                CreateEvtelinAgentAuditEvent(AgentIP, deviceid, "AgentService.AgentLogon : Added Device to Agentlist  " & AgentDevice.DeviceID & " " & AgentDevice.AgentIP, PelbeVel.SeverityTypes.Informational)
                ServerDBlog.SendErrorMessage("AgentService.AgentLogon ", "Added device to Agentlist " & AgentDevice.DeviceID & " " & AgentDevice.AgentIP)
            End SyncLock
            ' The event is raised after the lock is released and on a separate task, so the logon
            ' reply is sent without waiting for the version and configuration callbacks that
            ' AgentConnect makes.
            Threading.Tasks.Task.Run(Sub() RaiseEvent AgentConnected(deviceid))
            Return True
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.AgentLogon", "Error in AgentLogon " & ex.Message.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs for the AgentConnected event and also when an agent calls it directly. For each entry
    ''' with this DeviceID, it asks the agent for its version and configuration over the callback
    ''' channel. It copies a non-empty update URL onto the entry and reconciles the reported version
    ''' with the one stored on the loaded device record.
    ''' </summary>
    Public Sub AgentConnect(ByVal DeviceID As String) Implements IEvtelinAgent.AgentConnect
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.AgentConnect", " DeviceID : " & DeviceID)
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    ' AgentServiceGetAgentVersion returns the text "No Information" when no entry
                    ' with a callback matches or the callback fails. This is why that exact string
                    ' is tested below. When AgentConnectFirstTime raised the event, DeviceID is
                    ' empty, and the version comes from the first entry whose ID is still empty.
                    Dim AgentVersionFromAgent As String = AgentServiceGetAgentVersion(Agent.DeviceID, Agent.AgentIP)
                    Dim DevAgentVersion As String = getAgentVersionFromLoadedDevice(DeviceID)
                    ' The configuration is only used for its AgentUpdateURL. An empty URL leaves
                    ' any URL already on the entry unchanged.
                    Dim AgentConfig = AgentServiceGetAgentConfiguration(Agent.DeviceID)
                    If Not IsNothing(AgentConfig) Then
                        Dim updateurl = AgentConfig.AgentUpdateURL
                        If Not String.IsNullOrEmpty(updateurl) Then
                            Agent.AgentUpdateURL = updateurl
                        End If
                    End If
                    If ServerConfiguration.DebugAgentCommunication Then
                        ServerDBlog.SendErrorMessage("AgentService.Agentconnect", " AgentVer : " & AgentVersionFromAgent)
                        ServerDBlog.SendErrorMessage("AgentService.Agentconnect", " DevAgentVersion : " & DevAgentVersion)
                    End If
                    ' Nothing is recorded unless the agent gave a real version. Example: the
                    ' stored version is "1.2.0" and the agent reports "1.3.0". The entry gets
                    ' LastStatus "Agent Updated to 1.3.0" and AgentVersion "1.3.0". If the two are
                    ' equal, only AgentVersion is set.
                    If Not String.IsNullOrEmpty(AgentVersionFromAgent) AndAlso AgentVersionFromAgent <> "No Information" Then
                        If Not String.IsNullOrEmpty(DevAgentVersion) Then
                            If AgentVersionFromAgent <> DevAgentVersion Then
                                If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.Agentconnect", " Agent Updated to " & AgentVersionFromAgent)
                                Agent.LastStatus = "Agent Updated to " & AgentVersionFromAgent
                                Agent.AgentVersion = AgentVersionFromAgent
                            Else
                                Agent.AgentVersion = AgentVersionFromAgent
                            End If
                        Else
                            ' The device record has no version yet, so the agent's version is
                            ' written both to the entry and, through
                            ' setAgentVersionInLoadedDevice, to the loaded device record. This is
                            ' the only branch that writes to the record.
                            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.Agentconnect", " AgentVer is nothing. AgentVer = " & AgentVersionFromAgent)
                            Agent.AgentVersion = AgentVersionFromAgent
                            setAgentVersionInLoadedDevice(Agent.DeviceID, AgentVersionFromAgent)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.AgentConnect", "Error in AgentConnect : DeviceID " & DeviceID & " - " & ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Registers an agent that has no device ID yet, keyed by host name. Earlier entries with the
    ''' same Name are removed. The new entry has an empty DeviceID and state WaitingForID until the
    ''' server assigns an ID through SetDeviceIDOnAgent, which finds the entry by its session ID.
    ''' </summary>
    Public Sub AgentConnectFirstTime(Hostname As String, AgentIP As String) Implements IEvtelinAgent.AgentConnectFirstTime
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.AgentConnectFirstTime", "Session ID " & OperationContext.Current.SessionId & " - Hostname [" & Hostname & "]  from " & OperationContext.Current.Channel.RemoteAddress.Uri.ToString)
            CreateEvtelinAgentAuditEvent(AgentIP, Hostname, "AgentService.AgentConnectFirstTime : Session ID " & OperationContext.Current.SessionId & " - Hostname [" & Hostname & "]  from " & OperationContext.Current.Channel.RemoteAddress.Uri.ToString, PelbeVel.SeverityTypes.Informational)
            SyncLock AgentList

                ' Duplicates are matched on Name here, because AgentLogon's DeviceID match cannot
                ' work while the ID is empty.
                Dim alist = AgentList.FindAll(Function(lcl As AgentDevice) lcl.Name = Hostname)
                If alist.Count > 0 Then
                    For Each at In alist
                        ServerDBlog.SendErrorMessage("AgentService.AgentLogon ", "Removed Device because it already exist " & at.Name & " " & at.AgentIP)
                        AgentList.Remove(at)
                    Next
                End If


                AgentCallBack = OperationContext.Current.GetCallbackChannel(Of ICallBackEvtelinAgent)()
                Dim incomingProperties As ServiceModel.Channels.MessageProperties = OperationContext.Current.IncomingMessageProperties
                Dim IContextChan As IContextChannel = OperationContext.Current.Channel
                ' This session gets a fifteen-second OperationTimeout instead of the five minutes
                ' a logged-on agent gets.
                OperationContext.Current.Channel.OperationTimeout = New TimeSpan(0, 0, 15)
                AddHandler OperationContext.Current.Channel.Closing, AddressOf clientClosed
                AddHandler OperationContext.Current.Channel.Faulted, AddressOf clientClosed


                Dim AgentDevice As New AgentDevice
                AgentDevice.Name = Hostname
                ' The empty DeviceID keeps this entry out of every DeviceID-based lookup that uses
                ' a real ID. AgentExist also treats an empty ID as absent.
                AgentDevice.DeviceID = ""
                AgentDevice.AgentIP = AgentIP
                AgentDevice.LoginTime = Date.Now
                AgentDevice.SessionID = OperationContext.Current.SessionId
                AgentDevice._Callback = AgentCallBack
                AgentDevice.State = PelbeVel.AgentState.WaitingForID
                AgentList.Add(AgentDevice)

                ' Raised with the empty DeviceID. Task.Run returns at once, so the task does not
                ' wait for the lock, and AgentConnect does not take it.
                Threading.Tasks.Task.Run(Sub() RaiseEvent AgentConnected(AgentDevice.DeviceID))

                ServerDBlog.SendErrorMessage("AgentService.AgentConnectFirstTime ", "Added device to Agentlist status WaitingForID " & AgentDevice.Name & " " & AgentDevice.AgentIP)
            End SyncLock
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.AgentConnectFirstTime", "Error in AgentConnectFirstTime : Hostname " & Hostname & " " & AgentIP & " - " & ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Linear scan of the loaded device records in mHostObject for the first SyslogHost with this
    ''' DeviceID. It returns that record's AgentVersion, or Nothing when none matches or the scan
    ''' throws. AgentConnect treats Nothing and empty alike as "no stored version".
    ''' </summary>
    Private Function getAgentVersionFromLoadedDevice(DeviceID As String) As String
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.getAgentVersionFromLoadedDevice", " DeviceID : " & DeviceID)
            ' The records are keyed by address string elsewhere in this class, so finding a device
            ' by its ID needs this full enumeration instead of a key lookup.
            Dim dicEnumerator As IDictionaryEnumerator = mHostObject.GetEnumerator
            While dicEnumerator.MoveNext

                Dim DeviceEntry As DictionaryEntry = dicEnumerator.Current
                Dim DeviceDetail As SyslogHost = DeviceEntry.Value
                If DeviceDetail.DeviceID = DeviceID Then
                    Return DeviceDetail.AgentVersion
                End If
            End While
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.getAgentVersionFromLoadedDevices", "Error in  setAgentVersionInLoadedDevices : DeviceID " & DeviceID)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same scan as getAgentVersionFromLoadedDevice. It writes the version into the first record
    ''' with this DeviceID and stops; when none matches, nothing changes.
    ''' </summary>
    Private Sub setAgentVersionInLoadedDevice(DeviceID As String, AgentVersion As String)
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.SetAgentVersionInLoadedDevice", " DeviceID : " & DeviceID & " Version " & AgentVersion)
            Dim dicEnumerator As IDictionaryEnumerator = mHostObject.GetEnumerator
            While dicEnumerator.MoveNext

                Dim DeviceEntry As DictionaryEntry = dicEnumerator.Current
                Dim DeviceDetail As SyslogHost = DeviceEntry.Value
                If DeviceDetail.DeviceID = DeviceID Then
                    DeviceDetail.AgentVersion = AgentVersion
                    Return
                End If
            End While
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.SetAgentVersionInLoadedDevice", "Error in  setAgentVersionInLoadedDevices : DeviceID " & DeviceID & " Version " & AgentVersion)
        End Try

    End Sub

    ''' <summary>
    ''' Records an audit event for the reconnect and nothing else. The success path has no Return,
    ''' so the caller receives the Boolean default False either way.
    ''' </summary>
    Public Function AgentReconnect(DeviceID As String, IPAddress As String) As Boolean Implements IEvtelinAgent.AgentReconnect
        Try
            CreateEvtelinAgentAuditEvent(IPAddress, DeviceID, "AgentService.AgentReconnect : Reconnect Called " & DeviceID & " " & IPAddress, PelbeVel.SeverityTypes.Notice)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the loaded device by the address string the agent reports. It copies its monitor
    ''' collection into a new SnmpMonitorList for the reply. An unknown address or an error gives
    ''' Nothing; a known device with no monitors gives an empty list.
    ''' </summary>
    Public Function Agent_getAllLoadedMonitors(DeviceID As String, IPAddress As String) As PelbeVel.SnmpMonitorList Implements IEvtelinAgent.Agent_getAllLoadedMonitors
        Dim Monitors As New PelbeVel.SnmpMonitorList
        Dim SNMPMons As PelbeVel.SNMPMonitorCollection
        Try
            If mHostObject.ContainsKey(IPAddress) Then
                SNMPMons = mHostObject(IPAddress).getAllLoadedMonitors()
                If Not IsNothing(SNMPMons) Then
                    For Each mon As PelbeVel.SNMPMonitorConfiguration In SNMPMons
                        Monitors.Add(mon)
                    Next
                End If
                Return Monitors
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            ' Return has already taken the list reference before Finally runs, so clearing the
            ' locals here does not change what the caller receives.
            SNMPMons = Nothing
            Monitors = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the device's selected interface list exactly as getWMISelectedInterfaces gives it.
    ''' The list created in the declaration is replaced and never sent. An unknown address or an
    ''' error gives Nothing, and the Finally assignment does not affect the returned reference.
    ''' </summary>
    Public Function Agent_getAllLoadedInterfaces(DeviceID As String, IPAddress As String) As List(Of PelbeVel.SNMP_InterfaceTraffic) Implements IEvtelinAgent.Agent_getAllLoadedInterfaces
        Dim Monitors As New List(Of PelbeVel.SNMP_InterfaceTraffic)
        Try
            If mHostObject.ContainsKey(IPAddress) Then
                'Get all loadedInterfaces
                Monitors = mHostObject(IPAddress).getWMISelectedInterfaces
                Return Monitors
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            Monitors = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Applies a monitor status change reported by the agent. The in-memory monitor on the loaded
    ''' device is updated on a background task. The database status write happens right away on this
    ''' thread, so the database can be updated before the in-memory copy. A Nothing configuration is
    ''' ignored without logging.
    ''' </summary>
    Public Sub Agent_UpdateMonitorStatus(DeviceID As String, IPAddress As String, MonitorConfiguration As PelbeVel.SNMPMonitorConfiguration) Implements IEvtelinAgent.Agent_UpdateMonitorStatus
        Try
            If Not IsNothing(MonitorConfiguration) Then
                If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.Agent_UpdateMonitorStatus", IPAddress & " DeviceID : " & DeviceID & " Sends " & MonitorConfiguration.Description & " Updates Monitor to the server")
                If mHostObject.ContainsKey(IPAddress) Then

                    Threading.Tasks.Task.Run(Sub()
                                                 mHostObject(IPAddress).UpdateSNMPMonitor(MonitorConfiguration)
                                             End Sub)
                End If
                ' This write is not conditional on the device being loaded, so the status still
                ' reaches the database for an address missing from mHostObject.
                ServerDBlog.SNMP_UpdateMonitorStatus(MonitorConfiguration)
            End If
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.Agent_UpdateMonitorStatus", "Error in Agent_UpdateMonitorStatus " & IPAddress & " DeviceID : " & DeviceID & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Device is the address as a 64-bit number, and INET_NTOA turns it into dotted text for the
    ''' log lines. DeviceID is used only in the debug message. The result is whatever
    ''' ServerDBlog.SNMP_AddMonitorData returns, or False if that call throws.
    ''' </summary>
    Public Function Agent_AddMonitorData(DeviceID As String, Device As Int64, Timecollected As Int64, monitorid As Int64, value As Double, valuestr As String, dataloss As Integer, Optional ResponseTime As Integer = 0) As Boolean Implements IEvtelinAgent.Agent_AddMonitorData

        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.AddMonitorData ", INET_NTOA(Device) & " DeviceID : " & DeviceID & " Sends " & monitorid & " data to the server")
            Return ServerDBlog.SNMP_AddMonitorData(Device, Timecollected, monitorid, value, valuestr, dataloss, ResponseTime)
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.AddMonitorData", "Error : From " & INET_NTOA(Device) & " : " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs WriteDataDeviceAddMonitorDataToDB2 synchronously through its delegate. That method
    ''' catches and logs its own errors, so the empty Catch here only sees failures of the Invoke
    ''' itself.
    ''' </summary>
    Public Sub Agent_AddMonitorData2(Datetime As Int64, DeviceID As String, Device As Int64, MonConf As PelbeVel.SNMPMonitorConfiguration, value As Double, valuestr As String, dataloss As Integer, ResponseTime As Integer) Implements IEvtelinAgent.Agent_AddMonitorData2
        Try
            InvokeWriteDataDeviceAddMonitorDataToDB2.Invoke(Datetime, DeviceID, Device, MonConf, value, valuestr, dataloss, ResponseTime)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Routes a result from an agent-run monitor to the loaded device's handler for that monitor
    ''' type. Each branch checks that the device is loaded under the dotted form of Device, then
    ''' queues the handler on a thread-pool task and returns. An error inside a task is not caught
    ''' here. Monitor types not listed are ignored.
    ''' </summary>
    Public Sub WriteDataDeviceAddMonitorDataToDB2(DateTime As Int64, DeviceID As String, Device As Int64, MonConf As PelbeVel.SNMPMonitorConfiguration, value As Double, valuestr As String, dataloss As Integer, responsetime As Integer)
        Try

            If Not IsNothing(MonConf) Then
                ' Only the Windows service branch passes the separate time, value, text, loss and
                ' response-time arguments. The other branches pass just MonConf, so their results
                ' must travel inside the configuration object.
                Select Case MonConf.MonType
                    Case PelbeVel.MonitorType.HTTPGet
                        If mHostObject.ContainsKey(INET_NTOA(Device)) Then
                            Threading.Tasks.Task.Run(Sub()
                                                         mHostObject(INET_NTOA(Device)).SaveMonitorDataFromAgent2(MonConf)
                                                     End Sub)

                        End If
                    Case PelbeVel.MonitorType.Pop3
                        'Pop3 Monitor
                        If mHostObject.ContainsKey(INET_NTOA(Device)) Then
                            Threading.Tasks.Task.Run(Sub()
                                                         mHostObject(INET_NTOA(Device)).SaveMonitorDataFromAgent2(MonConf)
                                                     End Sub)

                        End If
                    ' The task's lambda looks the device up again when it runs. If the device
                    ' leaves mHostObject between the ContainsKey check and that moment, the lookup
                    ' fails inside the task.
                    Case PelbeVel.MonitorType.WMIPERF_WindowsService
                        If mHostObject.ContainsKey(INET_NTOA(Device)) Then
                            Threading.Tasks.Task.Run(Sub()
                                                         mHostObject(INET_NTOA(Device)).MonitorWMI_WindowsService_Agent(MonConf, DateTime, value, valuestr, dataloss, responsetime)
                                                     End Sub)

                        End If
                    ' VB Case blocks do not fall through, so HttpContentCompare matches here and
                    ' does nothing. It does not run the FileCount handler below.
                    Case PelbeVel.MonitorType.HttpContentCompare
                    Case PelbeVel.MonitorType.WMIPERF_FileCount
                        If mHostObject.ContainsKey(INET_NTOA(Device)) Then

                            Threading.Tasks.Task.Run(Sub()
                                                         mHostObject(INET_NTOA(Device)).MonitorWMI_FileCount_Agent(MonConf)
                                                     End Sub)
                        End If
                    Case PelbeVel.MonitorType.CommandLine
                        If mHostObject.ContainsKey(INET_NTOA(Device)) Then

                            Threading.Tasks.Task.Run(Sub()
                                                         mHostObject(INET_NTOA(Device)).CommandLineMonitorOutputHandler_Agent(MonConf)
                                                     End Sub)
                        End If
                    Case PelbeVel.MonitorType.PowerShellWindowsDHCP 'PowerShell Windows DHCP
                        If mHostObject.ContainsKey(INET_NTOA(Device)) Then

                            Threading.Tasks.Task.Run(Sub()

                                                         mHostObject(INET_NTOA(Device)).MonitorPowershell_WindowsDHCP_Agent(MonConf)
                                                     End Sub)
                        End If
                    Case PelbeVel.MonitorType.PowerShellFailoverStatus
                        If mHostObject.ContainsKey(INET_NTOA(Device)) Then

                            Threading.Tasks.Task.Run(Sub()
                                                         mHostObject(INET_NTOA(Device)).MonitorPowershell_WindowsDHCPFailoverStatus_Agent(MonConf)
                                                     End Sub)
                        End If
                    Case PelbeVel.MonitorType.WMIPERF_FileLastModified
                        If mHostObject.ContainsKey(INET_NTOA(Device)) Then

                            Threading.Tasks.Task.Run(Sub()
                                                         mHostObject(INET_NTOA(Device)).MonitorWMI_FileLastModified_Agent(MonConf)
                                                     End Sub)
                        End If
                End Select
            End If

        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WriteDataDeviceAddMonitorDataToDB2 ", "Error " & INET_NTOA(Device) & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Passes a network-style monitor result (HTTP, HTTPS, certificate, FTP, ICMP, TCP)
    ''' synchronously to WriteDataDeviceAddNetworkMonitorDataToDB. That method logs its own errors,
    ''' and the empty Catch covers only the Invoke.
    ''' </summary>
    Public Sub Agent_AddNetworkMonitorData(DateTime As Int64, DeviceID As String, Device As Int64, MonConf As PelbeVel.SNMPMonitorConfiguration, Mondata As PelbeVel.SNMP_Data) Implements IEvtelinAgent.Agent_AddNetworkMonitorData
        Try
            InvokeWriteDataDeviceAddNetworkMonitorDataToDB.Invoke(DateTime, DeviceID, Device, MonConf, Mondata)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Unlike the AddMonitorData2 path, these handlers run directly on the calling thread, so the
    ''' agent's one-way or request call is not finished until the loaded device has processed
    ''' MonData. Each branch is skipped when the dotted address is not in mHostObject.
    ''' </summary>
    Public Sub WriteDataDeviceAddNetworkMonitorDataToDB(DateTime As Int64, DeviceID As String, Device As Int64, MonConf As PelbeVel.SNMPMonitorConfiguration, MonData As PelbeVel.SNMP_Data)
        Try
            If Not IsNothing(MonConf) Then
                Select Case MonConf.MonType
                    Case PelbeVel.MonitorType.HttpGetURL
                        If mHostObject.ContainsKey(INET_NTOA(Device)) Then

                            mHostObject(INET_NTOA(Device)).MonitorHTTPGET_URL_Agent(MonConf, DateTime, MonData)
                        End If
                    Case PelbeVel.MonitorType.ICMP
                        If mHostObject.ContainsKey(INET_NTOA(Device)) Then

                            mHostObject(INET_NTOA(Device)).MonitorICMPConnect_Agent(MonConf, DateTime, MonData)
                        End If
                    Case PelbeVel.MonitorType.HttpsGetURL
                        If mHostObject.ContainsKey(INET_NTOA(Device)) Then

                            mHostObject(INET_NTOA(Device)).MonitorHTTPSGET_URL_Agent(MonConf, DateTime, MonData)
                        End If
                    Case PelbeVel.MonitorType.HttpsCertificateCheck
                        If mHostObject.ContainsKey(INET_NTOA(Device)) Then

                            mHostObject(INET_NTOA(Device)).MonitorHTTPSCertificate_URL_Agent(MonConf, DateTime, MonData)
                        End If
                    Case PelbeVel.MonitorType.FtpFileTransfer
                        If mHostObject.ContainsKey(INET_NTOA(Device)) Then

                            mHostObject(INET_NTOA(Device)).MonitorFTP_Agent(MonConf, DateTime, MonData)
                        End If
                    ' These empty Case labels match their types and do nothing, since VB does not
                    ' fall through. DNS_NSLookupDomain therefore does not reach the TCP branch
                    ' below, and LDAP is likewise ignored.
                    Case PelbeVel.MonitorType.DHCP_Scope
                    Case PelbeVel.MonitorType.DNS_Monitor
                    Case PelbeVel.MonitorType.DHCP_Database_Size
                    Case PelbeVel.MonitorType.DNS_NSLookupDomain
                    Case PelbeVel.MonitorType.TCP
                        If mHostObject.ContainsKey(INET_NTOA(Device)) Then

                            mHostObject(INET_NTOA(Device)).MonitorTCPConnect_Agent(MonConf, DateTime, MonData)
                        End If
                    Case PelbeVel.MonitorType.LDAP
                End Select
            End If
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WriteDataDeviceAddNetworkMonitorDataToDB ", "Error " & INET_NTOA(Device) & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the process data carried in Monitor through ServerDBlog and returns that result. With
    ''' debug logging on, Monitor.ProcessMonitorData is read for the message before the write. On
    ''' any error, the Catch logs it and falls to End Function, giving False.
    ''' </summary>
    Public Function Agent_AddMonitorProcessData(DeviceID As String, IPAddress As String, Monitor As PelbeVel.SNMPMonitorConfiguration) As Boolean Implements IEvtelinAgent.Agent_AddMonitorProcessData
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.AddMonitorProcessData ", IPAddress & " DeviceID : " & DeviceID & " Sends Process data for " & Monitor.ProcessMonitorData.ProcessName & " to the server")
            Return ServerDBlog.SNMP_AddMonitorProcessData(Monitor)
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.AddMonitorProcessData ", "Error " & IPAddress & " DeviceID : " & DeviceID & " : " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Answers True as soon as the list is accepted. Adding the services to the loaded device
    ''' happens later on a task that also does the address lookup, so an unknown address is silently
    ''' skipped. A Nothing list also answers True without queuing anything.
    ''' </summary>
    Public Function Agent_SendWindowsServiceInfo(DeviceID As String, IPAddress As String, WindowsServices As List(Of PelbeVel.WindowsServiceInfo)) As Boolean Implements IEvtelinAgent.Agent_SendWindowsServiceInfo
        Try
            If Not IsNothing(WindowsServices) Then


                If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.SendWindowsServiceInfo ", IPAddress & " DeviceID : " & DeviceID & " Sends " & WindowsServices.Count & " serviceinfos to the server")
                Threading.Tasks.Task.Run(Sub()
                                             If mHostObject.ContainsKey(IPAddress) Then
                                                 mHostObject(IPAddress).addWindowsServiceInfo(WindowsServices)
                                             End If
                                         End Sub)
            End If
            Return True
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.SendWindowsServiceInfo", "Error " & IPAddress & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores the uptime, which the debug text describes in seconds, directly on the loaded device.
    ''' An unknown address is ignored.
    ''' </summary>
    Public Sub Agent_SendSystemUptime(DeviceID As String, IPAddress As String, SystemUptime As Int64) Implements IEvtelinAgent.Agent_SendSystemUptime
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.SendSystemUptime ", IPAddress & " DeviceID : " & DeviceID & " SystemUptime in Seconds " & SystemUptime)
            If mHostObject.ContainsKey(IPAddress) Then
                mHostObject(IPAddress).SystemUptime = SystemUptime
            End If
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.Agent_SendSystemUptime", "Error " & IPAddress & " DeviceID : " & DeviceID & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Receives one interface's raw performance counters and timestamps from the agent. The device
    ''' is checked on this thread, and the values are passed unchanged to saveWMIInOutAllCounters on
    ''' a background task, so no rate or delta is computed in this class.
    ''' </summary>
    Public Sub Agent_SendInterfaceCounters(DeviceID As String, MonitorTime As Date, ipaddress As String, Ifinterface As Integer, Timestamp_Sys100NS As Double, Timestamp_PerfTime As Double, Frequency_PerfTime As Double, Frequency_Sys100NS As Double, IfInOctets As Double, NodeIfOutOctets As Double, NodeIfInUcastPkts As Double, NodeIfInNUcastPkts As Double, NodeIfInDiscards As Double, NodeIfInErrors As Double, NodeIfInUnknownProtos As Double, NodeIfOutUcastPkts As Double, NodeIfOutNUcastPkts As Double, NodeIfOutDiscards As Double, NodeIfOutErrors As Double, NodeIfOutQlen As Double, Failed As Boolean, NodeAdminStatus As Integer, NodeOperStatus As Integer, NodeLastChange As Integer, StatusText As String, Speed As Double, InterfaceType As Integer) Implements IEvtelinAgent.Agent_SendInterfaceCounters
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("Agent_SendInterfaceCounters ", ipaddress & " DeviceID : " & DeviceID & " Interface " & Ifinterface)
            If mHostObject.ContainsKey(ipaddress) Then
                Threading.Tasks.Task.Run(Sub()

                                             mHostObject(ipaddress).saveWMIInOutAllCounters(MonitorTime, ipaddress, Ifinterface, Timestamp_Sys100NS, Timestamp_PerfTime, Frequency_PerfTime, Frequency_Sys100NS, IfInOctets, NodeIfOutOctets, NodeIfInUcastPkts, NodeIfInNUcastPkts, NodeIfInDiscards, NodeIfInErrors, NodeIfInUnknownProtos, NodeIfOutUcastPkts, NodeIfOutNUcastPkts, NodeIfOutDiscards, NodeIfOutErrors, NodeIfOutQlen, Failed, NodeAdminStatus, NodeOperStatus, NodeLastChange, StatusText, Speed, InterfaceType)
                                         End Sub)

            End If
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.Agent_SendInterfaceCounters", "Error " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Older storage path that carries only a monitor ID. The worker resolves the configuration
    ''' from the loaded device, whereas the "2" variant receives it from the agent.
    ''' </summary>
    Public Sub Agent_WriteDataDeviceStorageUsageStatisticsToDB(DateTime As Int64, Device As Int64, monID As Int32, Total As Int64, Used As Int64, Free As Int64, percentfree As Int64, percentused As Int64, loss As Integer) Implements IEvtelinAgent.Agent_WriteDataDeviceStorageUsageStatisticsToDB

        Try
            InvokeWriteDataDeviceStorageUsageStatisticsToDB.Invoke(DateTime, Device, monID, Total, Used, Free, percentfree, percentused, loss)
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WriteDataDeviceStorageUsageStatisticsToDB", "Error " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Storage path where the agent sends the monitor configuration itself. The worker is run
    ''' synchronously through its delegate.
    ''' </summary>
    Public Sub Agent_WriteDataDeviceStorageUsageStatisticsToDB2(DateTime As Int64, DeviceID As String, Device As Int64, MonConf As PelbeVel.SNMPMonitorConfiguration, Total As Int64, Used As Int64, Free As Int64, percentfree As Int64, percentused As Int64, loss As Integer) Implements IEvtelinAgent.Agent_WriteDataDeviceStorageUsageStatisticsToDB2
        Try
            InvokeWriteDataDeviceStorageUsageStatisticsToDB2.Invoke(DateTime, DeviceID, Device, MonConf, Total, Used, Free, percentfree, percentused, loss)
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WriteDataDeviceStorageUsageStatisticsToDB2", "Error " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing checks that the device is loaded before the indexer lookup. A missing address makes
    ''' the lookup fail with an exception, which the Catch logs with the dotted address.
    ''' </summary>
    Public Sub WriteDataDeviceStorageUsageStatisticsToDB2(DateTime As Int64, DeviceID As String, Device As Int64, MonConf As PelbeVel.SNMPMonitorConfiguration, Total As Int64, Used As Int64, Free As Int64, percentfree As Int64, percentused As Int64, loss As Integer)

        Try
            If Not IsNothing(MonConf) Then
                mHostObject(INET_NTOA(Device)).MonitorWMI_Storage_Agent(MonConf, DateTime, Total, Used, Free, percentfree, percentused, loss)
            End If

        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WriteDataDeviceStorageUsageStatisticsToDB2", "Error " & INET_NTOA(Device) & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves monID to a loaded monitor on the device and feeds the totals to the same
    ''' MonitorWMI_Storage_Agent handler the "2" path uses. A monitor ID the device has not loaded
    ''' gives Nothing and the data is dropped without logging.
    ''' </summary>
    Public Sub WriteDataDeviceStorageUsageStatisticsToDB(DateTime As Int64, Device As Int64, monID As Int32, Total As Int64, Used As Int64, Free As Int64, percentfree As Int64, percentused As Int64, loss As Integer)


        Try
            Dim MonConf As PelbeVel.SNMPMonitorConfiguration = mHostObject(INET_NTOA(Device)).getMonitorLoaded(monID)
            If Not IsNothing(MonConf) Then
                mHostObject(INET_NTOA(Device)).MonitorWMI_Storage_Agent(MonConf, DateTime, Total, Used, Free, percentfree, percentused, loss)
            End If

        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WriteDataDeviceStorageUsageStatisticsToDB", "Error " & INET_NTOA(Device) & " Monitor " & monID & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Older CPU path without a monitor configuration. The worker writes the percentage straight to
    ''' the database by numeric device address instead of going through a loaded monitor.
    ''' </summary>
    Public Sub Agent_WriteDataDeviceCPUPercentStatisticsToDB(DateTime As Int64, Device As Int64, Data As Int32) Implements IEvtelinAgent.Agent_WriteDataDeviceCPUPercentStatisticsToDB

        Try
            InvokeWriteDataDeviceCPUPercentStatisticsToDB.Invoke(DateTime, Device, Data)
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WriteDataDeviceCPUPercentStatisticsToDB ", "Error " & INET_NTOA(Device) & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the CPU percentage through ServerDBlog with the device's numeric address and the
    ''' agent's timestamp.
    ''' </summary>
    Public Sub WriteDataDeviceCPUPercentStatisticsToDB(DateTime As Int64, Device As Int64, Data As Int32)
        Try
            ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(DateTime, Device, Data)
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WriteDataDeviceCPUPercentStatisticsToDB ", "Error " & INET_NTOA(Device) & " : " & ex.Message)
        End Try
    End Sub

    Public Sub Agent_WriteDataDeviceCPUPercentStatisticsToDB2(DateTime As Int64, DeviceID As String, Device As Int64, MonConf As PelbeVel.SNMPMonitorConfiguration, Data As Int32) Implements IEvtelinAgent.Agent_WriteDataDeviceCPUPercentStatisticsToDB2
        Try
            InvokeWriteDataDeviceCPUPercentStatisticsToDB2.Invoke(DateTime, DeviceID, Device, MonConf, Data)
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WriteDataDeviceCPUPercentStatisticsToDB2 ", "Error " & INET_NTOA(Device) & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Hands the CPU value to the loaded device's CPU monitor handler with the agent's
    ''' configuration. A missing address fails in the indexer and is logged.
    ''' </summary>
    Public Sub WriteDataDeviceCPUPercentStatisticsToDB2(DateTime As Int64, DeviceID As String, Device As Int64, MonConf As PelbeVel.SNMPMonitorConfiguration, Data As Int32)
        Try
            mHostObject(INET_NTOA(Device)).MonitorWMI_CPU_Agent(MonConf, DateTime, Data)
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WriteDataDeviceCPUPercentStatisticsToDB2 ", "Error " & INET_NTOA(Device) & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Older memory path. Used, free and largest-block values go through the delegate to a direct
    ''' database write keyed by numeric address.
    ''' </summary>
    Public Sub Agent_WriteDataDeviceMemUsageStatisticsToDB(DateTime As Int64, Device As Int64, Used As Int64, Free As Int64, Largest As Int64) Implements IEvtelinAgent.Agent_WriteDataDeviceMemUsageStatisticsToDB

        Try
            InvokeWriteDataDeviceMemUsageStatisticsToDB.Invoke(DateTime, Device, Used, Free, Largest)
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WriteDataDeviceMemUsageStatisticsToDB ", "Error " & INET_NTOA(Device) & " : " & ex.Message)
        End Try
    End Sub

    Public Sub WriteDataDeviceMemUsageStatisticsToDB(DateTime As Int64, Device As Int64, Used As Int64, Free As Int64, Largest As Int64)

        Try
            ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(DateTime, Device, Used, Free, Largest)
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WriteDataDeviceMemUsageStatisticsToDB ", "Error " & INET_NTOA(Device) & " : " & ex.Message)
        End Try
    End Sub

    Public Sub Agent_WriteDataDeviceMemUsageStatisticsToDB2(DateTime As Int64, DeviceID As String, Device As Int64, MonConf As PelbeVel.SNMPMonitorConfiguration, Used As Int64, Free As Int64, Largest As Int64) Implements IEvtelinAgent.Agent_WriteDataDeviceMemUsageStatisticsToDB2
        Try
            InvokeWriteDataDeviceMemUsageStatisticsToDB2.Invoke(DateTime, DeviceID, Device, MonConf, Used, Free, Largest)
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WriteDataDeviceMemUsageStatisticsToDB2 ", "Error " & INET_NTOA(Device) & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the memory figures to the loaded device's memory monitor handler. An address not in
    ''' mHostObject ends in the Catch.
    ''' </summary>
    Public Sub WriteDataDeviceMemUsageStatisticsToDB2(DateTime As Int64, DeviceID As String, Device As Int64, MonConf As PelbeVel.SNMPMonitorConfiguration, Used As Int64, Free As Int64, Largest As Int64)
        Try
            mHostObject(INET_NTOA(Device)).MonitorWMI_Memory_Agent(MonConf, DateTime, Used, Free, Largest)
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WriteDataDeviceMemUsageStatisticsToDB2 ", "Error " & INET_NTOA(Device) & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Virtual memory counterpart of the older memory path, with the same direct database write
    ''' through its delegate.
    ''' </summary>
    Public Sub Agent_WriteDataDeviceVirtualMemUsageStatisticsToDB(DateTime As Int64, Device As Int64, Used As Int64, Free As Int64, Largest As Int64) Implements IEvtelinAgent.Agent_WriteDataDeviceVirtualMemUsageStatisticsToDB
        Try
            InvokeWriteDataDeviceVirtualMemUsageStatisticsToDB.Invoke(DateTime, Device, Used, Free, Largest)
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WriteDataDeviceVirtualMemUsageStatisticsToDB ", "Error " & INET_NTOA(Device) & ex.Message)
        End Try
    End Sub

    Private Sub WriteDataDeviceVirtualMemUsageStatisticsToDB(DateTime As Int64, Device As Int64, Used As Int64, Free As Int64, Largest As Int64)
        Try
            ServerDBlog.WriteDataDeviceVirtualMemUsageStatisticsToDB(DateTime, Device, Used, Free, Largest)
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WriteDataDeviceVirtualMemUsageStatisticsToDB ", "Error " & INET_NTOA(Device) & ex.Message)
        End Try
    End Sub

    Public Sub Agent_WriteDataDeviceVirtualMemUsageStatisticsToDB2(DateTime As Int64, DeviceID As String, Device As Int64, MonConf As PelbeVel.SNMPMonitorConfiguration, Used As Int64, Free As Int64, Largest As Int64) Implements IEvtelinAgent.Agent_WriteDataDeviceVirtualMemUsageStatisticsToDB2
        Try
            InvokeWriteDataDeviceVirtualMemUsageStatisticsToDB2.Invoke(DateTime, DeviceID, Device, MonConf, Used, Free, Largest)
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WriteDataDeviceVirtualMemUsageStatisticsToDB2 ", "Error " & INET_NTOA(Device) & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Passes virtual memory figures to the loaded device's handler. It keeps the same rule as the
    ''' other "2" workers: the device must be loaded, or the lookup throws and is logged.
    ''' </summary>
    Private Sub WriteDataDeviceVirtualMemUsageStatisticsToDB2(DateTime As Int64, DeviceID As String, Device As Int64, MonConf As PelbeVel.SNMPMonitorConfiguration, Used As Int64, Free As Int64, Largest As Int64)
        Try

            mHostObject(INET_NTOA(Device)).MonitorWMI_VirtualMemory_Agent(MonConf, DateTime, Used, Free, Largest)

        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WriteDataDeviceVirtualMemUsageStatisticsToDB2 ", "Error " & INET_NTOA(Device) & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Handler for a session channel's Closing and Faulted events. The sender is the channel, whose
    ''' SessionId identifies the entries to drop. Every entry registered from that session is
    ''' removed under the lock with a warning audit event. A second call for the same channel finds
    ''' nothing and only runs the empty search.
    ''' </summary>
    Private Sub clientClosed(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim Closedclientchannel As IClientChannel = sender
        Dim alist As List(Of AgentDevice)
        Try

            SyncLock AgentList

                ' Matching on SessionID instead of DeviceID means a replaced session from an
                ' earlier logon cannot remove the entry of a newer session for the same device.
                alist = AgentList.FindAll(Function(lcl As AgentDevice) lcl.SessionID = Closedclientchannel.SessionId)
                If alist.Count > 0 Then
                    For Each at In alist
                        ServerDBlog.SendErrorMessage("AgentService.ClientClosed ", "Removed Device from Agentlist - session closed " & at.DeviceID & " " & at.AgentIP)
                        CreateEvtelinAgentAuditEvent(at.AgentIP, at.DeviceID, "AgentService.clientClosed : Removed Device from Agentlist - session closed " & at.DeviceID & " " & at.AgentIP, PelbeVel.SeverityTypes.Warning)
                        AgentList.Remove(at)
                    Next
                End If

            End SyncLock
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.ClientClosed ", "Error " & ex.Message)
        Finally
            Closedclientchannel = Nothing
            alist = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Same removal by session as clientClosed, with log and audit texts that name a fault instead
    ''' of a close.
    ''' </summary>
    Private Sub clientFaulted(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim Closedclientchannel As IClientChannel = sender
        Dim alist As List(Of AgentDevice)
        Try

            SyncLock AgentList

                alist = AgentList.FindAll(Function(lcl As AgentDevice) lcl.SessionID = Closedclientchannel.SessionId)
                If alist.Count > 0 Then
                    For Each at In alist
                        ServerDBlog.SendErrorMessage("AgentService.ClientFaulted ", "Removed Device from Agentlist - session closed " & at.DeviceID & " " & at.AgentIP)
                        CreateEvtelinAgentAuditEvent(at.AgentIP, at.DeviceID, "AgentService.clientFaulted : Removed Device from Agentlist - session closed " & at.DeviceID & " " & at.AgentIP, PelbeVel.SeverityTypes.Warning)
                        AgentList.Remove(at)
                    Next
                End If

            End SyncLock
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.ClientFaulted ", "Error " & ex.Message)
        Finally
            Closedclientchannel = Nothing
            alist = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Every Shared AgentServiceWMI* and similar function follows this shape. It scans a snapshot
    ''' for an entry with the DeviceID, forwards the request over that entry's callback channel, and
    ''' returns the agent's answer. IPAddress or Device is used only in log text. An entry whose
    ''' callback is Nothing is skipped and the scan continues, so a later entry with the same ID can
    ''' still answer.
    ''' </summary>
    Public Shared Function AgentServiceWMIgetAllWindowsServicesFromDevice(DeviceID As String, IPAddress As String) As List(Of PelbeVel.WindowsServiceInfo)
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.WMIgetAllWindowsServicesFromDevice ", IPAddress & " DeviceID : " & DeviceID)
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then

                        Return Agent._Callback.WMIgetAllWindowsServicesFromDevice()

                    End If
                End If
            Next
            ' Nothing here means no entry with this DeviceID had a callback. A failed call also
            ' gives Nothing, but through the Catch after logging.
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WMIgetAllWindowsServicesFromDevice ", "Error " & IPAddress & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Asks the agent for one service's status by name. Gives Nothing when no connected agent
    ''' matches or the callback throws.
    ''' </summary>
    Public Shared Function AgentServiceWMIgetWindowsServiceStatusFromDevice(DeviceID As String, IPAddress As String, ServiceName As String) As PelbeVel.WindowsServiceInfo
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.WMIgetWindowsServiceStatusFromDevice ", IPAddress & " DeviceID : " & DeviceID & " Service Name " & ServiceName)
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then

                        Return Agent._Callback.WMIgetWindowsServiceStatusFromDevice(ServiceName)

                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WMIgetWindowsServiceStatusFromDevice ", "Error " & IPAddress & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as the status query but calls the agent's detail operation for the named
    ''' service.
    ''' </summary>
    Public Shared Function AgentServiceWMIgetWindowsServiceStatusDetailFromDevice(ByVal DeviceID As String, ByVal IPAddress As String, ByVal ServiceName As String) As PelbeVel.WindowsServiceInfo
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.AgentServiceWMIgetWindowsServiceStatusDetailFromDevice ", IPAddress & " DeviceID : " & DeviceID & " Service Name " & ServiceName)
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then

                        Return Agent._Callback.WMIgetWindowsServiceStatusDetailFromDevice(ServiceName)

                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.AgentServiceWMIgetWindowsServiceStatusDetailFromDevice ", "Error " & IPAddress & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Asks the agent to start the named service and returns the agent's Integer result. When no
    ''' agent matches, or the call throws, the result is 0.
    ''' </summary>
    Public Shared Function AgentServiceWMIStartWindowsServiceOnDevice(ByVal DeviceID As String, ByVal IPAddress As String, ByVal ServiceName As String) As Integer
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.WMIStartWindowsServiceOnDevice ", IPAddress & " DeviceID : " & DeviceID & " Service Name " & ServiceName)
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then

                        Return Agent._Callback.WMIStartWindowsServiceOnDevice(ServiceName)

                    End If
                End If
            Next
            Return 0
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WMIgetWindowsServiceStatusFromDevice ", "Error " & IPAddress & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Stop counterpart of the start request, with the same 0 result when no agent matches or the
    ''' call fails.
    ''' </summary>
    Public Shared Function AgentServiceWMIStopWindowsServiceOnDevice(ByVal DeviceID As String, ByVal IPAddress As String, ByVal ServiceName As String) As Integer
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.WMIStopWindowsServiceOnDevice ", IPAddress & " DeviceID : " & DeviceID & " Service Name " & ServiceName)
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then

                        Return Agent._Callback.WMIStopWindowsServiceOnDevice(ServiceName)

                    End If
                End If
            Next
            Return 0
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WMIgetWindowsServiceStatusFromDevice ", "Error " & IPAddress & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Returns the agent's process list from its "with exe" query; Nothing when the agent is not
    ''' connected or the call fails.
    ''' </summary>
    Public Shared Function AgentServiceWMIgetAllWindowsProcessesWithExeFromDevice(ByVal DeviceID As String, ByVal IPAddress As String) As List(Of PelbeVel.ProcessInfo)
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.WMIgetAllWindowsProcessesWithExeFromDevice ", IPAddress & " DeviceID : " & DeviceID)
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then

                        Return Agent._Callback.WMIgetAllProcessWithExeFromDevice()

                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WMIgetAllWindowsProcessesWithExeFromDevice ", "Error " & IPAddress & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the agent's full process information list; same Nothing rules as the other list
    ''' queries.
    ''' </summary>
    Public Shared Function AgentServiceWMIgetAllWindowsProcessInformationFromDevice(ByVal DeviceID As String, ByVal IPAddress As String) As List(Of PelbeVel.ProcessInfo)
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.WMIgetAllWindowsProcessInformationFromDevice ", IPAddress & " DeviceID : " & DeviceID)
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then

                        Return Agent._Callback.WMIgetAllProcessInformationFromDevice()

                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WMIgetAllWindowsProcessInformationFromDevice ", "Error " & IPAddress & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the agent's basic process list; Nothing if no entry with a callback matches or the
    ''' call throws.
    ''' </summary>
    Public Shared Function AgentServiceWMIgetAllWindowsProcessFromDevice(ByVal DeviceID As String, ByVal IPAddress As String) As List(Of PelbeVel.ProcessInfo)
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.WMIgetAllWindowsProcessFromDevice ", IPAddress & " DeviceID : " & DeviceID)
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then

                        Return Agent._Callback.WMIgetAllProcessFromDevice()

                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WMIgetAllWindowsProcessFromDevice ", "Error " & IPAddress & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Asks the agent to end the process with this ID, passed as a string. The result is the
    ''' agent's Boolean, or False when no agent matches or the call fails.
    ''' </summary>
    Public Shared Function AgentServiceWMIEndProcessTaskOnDevice(ByVal DeviceID As String, ByVal IPAddress As String, ByVal ProcessID As String) As Boolean
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then

                        Return Agent._Callback.WMIEndProcessTaskOnDevice(ProcessID)

                    End If
                End If
            Next
            Return False
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WMIEndProcessTaskOnDevice ", "Error " & IPAddress & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks the agent to end every process with the given name; False when no agent answers.
    ''' </summary>
    Public Shared Function AgentServiceWMIEndAllProcessTaskOnDevice(ByVal DeviceID As String, ByVal IPAddress As String, ByVal ProcessName As String) As Boolean
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then

                        Return Agent._Callback.WMIEndAllProcessTaskOnDevice(ProcessName)

                    End If
                End If
            Next
            Return False
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WMIEndAllProcessTaskOnDevice ", "Error " & IPAddress & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the agent's installed software list; Nothing when unanswered.
    ''' </summary>
    Public Shared Function AgentServiceWMIgetAllInstalledSoftware(ByVal DeviceID As String, ByVal IPAddress As String) As List(Of PelbeVel.InstalledSoftwareInfo)
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then

                        Return Agent._Callback.WMIgetAllInstalledSoftware()

                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WMIgetAllInstalledSoftware ", "Error " & IPAddress & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the agent's installed hotfix list. Errors are logged under the installed-software
    ''' label.
    ''' </summary>
    Public Shared Function AgentServiceWMIgetAllInstalledHotFixes(ByVal DeviceID As String, ByVal IPAddress As String) As List(Of PelbeVel.InstalledHotfixInfo)
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then

                        Return Agent._Callback.WMIgetAllInstalledHotFixes()

                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WMIgetAllInstalledSoftware ", "Error " & IPAddress & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Asks the agent about one storage device, named by StorageDevice. Device is only used in the
    ''' error log.
    ''' </summary>
    Public Shared Function AgentServiceWMIGetStorageInformation(ByVal DeviceID As String, Device As String, StorageDevice As String) As PelbeVel.StorageData
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then

                        Return Agent._Callback.WMIGetStorageInformation(StorageDevice)

                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WMIGetStorageInformation ", "Error " & Device & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the agent's physical memory figures, or Nothing when no agent with a callback
    ''' matches.
    ''' </summary>
    Public Shared Function AgentServiceWMIGetMemoryInformation(ByVal DeviceID As String, Device As String) As PelbeVel.MemoryData
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then

                        Return Agent._Callback.WMIGetMemoryInformation()

                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WMIGetMemoryInformation ", "Error " & Device & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists the performance class names the agent reports, as plain strings.
    ''' </summary>
    Public Shared Function AgentServiceWMIgetPerformanceClasses(ByVal Deviceid As String, Device As String) As List(Of String)
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = Deviceid Then
                    If Not IsNothing(Agent._Callback) Then

                        Return Agent._Callback.WMIgetPerformanceClasses()

                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WMIgetPerformanceClasses ", "Error " & Device & " DeviceID : " & Deviceid & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same class listing as AgentServiceWMIgetPerformanceClasses, but as WMIClassInformation
    ''' objects from a separate callback.
    ''' </summary>
    Public Shared Function AgentServiceWMIgetPerformanceClassesAsWMIClassInformation(ByVal Deviceid As String, Device As String) As List(Of PelbeVel.WMIClassInformation)
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = Deviceid Then
                    If Not IsNothing(Agent._Callback) Then

                        Return Agent._Callback.WMIgetPerformanceClassesAsWMIClassInformation()

                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.AgentServiceWMIgetPerformanceClassesAsWMIClassInformation ", "Error " & Device & " DeviceID : " & Deviceid & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the counter names of one performance class on the agent; Nothing when unanswered.
    ''' </summary>
    Public Shared Function AgentServiceWMIgetPerformanceCountersFromClass(ByVal DeviceID As String, Device As String, ByVal WMIClass As String) As List(Of String)
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then
                        Return Agent._Callback.WMIgetPerformanceCountersFromClass(WMIClass)
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WMIgetPerformanceCountersFromClass ", "Error " & Device & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Counter listing for a class as WMICounterInformation objects, logged under the same label as
    ''' the string form.
    ''' </summary>
    Public Shared Function AgentServiceWMIgetPerformanceCountersFromClassAsWMICounterInformation(ByVal DeviceID As String, Device As String, ByVal WMIClass As String) As List(Of PelbeVel.WMICounterInformation)
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then
                        Return Agent._Callback.WMIgetPerformanceCountersFromClassAsWMICounterInformation(WMIClass)
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WMIgetPerformanceCountersFromClass ", "Error " & Device & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the instance names of a performance class as reported by the agent.
    ''' </summary>
    Public Shared Function AgentServiceWMIgetAllInstancesFromClass(ByVal DeviceID As String, Device As String, ByVal WMIClass As String) As List(Of String)
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then
                        Return Agent._Callback.WMIgetAllInstancesFromClass(WMIClass)
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WMIgetAllInstancesFromClass ", "Error " & Device & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns the agent's virtual memory figures in the same MemoryData shape as physical memory.
    ''' </summary>
    Public Shared Function AgentServiceWMIGetVirtualMemoryInformation(ByVal DeviceID As String, Device As String) As PelbeVel.MemoryData
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then

                        Return Agent._Callback.WMIGetVirtualMemoryInformation()

                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.WMIGetVirtualMemoryInformation ", "Error " & Device & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the agent's Windows version text; Nothing when the agent is not reachable through
    ''' this list.
    ''' </summary>
    Public Shared Function AgentServiceWMIGetWindowsVersionInformation(ByVal DeviceID As String, Device As String) As String
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then

                        Return Agent._Callback.WMIGetWindowsVersionInformation()

                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.AgentServiceWMIGetWindowsVersionInformation ", "Error " & Device & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the agent's interface list with index and operational status.
    ''' </summary>
    Public Shared Function AgentServiceWMIGetAllNetworkInterfaces(ByVal DeviceID As String, Device As String) As List(Of PelbeVel.SNMP_IfIndexOperationalStatus)
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then
                        Return Agent._Callback.WMIgetAllInterfaces()
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentServiceWMIGetAllNetworkInterfaces ", "Error " & Device & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Asks the agent to discover monitorable resources on its host and returns the proposed
    ''' monitor configurations.
    ''' </summary>
    Public Shared Function AgentServiceHostDiscovery(ByVal DeviceID As String, Device As String) As List(Of PelbeVel.SNMPMonitorConfiguration)
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then
                        Return Agent._Callback.AgentHostDiscovery()
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.HostDiscovery ", "Error " & Device & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the agent's hardware inventory object, or Nothing if no agent with a callback
    ''' answers or the call fails.
    ''' </summary>
    Public Shared Function AgentHWInventory(DeviceID As String, Device As String) As PelbeVel.HWInventoryClass
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then
                        Return Agent._Callback.AgentHWInventory()
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.AgentHWInventory ", "Error " & Device & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Measures how long the agent takes to answer its AgentPing callback and reports it in
    ''' ping-reply form. Example: the agent answers True after 37 ms. The result has IPAddress =
    ''' Device, RTT = 37, TTL = 1 and Status = True. An answer of False gives the same fields with
    ''' Status False.
    ''' </summary>
    Public Shared Function AgentServicePing(ByVal DeviceID As String, Device As String) As PelbeVel.PingReplyStatus
        Dim PingResult As New PelbeVel.PingReplyStatus
        Dim Stopwatch As New Stopwatch
        Dim overallStopwatch As New Stopwatch
        overallStopwatch.Reset()
        overallStopwatch.Start()
        If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.AgentServicePing ", Device & " DeviceID : " & DeviceID)
        Try

            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then
                        ' The stopwatch surrounds only the callback, so RTT is the round trip
                        ' through the duplex channel plus the agent's handling, in milliseconds.
                        Stopwatch.Reset()
                        Stopwatch.Start()
                        Dim pingresultat As Boolean = Agent._Callback.AgentPing()

                        Stopwatch.Stop()
                        If pingresultat = True Then
                            PingResult.IPAddress = Device
                            PingResult.RTT = Stopwatch.ElapsedMilliseconds
                            ' TTL is not a network hop count here. It is 1 for any answered ping
                            ' and 0 when no agent was found.
                            PingResult.TTL = 1
                            PingResult.Status = True
                        Else
                            PingResult.IPAddress = Device
                            PingResult.RTT = Stopwatch.ElapsedMilliseconds
                            PingResult.TTL = 1
                            PingResult.Status = False
                        End If

                        Return PingResult
                    End If
                End If
            Next
            ' No connected agent with a callback matched, so a failed reply with zero RTT and TTL
            ' is returned instead of Nothing.
            PingResult.IPAddress = Device
            PingResult.TTL = 0
            PingResult.RTT = 0
            PingResult.Status = False
            Return PingResult
        Catch ex As ServiceModel.FaultException

            ' VB tests Catch clauses in order, so fault and aborted-channel errors get their own
            ' log text before the general handler. All three return Status False with RTT 0, and
            ' IPAddress stays unset if the failure came before it was filled.
            overallStopwatch.Stop()
            ServerDBlog.SendErrorMessage("AgentService.AgentServicePing ", "Communication Faulted " & Device & " DeviceID : " & DeviceID & " : " & ex.Message)
            PingResult.RTT = 0
            PingResult.Status = False

            Return PingResult
        Catch ex As ServiceModel.CommunicationObjectAbortedException

            overallStopwatch.Stop()
            ServerDBlog.SendErrorMessage("AgentService.AgentServicePing ", "Communication Aborted " & Device & " DeviceID : " & DeviceID & " : " & ex.Message)
            PingResult.RTT = 0
            PingResult.Status = False

            Return PingResult
        Catch ex As Exception

            overallStopwatch.Stop()
            ServerDBlog.SendErrorMessage("AgentService.AgentServicePing ", "Error " & Device & " DeviceID : " & DeviceID & " : " & ex.Message)
            PingResult.RTT = 0
            PingResult.Status = False

            Return PingResult

        Finally
            ' The reference to PingResult was already taken by Return, so clearing the locals here
            ' does not change what the caller receives.
            PingResult = Nothing
            Stopwatch = Nothing
            overallStopwatch = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Asks the agent for its version string. The fallback "No Information" is returned both when
    ''' no connected agent matches and when the call fails. AgentConnect checks for this exact text
    ''' and records nothing in that case.
    ''' </summary>
    Public Shared Function AgentServiceGetAgentVersion(ByVal DeviceID As String, Device As String) As String
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.GetAgentVersion ", Device & " DeviceID : " & DeviceID)

            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then

                        Return Agent._Callback.getAgentVersion()

                    End If
                End If
            Next
            Return "No Information"
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentServiceGetAgentVersion ", "Error " & Device & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return "No Information"
        End Try
    End Function

    ''' <summary>
    ''' Fetches the agent's current configuration object; Nothing when no agent with a callback
    ''' matches or the call fails.
    ''' </summary>
    Public Shared Function AgentServiceGetAgentConfiguration(ByVal DeviceID As String) As PelbeVel.agenconfigurationClass
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.GetAgentVersion ", "DeviceID : " & DeviceID)

            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then
                        Return Agent._Callback.getAgentConfiguration()

                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentServiceGetAgenConfiguration ", "Error DeviceID : " & DeviceID & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends a new configuration to the agent and wraps the agent's Boolean answer in an
    ''' ActionResult. The DeviceID is added to DataString for both answers. No matching agent gives
    ''' Nothing instead of a result. An exception gives a failure result whose text includes the
    ''' exception message.
    ''' </summary>
    Public Shared Function AgentServiceUpdateAgentConfiguration(ByVal DeviceID As String, Configuration As PelbeVel.agenconfigurationClass) As PelbeVel.ActionResult
        Dim ReturnValue As New PelbeVel.ActionResult
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.UpdateAgentConfiguration ", "DeviceID : " & DeviceID)

            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then
                        If Agent._Callback.UpdateAgentConfiguration(Configuration) = True Then
                            ReturnValue.Status = True
                            ReturnValue.StatusText = "Configuration Updated succesfully for DeviceID " & DeviceID
                            ReturnValue.DataString.Add(DeviceID)
                            Return ReturnValue
                        Else
                            ReturnValue.Status = False
                            ReturnValue.StatusText = "Configuration could not be updated for DeviceID " & DeviceID
                            ReturnValue.DataString.Add(DeviceID)
                            Return ReturnValue
                        End If
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentServiceUpdateAgentConfiguration ", "Error DeviceID : " & DeviceID & " : " & ex.Message)
            ReturnValue.Status = False
            ReturnValue.StatusText = "Configuration could not be updated for DeviceID " & DeviceID & " " & ex.Message.ToString
            ReturnValue.DataString.Add(DeviceID)
            Return ReturnValue
        End Try
    End Function

    ''' <summary>
    ''' Pushes new connect and reconnect timer values to the agent and reports the agent's answer in
    ''' an ActionResult. It returns Nothing when no entry with a callback matches, and a failed
    ''' result with the exception text when the call throws.
    ''' </summary>
    Public Shared Function AgentServiceUpdateConnectionTimeout(ByVal DeviceID As String, ConnectTimeout As Integer, ReconnectTimer As Integer) As PelbeVel.ActionResult
        Dim ReturnValue As New PelbeVel.ActionResult
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.UpdateAgentConnectionTimeout ", "DeviceID : " & DeviceID)

            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then
                        If Agent._Callback.UpdateConnectionTimeout(ConnectTimeout, ReconnectTimer) Then

                            ReturnValue.Status = True
                            ReturnValue.StatusText = "Connection Timeout updated succesfully"
                            Return ReturnValue
                        Else
                            ReturnValue.Status = False
                            ReturnValue.StatusText = "Could not Update Agent Connection Timeout"
                            Return ReturnValue
                        End If
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentServiceUpdateConnectionTimeout ", "Error DeviceID : " & DeviceID & " : " & ex.Message)

            ReturnValue.Status = False
            ReturnValue.StatusText = "Could not Update Agent Connection Timeout " & ex.Message.ToString
            Return ReturnValue
        End Try
    End Function

    ''' <summary>
    ''' Copies the first matching entry's fields into an AgentLocalDevice for callers outside this
    ''' class. No callback is made, so an entry without a callback is still reported. The entry's
    ''' State is not copied here, unlike in AgentServiceGetAgentListFromState.
    ''' </summary>
    Public Shared Function AgentServiceGetAgentInformation(ByVal DeviceID As String, Device As String) As PelbeVel.AgentLocalDevice
        Try

            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    Dim RetService As New PelbeVel.AgentLocalDevice
                    RetService.AgentIP = Agent.AgentIP
                    RetService.DeviceID = Agent.DeviceID
                    RetService.LastAccess = Agent.LastAccess
                    RetService.LoginTime = Agent.LoginTime
                    RetService.Name = Agent.Name
                    RetService.SessionID = Agent.SessionID
                    RetService.AgentVersion = Agent.AgentVersion
                    Return RetService


                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.GetAgentInformation ", "Error " & Device & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Starts an agent self-update by running AgentServiceAgentUpdate synchronously through
    ''' InvokeAgentUpdate. Errors from the delegate call are logged with the address and device ID.
    ''' </summary>
    Public Shared Sub AgentUpdate(DeviceID As String, IpAddress As String)
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("Invoke AgentService.AgentUpdate ", IpAddress & " DeviceID : " & DeviceID)
            InvokeAgentUpdate.Invoke(DeviceID, IpAddress)

        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentUpdate ", "Error " & IpAddress & " DeviceID : " & DeviceID & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the update URL to the first entry with this DeviceID and returns True once the call
    ''' returns. There is no null check on the callback, so a failure there ends in the Catch. The
    ''' Catch logs it and falls through, giving False.
    ''' </summary>
    Public Shared Function SetAgentUpdateURL(DeviceID As String, URL As String) As Boolean
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("Invoke AgentService.SetAgentUpdateURL", " DeviceID : " & DeviceID)
            For Each SAgent As AgentDevice In AgentList.ToList
                If SAgent.DeviceID = DeviceID Then
                    SAgent._Callback.SetUpdateAgentURL(URL)
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.SetAgentUpdateURL ", "Error  DeviceID : " & DeviceID & " : " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Marks the first matching entry with a callback as Updating and then calls UpdateAgent on it.
    ''' Because the state is set first, the entry shows Updating even if the callback throws.
    ''' Entries without a callback are logged in debug mode and skipped.
    ''' </summary>
    Private Shared Sub AgentServiceAgentUpdate(DeviceID As String, IPAddress As String)
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentServiceAgentUpdate ", IPAddress & " DeviceID : " & DeviceID)

            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then
                        Agent.LastStatus = "Updating Agent"
                        Agent.State = PelbeVel.AgentState.Updating
                        Agent._Callback.UpdateAgent()
                        If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentServiceAgentUpdate ", "Called UpdateAgent")
                        Return
                    Else
                        If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentServiceAgentUpdate ", "No Callback medthod found")
                    End If
                End If
            Next
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentServiceAgentUpdate ", "Failed to Call UpdateAgent, no devices found in Agentlist")
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.AgentServiceAgentUpdate ", "Error " & IPAddress & " : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the last time event log data arrived from this agent. DateTime.MinValue means no
    ''' entry matches, the agent has not sent event logs, or the lookup failed.
    ''' </summary>
    Public Shared Function AgentServiceGetAgentLastAccess(ByVal DeviceID As String, Device As String) As DateTime
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    Return Agent.LastAccess
                End If
            Next
            Return DateTime.MinValue
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.GetAgentLastAccess ", "Error " & Device & " : " & ex.Message)
            Return DateTime.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Returns the .NET versions the agent reports. The first matching entry is used without
    ''' checking its callback, so a Nothing callback ends in the Catch and gives Nothing.
    ''' </summary>
    Shared Function getAgentDotNetFrameworkVersions(DeviceID As String, Device As String) As List(Of String)
        Try
            If ServerConfiguration.DebugAgentCommunication Then ServerDBlog.SendErrorMessage("AgentService.getAgentDotNetFrameworkVersions ", Device & " DeviceID : " & DeviceID)

            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    Return Agent._Callback.getDotNetVersions()
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.getAgentDotNetFrameworkVersions ", "Error " & Device & " DeviceID : " & DeviceID & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Asks the first matching agent to reboot its machine with the given options, comment and
    ''' time. Return Nothing in a Boolean function yields False, so an unmatched ID and a failed
    ''' call both read as False.
    ''' </summary>
    Public Shared Function AgentServiceWMIRebootDevice(ByVal DeviceId As String, ByVal Device As String, ByVal Enhanced As Boolean, ByVal Comment As String, ByVal Time As Integer) As Boolean
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceId Then
                    Return Agent._Callback.WMIRebootDevice(Enhanced, Comment, Time)
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.RebootDevice ", "Error " & Device & " : " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shutdown counterpart of the reboot request, with the same False result when no agent matches
    ''' or the call fails.
    ''' </summary>
    Public Shared Function AgentServiceWMIShutdownDevice(ByVal DeviceId As String, ByVal Device As String, ByVal Enhanced As Boolean, ByVal Comment As String, ByVal Time As Integer) As Boolean
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceId Then
                    Return Agent._Callback.WMIShutdownDevice(Enhanced, Comment, Time)
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.AgentServiceWMIShutdownDevice ", "Error " & Device & " : " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks the agent to start a process by name and path and returns the agent's Boolean; False
    ''' when no agent matches.
    ''' </summary>
    Public Shared Function AgentServiceWMIStartProcess(ByVal DeviceID As String, ByVal Device As String, ByVal ProcessName As String, ByVal ProcessPath As String) As Boolean
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    Return Agent._Callback.WMIStartProcess(ProcessName, ProcessPath)
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.AgentServiceWMIStartProcess ", "Error " & Device & " : " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs a WMI query string on the agent and returns the DataSet it sends back. Large results
    ''' depend on the raised object-graph limit set on this service.
    ''' </summary>
    Public Shared Function AgentServiceWMIQuery(ByVal DeviceID As String, ByVal Device As String, ByVal WMIQueryString As String) As DataSet
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    Return Agent._Callback.WMIQuery(WMIQueryString)
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.AgentServiceWMIQuery ", "Error " & Device & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Passes a PowerShell query with target host, credential, snap-ins and authentication type to
    ''' the agent, which runs it and returns a DataSetData.
    ''' </summary>
    Public Shared Function AgentServicePowerShellQuery(ByVal DeviceID As String, ByVal Device As String, Host As String, Cred As PelbeVel.DeviceCredential, ByVal QueryString As String, SnapIns As System.Collections.ArrayList, AuthenticationType As String) As PelbeVel.DataSetData
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    Return Agent._Callback.PowershellQuery(Host, Cred, QueryString, SnapIns, AuthenticationType)
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.AgentServicePowerShellQuery ", "Error " & Device & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Asks the agent to discover Windows DHCP resources through PowerShell and returns the monitor
    ''' configurations it proposes.
    ''' </summary>
    Public Shared Function AgentDiscoverHostResoucesPowerShellWindowsDHCP(ByVal DeviceID As String) As List(Of PelbeVel.SNMPMonitorConfiguration)
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    Return Agent._Callback.DiscoverHostResoucesPowerShellWindowsDHCP()
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentService.AgentDiscoverHostResoucesPowerShellWindowsDHCP ", "Error " & DeviceID & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds AgentLocalDevice copies of the entries in the requested state, or of all entries when
    ''' State is Nothing. The result is an empty list when nothing matches and Nothing only if
    ''' building it throws.
    ''' </summary>
    Public Shared Function AgentServiceGetAgentListFromState(State As PelbeVel.AgentState) As List(Of PelbeVel.AgentLocalDevice)
        Dim SelectAgents As List(Of AgentDevice)
        Dim TempAgentList As List(Of PelbeVel.AgentLocalDevice) = New List(Of PelbeVel.AgentLocalDevice)
        Try
            If IsNothing(State) Then
                SelectAgents = AgentList.Select(Function(a) a).ToList
            Else
                SelectAgents = AgentList.Where(Function(a As AgentDevice) a.State = State).ToList
            End If
            If Not IsNothing(SelectAgents) Then
                For Each Agent As AgentDevice In SelectAgents
                    Dim RetService As New PelbeVel.AgentLocalDevice
                    RetService.AgentIP = Agent.AgentIP
                    RetService.AgentStatus = Agent.State
                    RetService.AgentVersion = Agent.AgentVersion
                    RetService.DeviceID = Agent.DeviceID
                    RetService.Name = Agent.Name
                    RetService.LastAccess = Agent.LastAccess
                    RetService.LoginTime = Agent.LoginTime
                    RetService.SessionID = Agent.SessionID
                    TempAgentList.Add(RetService)
                Next
            End If
            Return TempAgentList
        Catch ex As Exception
            Return Nothing
        Finally
            SelectAgents = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the entry by WCF session ID, which is how a WaitingForID entry from
    ''' AgentConnectFirstTime is reached. It tells that agent its assigned device ID and returns the
    ''' agent's answer. The server-side entry's DeviceID is not changed here.
    ''' </summary>
    Public Shared Function SetDeviceIDOnAgent(ByVal DeviceID As String, ByVal SessionID As String) As Boolean
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.SessionID = SessionID Then

                    Return Agent._Callback.SetDeviceID(DeviceID)
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when at least one entry has this non-empty DeviceID, checked under the lock. Empty or
    ''' Nothing IDs give False, and so does an exception, through the function default.
    ''' </summary>
    Shared Function AgentExist(DeviceID As String) As Boolean
        Try

            If Not String.IsNullOrEmpty(DeviceID) Then
                SyncLock AgentList
                    Dim Agent = AgentList.FindAll(Function(lcl As AgentDevice) lcl.DeviceID = DeviceID)
                    If Agent.Count > 0 Then
                        Return True
                    Else
                        Return False
                    End If

                End SyncLock
            Else
                Return False
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Calls GetList on each agent that has a callback and times each call. Neither the list nor
    ''' the elapsed time is kept. A failing agent is caught inside the loop, so the others are still
    ''' called.
    ''' </summary>
    Private Sub getTime()
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Not IsNothing(Agent._Callback) Then
                    Dim Stopwatch As New Stopwatch
                    Stopwatch.Start()
                    Try
                        Dim Devices As List(Of torrafen.Evtelin.Agent.Contracts.Device) = Agent._Callback.GetList
                    Catch ex As Exception
                    End Try
                    Stopwatch.Stop()

                End If
            Next
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Asks the agent to fetch the URL with the given credentials and returns the resulting
    ''' SNMP_Data. Errors are not logged, and both "no agent" and "failed call" give Nothing.
    ''' </summary>
    Public Shared Function AgentServiceGetHTTPTest(ByVal DeviceID As String, ByVal URL As String, ByVal Username As String, ByVal Password As String, ByVal Domain As String) As PelbeVel.SNMP_Data
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then
                        Return Agent._Callback.getHTTPStatus(URL, Username, Password, Domain)
                    End If
                End If
            Next

            Return Nothing

        Catch ex As Exception
            Return Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' HTTPS form of the URL test, with the same Nothing result when no agent with a callback
    ''' answers.
    ''' </summary>
    Public Shared Function AgentServiceGetHTTPSTest(ByVal DeviceID As String, ByVal URL As String, ByVal Username As String, ByVal Password As String, ByVal Domain As String) As PelbeVel.SNMP_Data
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then
                        Return Agent._Callback.getHTTPSStatus(URL, Username, Password, Domain)
                    End If
                End If
            Next
            Return Nothing

        Catch ex As Exception

            Return Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Asks the agent to test an FTP server and folder, in passive mode when PASV is True, and
    ''' returns the agent's SNMP_Data; Nothing when unanswered or on error.
    ''' </summary>
    Public Shared Function AgentServiceGetFTPTest(ByVal DeviceID As String, ByVal Server As String, ByVal Username As String, ByVal Password As String, PASV As Boolean, Folder As String) As PelbeVel.SNMP_Data
        Try
            For Each Agent As AgentDevice In AgentList.ToList
                If Agent.DeviceID = DeviceID Then
                    If Not IsNothing(Agent._Callback) Then
                        Return Agent._Callback.getFTPStatus(Server, Username, Password, PASV, Folder)
                    End If
                End If
            Next
            Return Nothing

        Catch ex As Exception

            Return Nothing
        Finally

        End Try
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean = False ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the first call does any work. Disposing drops this session's reference to its
        ' callback, but the AgentDevice entry in AgentList keeps its own reference.
        If Not Me.disposedValue Then
            If disposing Then
                AgentCallBack = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub


    ''' <summary>
    ''' There is no finalizer in this class, so SuppressFinalize only follows the standard dispose
    ''' pattern.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Each per-session instance connects its own AgentConnected event to its own AgentConnect
    ''' method. So the event raised by a logon on this session is handled by this same instance.
    ''' </summary>
    Public Sub New()

        MyBase.New()

        AddHandler AgentConnected, AddressOf AgentConnect

    End Sub

    ''' <summary>
    ''' Private event, raised only by AgentLogon and AgentConnectFirstTime on a background task, and
    ''' handled by the AgentConnect method hooked up in New.
    ''' </summary>
    Private Event AgentConnected(DeviceID As String)

End Class
