' Serves the agent and network-agent methods of the syslog server manager interface. Agents push
' performance and Windows service data, which is routed by IP address to the host object held in
' mdConfig.mHostObject. List and status queries combine three sources: host configuration in
' mHostObject, the live in-memory lists kept by AgentService and NetworkAgentService, and records
' stored through mdDefaults.ServerDBlog. Most methods catch every exception and turn it into
' False, Nothing, an empty string or a partial result, and only some of them log it, so callers
' must check return values rather than expect faults to propagate.
Imports System.Data.SqlClient
Imports PelbeVel.PowerShellFunctions
Imports System.ServiceModel
Imports System.Management.Automation
Imports System.Text.RegularExpressions
Imports NSSnmpInfo
Imports System.Net

Partial Friend Class CustomerManager
    Inherits MarshalByRefObject
    Implements PelbeVel.ISyslogServerManager


#Region "Agent"
    ''' <summary>
    ''' Hands one memory sample to the host object keyed by the agent's IP address. A sample from an
    ''' IP that has no entry in mHostObject is dropped, and the call still returns True, so True
    ''' means only that no exception occurred. The debug trace goes through SendErrorMessage even
    ''' though it is not an error.
    ''' </summary>
    Public Function AgentPerfMemory(DeviceID As String, IPAddress As String, UTCTime As Long, MemoryUsed As Long, MemoryFree As Long) As Boolean Implements PelbeVel.ISyslogServerManager.AgentPerfMemory
        Try
            If mdConfig.ServerConfiguration.DebugAgentCommunication Then mdDefaults.ServerDBlog.SendErrorMessage("AgentPerfMemory ", IPAddress & " DeviceID : " & DeviceID & " Sends PerfMemoryInformation to the server")
            ' The ContainsKey test keeps the indexer from throwing for an unknown IP.
            If mdConfig.mHostObject.ContainsKey(IPAddress) Then
                mdConfig.mHostObject(IPAddress).AgentAddPerfMem(DeviceID, IPAddress, UTCTime, MemoryUsed, MemoryFree)
            End If
            Return True
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("AgentPerfMemory ", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Accepts the monitor data and reports success without passing it anywhere.
    ''' </summary>
    Public Function AgentSendPerfData(DeviceID As String, IPAddress As String, MonitorID As Integer, MonitorData As PelbeVel.SNMP_Data) As Boolean Implements PelbeVel.ISyslogServerManager.AgentSendPerfData
        Try
            Return True
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("AgentSendPerfData ", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the untyped ArrayList into a typed list before giving it to the host. The For Each
    ''' casts each element to WindowsServiceInfo, so any element of another type raises
    ''' InvalidCastException, which is caught and logged. A Nothing array skips all work and returns
    ''' True.
    ''' </summary>
    Public Function AgentSendWindowsServiceInfo(ipaddress As String, DeviceID As String, WindowsServiceInfoArray As System.Collections.ArrayList) As Boolean Implements PelbeVel.ISyslogServerManager.AgentSendWindowsServiceInfo
        Dim myArray As New System.Collections.Generic.List(Of PelbeVel.WindowsServiceInfo)
        Try
            If Not IsNothing(WindowsServiceInfoArray) Then
                If mdConfig.ServerConfiguration.DebugAgentCommunication Then mdDefaults.ServerDBlog.SendErrorMessage("AgentSendWindowsServiceInfo ", ipaddress & " DeviceID : " & DeviceID & " Sends " & WindowsServiceInfoArray.Count & " serviceinfos to the server")
                For Each item As PelbeVel.WindowsServiceInfo In WindowsServiceInfoArray
                    myArray.Add(item)
                Next
                ' The parameter is passed ByVal, so this only drops the local reference. The
                ' caller's ArrayList is left as it was.
                WindowsServiceInfoArray = Nothing
                If mdConfig.mHostObject.ContainsKey(ipaddress) Then
                    mdConfig.mHostObject(ipaddress).addWindowsServiceInfo(myArray)
                End If
            End If
            Return True
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("AgentSendWindowsSerticeInfo ", ex.Message)

        Finally
            ' The Finally block runs on every exit path, including after the host has received the
            ' list, and empties the temporary list.
            myArray.Clear()
            myArray = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds one AgentLocalDevice for each host in mHostObject whose configuration has
    ''' AgentEnabled set. Host-side fields (group, hostname, state, status) are filled for every
    ''' such host. Agent-side fields are filled only when AgentService.AgentList holds a live agent
    ''' with the same IP and DeviceID, so an enabled but disconnected agent appears with host fields
    ''' only. Any exception discards the partial list and returns Nothing.
    ''' </summary>
    Public Function getAgentList() As List(Of PelbeVel.AgentLocalDevice) Implements PelbeVel.ISyslogServerManager.getAgentList
        Dim ReturnArray As New List(Of PelbeVel.AgentLocalDevice)
        Try


            ' The collection enumerates as DictionaryEntry pairs, so each Value is cast to
            ' SyslogHost, and Nothing entries are skipped.
            For Each key As DictionaryEntry In mdConfig.mHostObject
                Dim currHost As SyslogHost = CType(key.Value, SyslogHost)
                If Not IsNothing(currHost) Then
                    If currHost.DeviceConfiguration.AgentEnabled Then
                        Dim LocalDevice As New PelbeVel.AgentLocalDevice
                        ' getDeviceGroupName reloads the whole group collection from ServerDBlog
                        ' on every call, so this lookup runs once per agent-enabled host.
                        LocalDevice.DeviceGroup = getDeviceGroupName(currHost.DeviceGroup)
                        LocalDevice.Hostname = currHost.Hostname
                        LocalDevice.State = currHost.State
                        LocalDevice.Status = currHost.DeviceConfiguration.Status
                        Dim clAgent As AgentDevice = getAgent(currHost.IPAddress, currHost.DeviceID)

                        If Not IsNothing(clAgent) Then
                            LocalDevice.AgentIP = clAgent.AgentIP
                            LocalDevice.DeviceID = clAgent.DeviceID

                            LocalDevice.LoginTime = clAgent.LoginTime
                            LocalDevice.LastAccess = clAgent.LastAccess
                            LocalDevice.LastStatus = clAgent.LastStatus
                            LocalDevice.AgentVersion = clAgent.AgentVersion
                            LocalDevice.Name = clAgent.Name

                            LocalDevice.SessionID = clAgent.SessionID
                            LocalDevice.AgentStatus = clAgent.State


                            Dim AgentVer As Version = Nothing
                            If Version.TryParse(LocalDevice.AgentVersion, AgentVer) AndAlso AgentVer > New Version("3.1.5391.39519") Then
                                ' The inner Try keeps a failed remote .NET query from dropping the
                                ' agent. DotNetVersions just stays unset.
                                Try
                                    Dim myresult As List(Of String) = AgentService.getAgentDotNetFrameworkVersions(currHost.DeviceID, currHost.IPAddress)

                                    If Not IsNothing(myresult) Then
                                        LocalDevice.DotNetVersions = myresult
                                    End If

                                Catch ex As Exception

                                End Try

                            End If
                            LocalDevice.AgentUpdateURL = clAgent.AgentUpdateURL
                        End If
                        ReturnArray.Add(LocalDevice)
                    End If
                End If
            Next

            Return ReturnArray
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("Error in getAgentPing ", ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Delegates to AgentService only when AgentID is non-empty. For an empty ID or an exception,
    ''' the function ends without a Return and yields the Boolean default False.
    ''' </summary>
    Public Function AgentRemoveAgentFromAgentList(Device As String, AgentID As String) As Boolean Implements PelbeVel.ISyslogServerManager.AgentRemoveAgentFromAgentList
        Try
            If Not String.IsNullOrEmpty(AgentID) Then
                Return AgentService.removeAgentFromAgentList(AgentID)
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the first live agent whose AgentIP equals Device and whose DeviceID equals AgentID.
    ''' getAgentList passes the host IP as Device. Returns Nothing when there is no match or on any
    ''' exception.
    ''' </summary>
    Private Function getAgent(Device As String, AgentID As String) As AgentDevice
        Try
            ' ToList builds a new list, so the loop walks a snapshot of the entries present at
            ' that moment.
            For Each Agent As AgentDevice In AgentService.AgentList.ToList
                If Agent.AgentIP = Device And Agent.DeviceID = AgentID Then
                    Return Agent
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps a group ID to its description by scanning every group returned by GetAllDeviceGroups.
    ''' Returns an empty string when no group matches or the lookup throws. The collection created
    ''' on the previous line is replaced immediately.
    ''' </summary>
    Private Function getDeviceGroupName(ByVal GroupID As Integer) As String
        Try
            Dim myReturn As New PelbeVel.DeviceGroupCollection
            myReturn = mdDefaults.ServerDBlog.GetAllDeviceGroups()
            For Each Group As PelbeVel.DeviceGroupData In myReturn.DeviceGroups
                If GroupID = Group.DeviceGroupID Then Return Group.DeviceGroupDescription
            Next
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' On failure, returns the literal "No Information" rather than Nothing. Version.TryParse
    ''' rejects that text, so the version check in getAgentList treats it like an unknown version.
    ''' </summary>
    Public Function getAgentVersion(DeviceID As String, IPAddress As String) As String Implements PelbeVel.ISyslogServerManager.getAgentVersion
        Try
            Return AgentService.AgentServiceGetAgentVersion(DeviceID, IPAddress)
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("Error in getAgentVersion ", ex.Message)
            Return "No Information"
        End Try
    End Function

    ''' <summary>
    ''' Logs and returns Nothing if AgentService throws.
    ''' </summary>
    Public Function getAgentInformation(DeviceID As String, IPAddress As String) As PelbeVel.AgentLocalDevice Implements PelbeVel.ISyslogServerManager.getAgentInformation
        Try
            Return AgentService.AgentServiceGetAgentInformation(DeviceID, IPAddress)
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("Error in getAgentInformation ", ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returning Nothing from a Date function yields the default Date (midnight, 1 January of year
    ''' 1). Callers see that value, not Nothing, when the lookup fails.
    ''' </summary>
    Public Function getAgentLastAccess(DeviceID As String, IPAddress As String) As Date Implements PelbeVel.ISyslogServerManager.getAgentLastAccess
        Try
            Return AgentService.AgentServiceGetAgentLastAccess(DeviceID, IPAddress)
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("Error in getAgentLastAccess ", ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Forwards the ping request to AgentService and logs any failure under the getAgentPing label.
    ''' </summary>
    Public Function getAgentPing(DeviceID As String, IPAddress As String) As PelbeVel.PingReplyStatus Implements PelbeVel.ISyslogServerManager.getAgentPing
        Try
            Return AgentService.AgentServicePing(DeviceID, IPAddress)
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("Error in getAgentPing ", ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing on any exception, without logging, so an empty list and a failure can be
    ''' told apart only by Nothing.
    ''' </summary>
    Public Function getAgentListFromState(State As PelbeVel.AgentState) As List(Of PelbeVel.AgentLocalDevice) Implements PelbeVel.ISyslogServerManager.getAgentListFromState
        Try
            Return AgentService.AgentServiceGetAgentListFromState(State)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns False on an exception, which callers cannot tell apart from a refusal by
    ''' AgentService.
    ''' </summary>
    Public Function setDeviceIDOnAgent(DeviceID As String, AgentName As String) As Boolean Implements PelbeVel.ISyslogServerManager.setDeviceIDOnAgent
        Try
            Return AgentService.SetDeviceIDOnAgent(DeviceID, AgentName)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Passes the URL through unchanged. Any validation is left to AgentService.
    ''' </summary>
    Public Function SetAgentUpdateURL(DeviceID As String, URL As String) As Boolean Implements PelbeVel.ISyslogServerManager.SetAgentUpdateURL
        Try
            Return AgentService.SetAgentUpdateURL(DeviceID, URL)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function getAgentConfiguration(DeviceID As String) As PelbeVel.agenconfigurationClass Implements PelbeVel.ISyslogServerManager.getAgentConfiguration
        Try
            Return AgentService.AgentServiceGetAgentConfiguration(DeviceID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' ConnectTimeout and ReconnectTimer are forwarded unchanged. Their units and ranges are set by
    ''' AgentService. An exception yields Nothing instead of an ActionResult.
    ''' </summary>
    Public Function AgentUpdateTimeoutSettings(DeviceID As String, ConnectTimeout As Integer, ReconnectTimer As Integer) As PelbeVel.ActionResult Implements PelbeVel.ISyslogServerManager.AgentUpdateTimeoutSettings
        Try
            Return AgentService.AgentServiceUpdateConnectionTimeout(DeviceID, ConnectTimeout, ReconnectTimer)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing instead of an ActionResult when AgentService throws, so callers must test
    ''' for Nothing before reading Status.
    ''' </summary>
    Public Function AgentUpdateAgentConfiguration(DeviceID As String, Configuration As PelbeVel.agenconfigurationClass) As PelbeVel.ActionResult Implements PelbeVel.ISyslogServerManager.AgentUpdateAgentConfiguration
        Try
            Return AgentService.AgentServiceUpdateAgentConfiguration(DeviceID, Configuration)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region


#Region "Network Agent"

    ''' <summary>
    ''' Registers a network agent in two ordered steps. A fresh GUID is first pushed to the live
    ''' session through NetworkAgentService, and only if that succeeds is the record stored through
    ''' ServerDBlog. If the session step fails, nothing is stored. If the store fails, the session
    ''' already carries the new ID. Nothing input, a missing SessionID or UniqeID, and exceptions
    ''' all return False.
    ''' </summary>
    Public Function NetworkAgent_AddNetworkAgent(NetworkAgent As PelbeVel.NetworkAgentLocalDevice) As Boolean Implements PelbeVel.ISyslogServerManager.NetworkAgent_AddNetworkAgent
        Try
            If Not IsNothing(NetworkAgent) Then
                ' VB And evaluates both sides, and both SessionID and UniqeID must be non-empty to
                ' proceed.
                If Not String.IsNullOrEmpty(NetworkAgent.SessionID) And Not String.IsNullOrEmpty(NetworkAgent.UniqeID) Then
                    ' Guid.ToString gives the 36-character hyphenated form, which becomes the
                    ' NetworkAgentID on both the session and the stored record.
                    Dim NewNetworkAgentID As String = Guid.NewGuid.ToString
                    If NetworkAgentService.NetworkAgentSetNetworkAgentID(NetworkAgent.SessionID, NewNetworkAgentID) Then
                        NetworkAgent.NetworkAgentID = NewNetworkAgentID
                        If mdDefaults.ServerDBlog.AddNetworkAgent(NetworkAgent) Then
                            Return True
                        Else
                            Return False
                        End If
                    End If
                End If
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes a network agent by its NetworkAgentID. If the agent is live, its session ID is
    ''' cleared, it is removed from the live list, and the stored record is deleted, and each step
    ''' must succeed before the next runs. If it is not live, only the stored record is deleted. An
    ''' empty NetworkAgentID or an exception yields the default False.
    ''' </summary>
    Public Function NetworkAgent_DeleteNetworkAgent(NetworkAgent As PelbeVel.NetworkAgentLocalDevice) As Boolean Implements PelbeVel.ISyslogServerManager.NetworkAgent_DeleteNetworkAgent
        Try
            If Not IsNothing(NetworkAgent) Then
                If Not String.IsNullOrEmpty(NetworkAgent.NetworkAgentID) Then
                    If NetworkAgentService.NetworkAgentExist(NetworkAgent.NetworkAgentID) Then
                        'Remove it from networkagenrservice list
                        NetworkAgent_SetNetworkAgentID(NetworkAgent.SessionID, "")
                        ' A failure to remove the agent from the live list stops the delete, so
                        ' the stored record survives.
                        If NetworkAgentService.removeNetworkAgentFromAgentList(NetworkAgent.NetworkAgentID) Then
                            If mdDefaults.ServerDBlog.DeleteNetworkAgent(NetworkAgent) Then
                                Return True
                            Else
                                Return False
                            End If
                        Else
                            Return False
                        End If
                    Else
                        If mdDefaults.ServerDBlog.DeleteNetworkAgent(NetworkAgent) Then
                            Return True
                        Else
                            Return False
                        End If
                    End If
                End If
            Else
                Return False
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' SessionID must be non-empty, but NetworkAgentID is only checked for Nothing. An empty string
    ''' is therefore accepted, which is how the delete path clears the ID on a live session.
    ''' </summary>
    Public Function NetworkAgent_SetNetworkAgentID(SessionID As String, NetworkAgentID As String) As Boolean Implements PelbeVel.ISyslogServerManager.NetworkAgent_SetNetworkAgentID
        Try
            If Not String.IsNullOrEmpty(SessionID) And Not IsNothing(NetworkAgentID) Then
                Return NetworkAgentService.NetworkAgentSetNetworkAgentID(SessionID, NetworkAgentID)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Snapshots every agent in NetworkAgentService.NetworkAgentList into NetworkAgentLocalDevice
    ''' objects. Optional fields are copied only when set, and each stored Description is merged in
    ''' by NetworkAgentID. A failed per-agent .NET query is ignored. An exception elsewhere returns
    ''' the entries built so far instead of Nothing.
    ''' </summary>
    Public Function NetworkAgent_getRunningNetworkAgentsList() As List(Of PelbeVel.NetworkAgentLocalDevice) Implements PelbeVel.ISyslogServerManager.NetworkAgent_getRunningNetworkAgentsList
        Dim ReturnList As New List(Of PelbeVel.NetworkAgentLocalDevice)
        Try
            For Each NetworkAgent As NetworkAgentDevice In NetworkAgentService.NetworkAgentList
                Dim NewNetworkAgentDevice As New PelbeVel.NetworkAgentLocalDevice
                NewNetworkAgentDevice.AgentIP = NetworkAgent.AgentIP
                ' A missing version becomes an empty string, so consumers never receive Nothing in
                ' AgentVersion.
                If Not String.IsNullOrEmpty(NetworkAgent.AgentVersion) Then
                    NewNetworkAgentDevice.AgentVersion = NetworkAgent.AgentVersion
                Else
                    NewNetworkAgentDevice.AgentVersion = ""
                End If
                NewNetworkAgentDevice.NetworkAgentID = NetworkAgent.NetworkAgentID
                NewNetworkAgentDevice.UniqeID = NetworkAgent.UniqeID
                NewNetworkAgentDevice.LastAccess = NetworkAgent.LastAccess
                If Not IsNothing(NetworkAgent.LastStatus) Then
                    NewNetworkAgentDevice.LastStatus = NetworkAgent.LastStatus
                End If
                NewNetworkAgentDevice.LoginTime = NetworkAgent.LoginTime
                If Not String.IsNullOrEmpty(NetworkAgent.HostName) Then
                    NewNetworkAgentDevice.HostName = NetworkAgent.HostName
                End If
                NewNetworkAgentDevice.SessionID = NetworkAgent.SessionID
                If Not IsNothing(NetworkAgent.State) Then
                    NewNetworkAgentDevice.State = NetworkAgent.State
                End If
                Try
                    Dim myresult As List(Of String) = NetworkAgentService.NetworkAgentGetDotNetVersions(NetworkAgent.NetworkAgentID, NetworkAgent.AgentIP)
                    If Not IsNothing(myresult) Then
                        NewNetworkAgentDevice.DotNetVersions = myresult
                    End If

                Catch ex As Exception

                End Try
                If Not String.IsNullOrEmpty(NetworkAgent.NetworkAgentID) Then
                    ' A stored record with an empty or Nothing Description yields "". Agents with
                    ' no stored record keep the Description default.
                    Dim RespNA As PelbeVel.NetworkAgentLocalDevice = mdDefaults.ServerDBlog.getNetworkAgent(NewNetworkAgentDevice.NetworkAgentID)
                    If Not IsNothing(RespNA) Then
                        If String.IsNullOrEmpty(RespNA.Description) Then
                            NewNetworkAgentDevice.Description = ""
                        Else
                            NewNetworkAgentDevice.Description = mdDefaults.ServerDBlog.getNetworkAgent(NewNetworkAgentDevice.NetworkAgentID).Description
                        End If
                    End If
                End If

                ReturnList.Add(NewNetworkAgentDevice)


            Next
            Return ReturnList
        Catch ex As Exception
            Return ReturnList
        End Try
    End Function

    ''' <summary>
    ''' An empty NetworkAgentID is rejected with an ActionResult carrying Status False and a
    ''' message, without touching storage. Exceptions are reported the same way, with the exception
    ''' text appended.
    ''' </summary>
    Public Function NetworkAgent_UpdateDescription(NetworkAgentID As String, Description As String) As PelbeVel.ActionResult Implements PelbeVel.ISyslogServerManager.NetworkAgent_UpdateDescription
        Dim myReturn As New PelbeVel.ActionResult
        Try
            If Not String.IsNullOrEmpty(NetworkAgentID) Then
                Return mdDefaults.ServerDBlog.UpdateNetworkAgentDescription(NetworkAgentID, Description)
            Else
                myReturn.Status = False
                myReturn.StatusText = "No NetworkAgenttID applied"
                Return myReturn
            End If
        Catch ex As Exception
            myReturn.Status = False
            myReturn.StatusText = "Error in NetworkAgent_UpdateDescription " & ex.Message.ToString
            Return myReturn
        End Try
    End Function

    ''' <summary>
    ''' Uses the same field mapping as the running list, but for a single agent. Returns the first
    ''' live agent whose NetworkAgentID matches, or Nothing if none matches or an exception occurs.
    ''' Unlike the list version, Description is copied as stored and can be Nothing.
    ''' </summary>
    Public Function NetworkAgent_getRunningNetworkAgentStatus(NetworkAgentID As String) As PelbeVel.NetworkAgentLocalDevice Implements PelbeVel.ISyslogServerManager.NetworkAgent_getRunningNetworkAgentStatus
        Dim ReturnList As New List(Of PelbeVel.NetworkAgentLocalDevice)
        Try
            For Each NetworkAgent As NetworkAgentDevice In NetworkAgentService.NetworkAgentList
                If NetworkAgent.NetworkAgentID = NetworkAgentID Then
                    Dim NewNetworkAgentDevice As New PelbeVel.NetworkAgentLocalDevice
                    NewNetworkAgentDevice.AgentIP = NetworkAgent.AgentIP
                    If Not String.IsNullOrEmpty(NetworkAgent.AgentVersion) Then
                        NewNetworkAgentDevice.AgentVersion = NetworkAgent.AgentVersion
                    Else
                        NewNetworkAgentDevice.AgentVersion = ""
                    End If
                    NewNetworkAgentDevice.NetworkAgentID = NetworkAgent.NetworkAgentID
                    NewNetworkAgentDevice.UniqeID = NetworkAgent.UniqeID
                    NewNetworkAgentDevice.LastAccess = NetworkAgent.LastAccess
                    If Not IsNothing(NetworkAgent.LastStatus) Then
                        NewNetworkAgentDevice.LastStatus = NetworkAgent.LastStatus
                    End If
                    NewNetworkAgentDevice.LoginTime = NetworkAgent.LoginTime
                    If Not String.IsNullOrEmpty(NetworkAgent.HostName) Then
                        NewNetworkAgentDevice.HostName = NetworkAgent.HostName
                    End If
                    NewNetworkAgentDevice.SessionID = NetworkAgent.SessionID
                    If Not IsNothing(NetworkAgent.State) Then
                        NewNetworkAgentDevice.State = NetworkAgent.State
                    End If

                    Try
                        Dim myresult As List(Of String) = NetworkAgentService.NetworkAgentGetDotNetVersions(NetworkAgent.NetworkAgentID, NetworkAgent.AgentIP)
                        If Not IsNothing(myresult) Then
                            NewNetworkAgentDevice.DotNetVersions = myresult
                        End If

                    Catch ex As Exception

                    End Try
                    If Not String.IsNullOrEmpty(NetworkAgent.NetworkAgentID) Then
                        Dim RespNA As PelbeVel.NetworkAgentLocalDevice = mdDefaults.ServerDBlog.getNetworkAgent(NewNetworkAgentDevice.NetworkAgentID)
                        If Not IsNothing(RespNA) Then NewNetworkAgentDevice.Description = RespNA.Description
                    End If
                    Return NewNetworkAgentDevice
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads stored records from ServerDBlog, not the live NetworkAgentService list, so the result
    ''' can include agents that are not connected.
    ''' </summary>
    Public Function NetworkAgent_getNetworkAgentsList() As List(Of PelbeVel.NetworkAgentLocalDevice) Implements PelbeVel.ISyslogServerManager.NetworkAgent_getNetworkAgentsList
        Try
            Return mdDefaults.ServerDBlog.getNetworkAgentsList()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks the agent up in storage by ID and returns Nothing on any exception.
    ''' </summary>
    Public Function NetworkAgent_getNetworkAgent(NetworkAgentID As String) As PelbeVel.NetworkAgentLocalDevice Implements PelbeVel.ISyslogServerManager.NetworkAgent_getNetworkAgent
        Try
            Return mdDefaults.ServerDBlog.getNetworkAgentByID(NetworkAgentID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks only the live NetworkAgentService list. An empty ID returns False without a lookup.
    ''' </summary>
    Public Function NetworkAgent_Exist(NetworkAgentID As String) As Boolean Implements PelbeVel.ISyslogServerManager.NetworkAgent_Exist
        Try
            If Not String.IsNullOrEmpty(NetworkAgentID) Then
                Return NetworkAgentService.NetworkAgentExist(NetworkAgentID)
            Else
                Return False
            End If
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Counts live agents only. The 0 returned on an exception looks the same as having no agents.
    ''' </summary>
    Public Function NetworkAgent_getNetworkAgentCount() As Integer Implements PelbeVel.ISyslogServerManager.NetworkAgent_getNetworkAgentCount
        Try
            Return NetworkAgentService.NetworkAgentList.Count
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Removes the agent from the live list only and leaves its stored record in place. For an
    ''' empty ID or an exception, the function yields the default False.
    ''' </summary>
    Public Function NetworkAgent_RemoveAgentFromAgentList(NetworkAgentID As String) As Boolean Implements PelbeVel.ISyslogServerManager.NetworkAgent_RemoveAgentFromAgentList
        Try
            If Not String.IsNullOrEmpty(NetworkAgentID) Then
                Return NetworkAgentService.removeNetworkAgentFromAgentList(NetworkAgentID)
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Runs the SNMP get through the network agent identified by NetworkAgentID, passing the target
    ''' IP, OID, credentials and Timeout unchanged. Returns Nothing on an exception.
    ''' </summary>
    Public Function NetworkAgent_SNMPGet(NetworkAgentID As String, IPAddress As String, OID As String, SNMPCredentials As PelbeVel.DeviceCredential, Timeout As Integer) As PelbeVel.SNMP_Data Implements PelbeVel.ISyslogServerManager.NetworkAgent_SNMPGet
        Try
            Return NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, OID, SNMPCredentials, Timeout)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Forwards the list of values to set, with the credentials and Timeout, to
    ''' NetworkAgentService. SiteID occupies the position that NetworkAgent_SNMPGet uses for
    ''' NetworkAgentID. Returns Nothing on an exception.
    ''' </summary>
    Public Function NetworkAgent_SNMPSet(SiteID As String, IPAddress As String, Values As List(Of PelbeVel.SNMP_Data_Value), SNMPCredentials As PelbeVel.DeviceCredential, Timeout As Integer) As PelbeVel.SNMP_Data Implements PelbeVel.ISyslogServerManager.NetworkAgent_SNMPSet
        Try
            Return NetworkAgentService.NetworkAgent_SNMPSet(SiteID, IPAddress, Values, SNMPCredentials, Timeout)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region


End Class
