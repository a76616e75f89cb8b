Imports PelbeVel

Partial Public Class SyslogHost

#Region "Availability Monitor"

    ''' <summary>
    ''' Reads sysUpTime with the availability timeout and retries. Directly, SNMPUptimeWithResponse
    ''' raises ReturnSNMPUptime or ReturnSNMPUptimeError, which the constructor wires to
    ''' SNMPUptime_Success and SNMPUptime_Error. Through a network agent the reply is handed to the
    ''' same two handlers here.
    ''' </summary>
    Public Sub AvailabilityMonitor_SNMP()
        Try
            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                Dim Uptime As SNMP_Data = snmpClient.SNMPUptimeWithResponse(mIPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, "", DeviceConfiguration.AvailabilityTimeout, DeviceConfiguration.AvailabilityRetryCount, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                If Uptime.Status Then QueueAvailability(1, Uptime.ResponseTime) Else QueueAvailability(1)
            Else
                Dim snmpres As SNMP_Data = Nothing
                If NetworkAgentService.NetworkAgentExist(DeviceConfiguration.NetworkAgentID) Then
                    snmpres = NetworkAgentService.NetworkAgent_SNMPGet(DeviceConfiguration.NetworkAgentID, mIPAddress, "1.3.6.1.2.1.1.3.0", DeviceConfiguration.CredentialSNMP, DeviceConfiguration.AvailabilityTimeout)
                End If
                If Not IsNothing(snmpres) AndAlso snmpres.Status Then
                    QueueAvailability(1, snmpres.ResponseTime)
                    SNMPUptime_Success(CLng(snmpres.Value))
                Else
                    QueueAvailability(1)
                    SNMPUptime_Error()
                End If
            End If
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in AvailabilityMonitor_SNMP " & IPAddress, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Pings the device from this server, up to AvailabilityRetryCount times. The first answer
    ''' counts as reachable; when none answers, the last failure text goes to PingUptime_Error.
    ''' </summary>
    Public Sub AvailabilityMonitor_PING()
        Try
            Dim PingResult As SNMP_Data = Nothing
            For i As Integer = 1 To DeviceConfiguration.AvailabilityRetryCount
                PingResult = PingModule.PingReachability(mIPAddress, DeviceConfiguration.AvailabilityTimeout, 128)
                If PingResult.Status Then
                    QueueAvailability(i, PingResult.ResponseTime)
                    Reachability_Success()
                    Exit Sub
                End If
            Next
            QueueAvailability(DeviceConfiguration.AvailabilityRetryCount)
            PingUptime_Error(PingResult.StatusText)
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in AvailabilityMonitor_PING " & IPAddress, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The network agent pings on the device's behalf with the same timeout and retries. An agent
    ''' that is not connected or does not answer counts as a failed ping.
    ''' </summary>
    Public Sub AvailabilityMonitor_PING_NetworkAgent(NetworkAgentID As String)
        Try
            Dim PingResult As SNMP_Data = NetworkAgentService.NetworkAgent_AvailabilityPing(NetworkAgentID, mIPAddress, CStr(DeviceConfiguration.AvailabilityTimeout), CStr(DeviceConfiguration.AvailabilityRetryCount))
            If IsNothing(PingResult) Then
                QueueAvailability(1)
                PingUptime_Error("Network agent " & NetworkAgentID & " did not answer")
            ElseIf PingResult.Status Then
                QueueAvailability(1, PingResult.ResponseTime)
                Reachability_Success()
            Else
                QueueAvailability(1)
                PingUptime_Error(PingResult.StatusText)
            End If
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in AvailabilityMonitor_PING_NetworkAgent " & IPAddress, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The Windows agent is asked over its callback channel whether it is alive. When it answers,
    ''' the system uptime it last sent (seconds, see Agent_SendSystemUptime) is handed on in SNMP
    ''' time ticks, so a restart of the host is seen as with SNMP.
    ''' </summary>
    Public Sub AvailabilityMonitor_Agent()
        Try
            Dim AgentPing As PingReplyStatus = AgentService.AgentServicePing(DeviceConfiguration.DeviceID, mIPAddress)
            If Not IsNothing(AgentPing) AndAlso AgentPing.Status Then
                QueueAvailability(1, CInt(AgentPing.RTT))
                SNMPUptime_Success(SystemUptime * 100)
            Else
                QueueAvailability(1)
                PingUptime_Error("Agent " & DeviceConfiguration.DeviceID & " is not connected or did not answer")
            End If
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in AvailabilityMonitor_Agent " & IPAddress, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A virtual machine counts as available while its power state is poweredOn, as the
    ''' infrastructure connection reports it.
    ''' </summary>
    Public Sub AvailabilityMonitor_VMware()
        Try
            Dim vminfra As vmInfrastructureDevice = vmInfrastructure.vmGetVirttualInfrastructureDeviceByDeviceID(DeviceID)
            If IsNothing(vminfra) Then
                RaiseEvent WriteToErrorLog("AvailabilityMonitor_VMware " & IPAddress, "No virtual machine is mapped to device " & DeviceID)
                Exit Sub
            End If
            Dim Watch As Stopwatch = Stopwatch.StartNew
            Dim vmState As vmGuestInfoState = VirtualInfrastructureConnections.vmInfrastructure_getvmGuestInfoStateByInstanceUUID(vminfra.vmInfrastructureID, vminfra.vmInstanceUUID)
            If IsNothing(vmState) Then
                QueueAvailability(1)
                PingUptime_Error("VMware guest " & vminfra.vmInstanceUUID & " not found")
            ElseIf vmState.PowerState = "poweredOn" Then
                QueueAvailability(1, CInt(Watch.ElapsedMilliseconds))
                Reachability_Success()
            Else
                QueueAvailability(1)
                PingUptime_Error("VMware guest " & vmState.PowerState)
            End If
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in AvailabilityMonitor_VMware " & IPAddress, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A VMware host counts as available while it is connected and powered on. Its uptime
    ''' (seconds) is handed on in SNMP time ticks, so a restart is seen as with SNMP.
    ''' </summary>
    Public Sub AvailabilityMonitor_VMwareHost()
        Try
            Dim vminfra As vmInfrastructureHost = vmInfrastructure.vmGetVirtualInfrastructureHostByDeviceID(DeviceID)
            If IsNothing(vminfra) Then
                RaiseEvent WriteToErrorLog("AvailabilityMonitor_VMwareHost " & IPAddress, "No VMware host is mapped to device " & DeviceID)
                Exit Sub
            End If
            Dim vmStatus As SNMP_Data = VirtualInfrastructureConnections.vmInfrastructure_getvmHostAvailabilityState(vminfra.vmInfrastructureID, vminfra.vmInstanceUUID)
            If IsNothing(vmStatus) Then
                QueueAvailability(1)
                PingUptime_Error("No connection to virtual infrastructure " & vminfra.vmInfrastructureID)
            ElseIf vmStatus.Status Then
                QueueAvailability(1, vmStatus.ResponseTime)
                SNMPUptime_Success(MonitorVMware_Host_SysUptime() * 100)
            Else
                QueueAvailability(1)
                PingUptime_Error(vmStatus.StatusText)
            End If
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in AvailabilityMonitor_VMwareHost " & IPAddress, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Queues one row of the device's availability history for a check: ResponseTimes are the
    ''' milliseconds of the attempts that answered, out of Attempts. When none answered the row
    ''' has availability 0, packet loss 100 and DevState Unresponsive.
    ''' </summary>
    Private Sub QueueAvailability(Attempts As Integer, ParamArray ResponseTimes() As Integer)
        Dim DbQueueData As New DbQueueData
        DbQueueData.CreateAvailability = True
        DbQueueData.Device = mIPAddress
        DbQueueData.UTCTime = DateToUTC(Month(Date.Now), Microsoft.VisualBasic.Day(Date.Now), Date.Now.ToLongTimeString, Date.Today.Year)
        DbQueueData.AvailPacketLoss = (Attempts - ResponseTimes.Length) * 100 \ Attempts
        If ResponseTimes.Length > 0 Then
            DbQueueData.AvailMin = ResponseTimes.Min
            DbQueueData.AvailAvg = CInt(ResponseTimes.Average)
            DbQueueData.AvailMax = ResponseTimes.Max
            DbQueueData.AvailabilityPercent = 100
        Else
            DbQueueData.DevState = DeviceState.Unresponsive
        End If
        ServerDBlog.PutToDBQueue(DbQueueData)
    End Sub

#End Region

End Class
