' Reads a Cisco device's SNMP uptime and configuration-change timestamps, either directly or
' through a network agent when an agent ID is given. It turns them into a
' SNMP_NetworkConfigurationStatus holding last boot time, a saved/unsaved verdict and change
' times.
Imports PelbeVel
Imports FGSchedule

Module Network_Conf_Management
#Region "Checking"
    Public Function getCiscoConfigurationStatus(ByVal IPAddress As String, ByVal Cred As DeviceCredential, Optional ByVal NetworkAgentID As String = "") As SNMP_NetworkConfigurationStatus
        Dim CiscoConfStatus As New SNMP_NetworkConfigurationStatus
        Try
            Dim SNMPIP As New NSSnmpInfo.SNMP_Info
            ' Both operands are evaluated, so a Nothing Cred throws and the catch returns Nothing.
            ' Callers get Nothing for missing input or for any SNMP failure.
            If IsNothing(IPAddress) = False And IsNothing(Cred.CommunityRead) = False Then


                Dim runTime As Long
                If String.IsNullOrEmpty(NetworkAgentID) = False Then
                    ' Reads the standard sysUpTime OID through the agent, the same value the
                    ' direct path reads with get_snmpuptime.
                    runTime = NetworkAgent_SNMP_Generel.get_SNMPTimeTickByNetworkAgent(NetworkAgentID, IPAddress, Cred, "1.3.6.1.2.1.1.3.0")
                Else
                    runTime = SNMPIP.get_snmpuptime(IPAddress, Cred.CommunityRead, Cred.CommunityWrite, 3000, 2, Cred.ProtocolVersion)
                End If

                CiscoConfStatus.Uptime = runTime
                CiscoConfStatus.UptimeString = mdSyslogFunctions.getPrettyTimeFromSysUptime(runTime)
                Dim CurrentTime = DateTime.Now
                ' Uptime is in hundredths of a second, and one hundredth is 100,000 TimeSpan
                ' ticks. For example, 360,000 gives 3.6e10 ticks, one hour, so LastBoot is one
                ' hour before now.
                Dim uptimeSpan As New TimeSpan(runTime * 100000)
                Dim LastBoot = CurrentTime.AddMilliseconds(-uptimeSpan.TotalMilliseconds)
                CiscoConfStatus.LastBoot = LastBoot

                Dim RunningConfLastChanged As Long
                If String.IsNullOrEmpty(NetworkAgentID) = False Then
                    RunningConfLastChanged = NetworkAgent_Cisco_Entity.getSNMPCiscoRunningLastChangedByNetworkAgent(NetworkAgentID, IPAddress, Cred)
                Else
                    RunningConfLastChanged = SNMPIP.getSNMPCiscoRunningLastChanged(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion)
                End If


                Dim RunningConfLastSaved As Long
                If String.IsNullOrEmpty(NetworkAgentID) = False Then
                    RunningConfLastSaved = NetworkAgent_Cisco_Entity.getSNMPCiscoRunningLastSavedByNetworkAgent(NetworkAgentID, IPAddress, Cred)
                Else
                    RunningConfLastSaved = SNMPIP.getSNMPCiscoRunningLastSaved(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion)
                End If

                Dim compareResult As String
                ' Both values are uptime stamps. A running-config change stamped later than the
                ' last save means the change has not been saved.
                If RunningConfLastChanged > RunningConfLastSaved Then
                    CiscoConfStatus.RunningConfigurationSaved = False
                    compareResult = "Configuration is not saved"
                Else
                    compareResult = "Configuration is OK"
                    CiscoConfStatus.RunningConfigurationSaved = True
                End If
                Dim StartupConfLastChanged As Long
                If String.IsNullOrEmpty(NetworkAgentID) = False Then
                    StartupConfLastChanged = NetworkAgent_Cisco_Entity.getSNMPCiscoStartupLastChangedByNetworkAgent(NetworkAgentID, IPAddress, Cred)
                Else
                    StartupConfLastChanged = SNMPIP.getSNMPCiscoStartupLastChanged(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion)
                End If

                ' Subtracting each stamp from the current uptime gives the ticks elapsed since
                ' that event, which are then converted.
                CiscoConfStatus.LastRunningConfChange = mdSyslogFunctions.getDatetimeFromTimeticks((runTime - RunningConfLastChanged))
                CiscoConfStatus.LastRunningConfSaved = mdSyslogFunctions.getDatetimeFromTimeticks(runTime - RunningConfLastSaved)
                CiscoConfStatus.LastStartupConfChange = mdSyslogFunctions.getDatetimeFromTimeticks(runTime - StartupConfLastChanged)
                Return CiscoConfStatus
            Else
                Return Nothing
            End If


        Catch ex As Exception
            Return Nothing
        Finally
            ' Return has already captured the object, so clearing the local here does not affect
            ' what the caller receives.
            CiscoConfStatus = Nothing
        End Try

    End Function
#End Region

End Module
