' Builds the monitor set for one host and stores each monitor that is accepted. Device settings
' are looked up by the address passed in. One of three paths then fills the candidate lists: an
' installed agent, WMI with optional SNMP, or SNMP alone, where the device's sysObjectID selects
' the discovery helpers, called either directly or through a network agent. Separately, a VMware
' credential or the VMHOST device type adds datastore, CPU and memory monitors. The lists are
' drained in a fixed order, monList, then mibList, then vmMonList; each monitor is stamped with
' the numeric address, stored through SNMPAddMonitor and linked to the device only when that store
' succeeds.
Imports FGDBLogging.FGLogServer
Imports PelbeVel.DeviceSettings
Imports PelbeVel.FGProcess
Imports PelbeVel.wcfHypervisor
Imports LiteDB
Imports Microsoft.SqlServer
Imports nsmodules.mdIPAddress
Imports nsmodules.mdSNMP
Imports nsvmware
Imports nsvmware.VMwareAgent
Imports nswcf.mdWCFData
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.ServiceModel
Imports NSslackClient
Imports PelbeVel
Imports NSSWRemoteFileGenerel


Partial Class CustomerManager
    Inherits MarshalByRefObject
    Implements ISyslogServerManager

    ''' <summary>
    ''' Returns True once all three lists have been processed, and False if any step throws. On
    ''' False, monitors stored before the exception stay stored, because nothing here removes them.
    ''' </summary>
    Public Function DiscoverHostResources(ByVal ipaddress As String) As Boolean Implements ISyslogServerManager.DiscoverHostResources
        ' monList collects WMI, agent and VMHOST monitors, and its loop logs every outcome.
        ' mibList collects SNMP monitors, and its loop logs nothing. vmMonList collects only
        ' datastore monitors. The split changes only the logging and the order in which monitors
        ' are stored.
        Dim snmp As New NSSnmpInfo.SNMP_Info
        Dim mibList As New ArrayList
        Dim monList As New ArrayList
        Dim wmiClass As NSWMI.WMIClass
        Dim wmiCred As DeviceCredential
        Dim vmagent As VMwareAgent
        Dim vmcred As DeviceCredential
        Dim vmMonList As New ArrayList
        Try

            ' SendErrorMessage is used here and below for progress messages as well as for real
            ' errors.
            mdDefaults.ServerDBlog.SendErrorMessage("DiscoverHostRessources", "Discovering Host Ressources for : " & ipaddress)
            ' If the lookup by address or getdevicesettings throws, the Catch logs the message and
            ' the method returns False before anything is discovered.
            Dim settings As DeviceSettings = mdConfig.mHostObject(ipaddress).getdevicesettings

            ' AgentEnabled is tested first, so an agent-managed host skips the WMI and SNMP
            ' probing and its WMI and SNMP settings are ignored.
            If Not settings.AgentEnabled Then
                If settings.WMIEnable Then

                    'Connect to host with WMI

                    'Get WMI Host Resources
                    mdDefaults.ServerDBlog.SendErrorMessage("DiscoverHostRessources", "Discovering for Windows with WMI and SNMP")
                    ' WMI monitors are gathered only when a credential ID is set, the credential
                    ' resolves and WMIConnect succeeds. If any of these fails, the SNMP block
                    ' below still runs.
                    If Not String.IsNullOrEmpty(settings.CredentialWMI_ID) Then
                        wmiCred = mdDefaults.ServerDBlog.GetDeviceCredential(settings.CredentialWMI_ID)
                        If Not IsNothing(wmiCred) Then
                            ' WMIAgentLessEventLog is passed to the WMIClass constructor together
                            ' with the credential and the address.
                            wmiClass = New NSWMI.WMIClass(wmiCred, settings.IPAddress, settings.WMIAgentLessEventLog)
                            If wmiClass.WMIConnect(True) Then
                                Dim OSCPUMon As New SNMPMonitorConfiguration

                                ' The OID field holds a pipe-separated triple of WMI class,
                                ' counter property and instance. Here the instance is _Total, so
                                ' one monitor covers all processors together.
                                OSCPUMon.MonAgentType = MonitorAgentType.WMIMon
                                OSCPUMon.MonType = MonitorType.SNMPCPUTotal
                                OSCPUMon.OID = "Win32_PerfRawData_PerfOS_Processor|PercentProcessorTime|_Total"
                                OSCPUMon.Description = "CPU Total"
                                OSCPUMon.Active = True
                                monList.Add(OSCPUMon)

                                ' Storage monitors come from the connected wmiClass. They are
                                ' inserted between the CPU monitor and the memory monitors, so
                                ' they are stored in that order.
                                monList.AddRange(wmiClass.WMIgetHostResourcesStorage())

                                Dim OSMEMMon As New SNMPMonitorConfiguration
                                OSMEMMon.MonAgentType = MonitorAgentType.WMIMon
                                OSMEMMon.MonType = MonitorType.MemoryMon
                                ' MEMORYMONITOR is a keyword, not a dotted OID. MonType and
                                ' MonAgentType identify what is measured.
                                OSMEMMon.OID = "MEMORYMONITOR"
                                OSMEMMon.Description = "Physical Memory"
                                OSMEMMon.Active = True
                                monList.Add(OSMEMMon)

                                Dim OSSWAPMon As New SNMPMonitorConfiguration
                                OSSWAPMon.MonAgentType = MonitorAgentType.WMIMon
                                OSSWAPMon.MonType = MonitorType.VirtualMemoryMon
                                OSSWAPMon.OID = "VIRTUALMEMORYMONITOR"
                                OSSWAPMon.Description = "Virtual Memory"
                                OSSWAPMon.Active = True
                                monList.Add(OSSWAPMon)

                                ' Both DHCP probes use the caller's ipaddress string and the WMI
                                ' credential, not settings.IPAddress.
                                monList.AddRange(PowerShellMonitors.DiscoverHostResoucesPowerShellWindowsDHCP(ipaddress, wmiCred))
                                monList.AddRange(PowerShellMonitors.DiscoverHostResoucesPowerShellWindowsDHCPServerFailoverStatus(ipaddress, wmiCred))

                            Else
                                mdDefaults.ServerDBlog.SendErrorMessage("DiscoverHostRessources", "Could not connect to host with WMI")
                            End If
                        End If
                    End If


                    'Get SNMP Host Ressources
                    If Not String.IsNullOrEmpty(settings.CredentialSNMP_ID) Then
                        ' In the WMI path, SNMP contributes only the DHCP-related monitors, which
                        ' go into mibList. The sysObjectID dispatch below is not used for these
                        ' hosts.
                        mibList.AddRange(snmp.DiscoverHostResoucesSNMPWindowsDHCP(ipaddress, settings.CredentialSNMP.CommunityRead, settings.CredentialSNMP.ProtocolVersion))
                    End If
                ElseIf Not settings.WMIEnable And Not String.IsNullOrEmpty(settings.CredentialSNMP_ID) Then
                    mdDefaults.ServerDBlog.SendErrorMessage("DiscoverHostRessources", "Discovering with SNMP")

                    ' A null ID becomes empty so that StartsWith and Select Case cannot fail on
                    ' Nothing. An empty ID falls through to Case Else.
                    If String.IsNullOrEmpty(settings.SNMP_SysObjectID) Then settings.SNMP_SysObjectID = ""
                    ' The case labels are written without a leading dot. For example,
                    ' ".1.3.6.1.4.1.8072.3.2.10" becomes "1.3.6.1.4.1.8072.3.2.10" and then
                    ' matches its case. The change is made on the settings object itself.
                    If settings.SNMP_SysObjectID.StartsWith(".") Then settings.SNMP_SysObjectID = settings.SNMP_SysObjectID.Remove(0, 1)
                    'Get SNMP Host Ressources

                    Select Case settings.SNMP_SysObjectID
                        ' Matching is exact string equality, so a longer ID under this prefix goes
                        ' to Case Else. Without a network agent, the six helpers query the host
                        ' directly. With one, the same six categories are requested through the
                        ' agent named by NetworkAgentID.
                        Case "1.3.6.1.4.1.674.10892.5"
                            If String.IsNullOrEmpty(settings.NetworkAgentID) Then
                                mibList.AddRange(DiscoverHostRessourcesHWDell.DiscoverHostResoucesHWHDelliDracMem(settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(DiscoverHostRessourcesHWDell.DiscoverHostResoucesHWHDelliDracDisk(settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(DiscoverHostRessourcesHWDell.DiscoverHostResoucesHWHDelliDracPSU(settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(DiscoverHostRessourcesHWDell.DiscoverHostResoucesHWHDelliDracTemp(settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(DiscoverHostRessourcesHWDell.DiscoverHostResoucesHWHDelliDracFAN(settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(DiscoverHostRessourcesHWDell.DiscoverHostResoucesHWHDelliDracVoltage(settings.IPAddress, settings.CredentialSNMP))
                            Else
                                mibList.AddRange(NetworkAgent_DiscoverHostRessourcesHWDell.NetworkAgent_DiscoverHostResoucesHWHDelliDracMem(settings.NetworkAgentID, settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(NetworkAgent_DiscoverHostRessourcesHWDell.NetworkAgent_DiscoverHostResoucesHWHDelliDracDisk(settings.NetworkAgentID, settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(NetworkAgent_DiscoverHostRessourcesHWDell.NetworkAgent_DiscoverHostResoucesHWHDelliDracPSU(settings.NetworkAgentID, settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(NetworkAgent_DiscoverHostRessourcesHWDell.NetworkAgent_DiscoverHostResoucesHWHDelliDracTemp(settings.NetworkAgentID, settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(NetworkAgent_DiscoverHostRessourcesHWDell.NetworkAgent_DiscoverHostResoucesHWHDelliDracFAN(settings.NetworkAgentID, settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(NetworkAgent_DiscoverHostRessourcesHWDell.NetworkAgent_DiscoverHostResoucesHWHDelliDracVoltage(settings.NetworkAgentID, settings.IPAddress, settings.CredentialSNMP))
                            End If

                        ' This case has the same structure as the one above: six hardware
                        ' categories, queried directly or through the network agent.
                        Case "1.3.6.1.4.1.2.3.51.3"
                            If String.IsNullOrEmpty(settings.NetworkAgentID) Then
                                mibList.AddRange(DiscoverHostRessourcesHWIBM.DiscoverHostResoucesHWHIBM_IMM_Mem(settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(DiscoverHostRessourcesHWIBM.DiscoverHostResoucesHWHIBM_IMM_Disk(settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(DiscoverHostRessourcesHWIBM.DiscoverHostResoucesHWHIBM_IMM_PSU(settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(DiscoverHostRessourcesHWIBM.DiscoverHostResoucesHWHIBM_IMM_Temp(settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(DiscoverHostRessourcesHWIBM.DiscoverHostResoucesHWHIBM_IMM_FAN(settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(DiscoverHostRessourcesHWIBM.DiscoverHostResoucesHWHIBM_IMM_Voltage(settings.IPAddress, settings.CredentialSNMP))
                            Else
                                mibList.AddRange(NetworkAgent_DiscoverHostRessourcesHWIBM.NetworkAgent_DiscoverHostResoucesHWHIBM_IMM_Mem(settings.NetworkAgentID, settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(NetworkAgent_DiscoverHostRessourcesHWIBM.NetworkAgent_DiscoverHostResoucesHWHIBM_IMM_Disk(settings.NetworkAgentID, settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(NetworkAgent_DiscoverHostRessourcesHWIBM.NetworkAgent_DiscoverHostResoucesHWHIBM_IMM_PSU(settings.NetworkAgentID, settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(NetworkAgent_DiscoverHostRessourcesHWIBM.NetworkAgent_DiscoverHostResoucesHWHIBM_IMM_Temp(settings.NetworkAgentID, settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(NetworkAgent_DiscoverHostRessourcesHWIBM.NetworkAgent_DiscoverHostResoucesHWHIBM_IMM_FAN(settings.NetworkAgentID, settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(NetworkAgent_DiscoverHostRessourcesHWIBM.NetworkAgent_DiscoverHostResoucesHWHIBM_IMM_Voltage(settings.NetworkAgentID, settings.IPAddress, settings.CredentialSNMP))
                            End If

                        ' Only the network-agent path adds monitors for this ID. It requests seven
                        ' categories, including CPU. With an empty NetworkAgentID, nothing is
                        ' added for this ID.
                        Case "1.3.6.1.4.1.19046.11.1"
                            If String.IsNullOrEmpty(settings.NetworkAgentID) Then
                            Else
                                mibList.AddRange(NetworkAgent_DiscoverHostRessourcesHWLenovo.NetworkAgent_DiscoverHostResoucesHWLenovo_BMC_CPU(settings.NetworkAgentID, settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(NetworkAgent_DiscoverHostRessourcesHWLenovo.NetworkAgent_DiscoverHostResoucesHWLenovo_BMC_Mem(settings.NetworkAgentID, settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(NetworkAgent_DiscoverHostRessourcesHWLenovo.NetworkAgent_DiscoverHostResoucesHWLenovo_BMC_Disk(settings.NetworkAgentID, settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(NetworkAgent_DiscoverHostRessourcesHWLenovo.NetworkAgent_DiscoverHostResoucesHWLenovo_BMC_PSU(settings.NetworkAgentID, settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(NetworkAgent_DiscoverHostRessourcesHWLenovo.NetworkAgent_DiscoverHostResoucesHWLenovo_BMC_Temp(settings.NetworkAgentID, settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(NetworkAgent_DiscoverHostRessourcesHWLenovo.NetworkAgent_DiscoverHostResoucesHWLenovo_BMC_FAN(settings.NetworkAgentID, settings.IPAddress, settings.CredentialSNMP))
                                mibList.AddRange(NetworkAgent_DiscoverHostRessourcesHWLenovo.NetworkAgent_DiscoverHostResoucesHWLenovo_BMC_Voltage(settings.NetworkAgentID, settings.IPAddress, settings.CredentialSNMP))
                            End If

                        Case "1.3.6.1.4.1.12740.17.1"
                            mdDefaults.ServerDBlog.SendErrorMessage("DiscoverHostRessources", "Discovering with SNMP - Equallogic")
                            If String.IsNullOrEmpty(settings.NetworkAgentID) Then
                                ' mibList is replaced rather than appended to. Nothing is lost
                                ' because mibList is still empty at this point in the SNMP-only
                                ' path. If the helper returns Nothing, the guard before the
                                ' mibList loop skips it.
                                mibList = snmp.DiscoverHostResoucesEquallogic(ipaddress, settings.CredentialSNMP.CommunityRead, settings.CredentialSNMP.ProtocolVersion)
                            Else
                                mibList = NetworkAgent_Equllogic.NetworkAgent_DiscoverHostResoucesEquallogic(settings.NetworkAgentID, ipaddress, settings.CredentialSNMP)
                            End If

                        Case "1.3.6.1.4.1.789.2.3"
                            mdDefaults.ServerDBlog.SendErrorMessage("DiscoverHostRessources", "Discovering with SNMP - Netapp")
                            ' This case ignores NetworkAgentID and always queries the host
                            ' directly.
                            mibList = snmp.DiscoverHostResoucesNetApp(ipaddress, settings.CredentialSNMP.CommunityRead, settings.CredentialSNMP.ProtocolVersion)

                        ' Two IDs share this branch. Only this case checks NetworkAgentExist
                        ' before calling through the agent. If the agent is unknown, only the two
                        ' keyword monitors below are added.
                        Case "1.3.6.1.4.1.24681", "1.3.6.1.4.1.55062" 'QNAP
                            mdDefaults.ServerDBlog.SendErrorMessage("DiscoverHostRessources", "Discovering with SNMP - QNAP")
                            If String.IsNullOrEmpty(settings.NetworkAgentID) Then
                                mibList.AddRange(snmp.DiscoverHostResoucesQNAP(ipaddress, settings.CredentialSNMP.CommunityRead, settings.CredentialSNMP.ProtocolVersion))
                            Else
                                If NetworkAgentService.NetworkAgentExist(settings.NetworkAgentID) Then
                                    mibList.AddRange(NetworkAgent_DiscoverHostRessourcesQNAP.NetworkAgent_DiscoverHostResoucesQNAP(settings.NetworkAgentID, ipaddress, settings.CredentialSNMP))
                                End If
                            End If
                            ' These keyword monitors are added whether or not discovery returned
                            ' anything, so every host in this case gets at least CPU and memory
                            ' monitors.
                            Dim CPUMon As New SNMPMonitorConfiguration
                            CPUMon.MonAgentType = MonitorAgentType.SNMPMon
                            CPUMon.MonType = MonitorType.SNMPCPUTotal
                            CPUMon.OID = "CPUMONITOR"
                            CPUMon.Description = "CPU Total"
                            CPUMon.Active = True
                            mibList.Add(CPUMon)

                            Dim memMon As New SNMPMonitorConfiguration
                            memMon.MonAgentType = MonitorAgentType.SNMPMon
                            memMon.MonType = MonitorType.MemoryMon
                            memMon.OID = "MEMORYMONITOR"
                            memMon.Description = "Physical Memory"
                            memMon.Active = True
                            mibList.Add(memMon)

                        ' This ID gets only the generic CPU and memory keyword monitors, and no
                        ' discovery call is made.
                        Case "1.3.6.1.4.1.5951.1"
                            Dim CPUMon As New SNMPMonitorConfiguration
                            CPUMon.MonAgentType = MonitorAgentType.SNMPMon
                            CPUMon.MonType = MonitorType.SNMPCPUTotal
                            CPUMon.OID = "CPUMONITOR"
                            CPUMon.Description = "CPU Total"
                            CPUMon.Active = True
                            mibList.Add(CPUMon)

                            Dim memMon As New SNMPMonitorConfiguration
                            memMon.MonAgentType = MonitorAgentType.SNMPMon
                            memMon.MonType = MonitorType.MemoryMon
                            memMon.OID = "MEMORYMONITOR"
                            memMon.Description = "Physical Memory"
                            memMon.Active = True
                            mibList.Add(memMon)

                        ' Discovery here returns disk monitors, and the result replaces mibList.
                        ' The Nothing check that follows is required, because the three Add calls
                        ' after it would throw on a null list.
                        Case "1.3.6.1.4.1.8072.3.2.10"
                            If String.IsNullOrEmpty(settings.NetworkAgentID) Then
                                mibList = snmp.DiscoverHostResoucesUbuntuDisk(ipaddress, settings.CredentialSNMP.CommunityRead, settings.CredentialSNMP.ProtocolVersion)
                            Else
                                mibList = NetworkAgent_DiscoverHostRessourcesUbuntu.NetworkAgent_DiscoverHostResoucesUbuntuDisk(settings.NetworkAgentID, ipaddress, settings.CredentialSNMP)
                            End If

                            If IsNothing(mibList) Then mibList = New ArrayList

                            Dim CPUMon As New SNMPMonitorConfiguration
                            CPUMon.MonAgentType = MonitorAgentType.SNMPMon
                            CPUMon.MonType = MonitorType.SNMPCPUTotal
                            CPUMon.OID = "CPUMONITOR"
                            CPUMon.Description = "CPU Total"
                            CPUMon.Active = True
                            mibList.Add(CPUMon)

                            Dim memMon As New SNMPMonitorConfiguration
                            memMon.MonAgentType = MonitorAgentType.SNMPMon
                            memMon.MonType = MonitorType.MemoryMon
                            memMon.OID = "MEMORYMONITOR"
                            memMon.Description = "Physical Memory"
                            memMon.Active = True
                            mibList.Add(memMon)

                            Dim swapMon As New SNMPMonitorConfiguration
                            swapMon.MonAgentType = MonitorAgentType.SNMPMon
                            swapMon.MonType = MonitorType.VirtualMemoryMon
                            swapMon.OID = "VIRTUALMEMORYMONITOR"
                            ' The swap monitor reuses the VirtualMemoryMon type that the WMI path
                            ' labels "Virtual Memory".
                            swapMon.Description = "Swap Memory"
                            swapMon.Active = True
                            mibList.Add(swapMon)


                        Case Else
                            If String.IsNullOrEmpty(settings.NetworkAgentID) Then
                                ' Any ID not listed above gets the generic discovery, and its
                                ' result replaces mibList. The prefix test below can then add
                                ' extra monitors to it.
                                mibList = snmp.DiscoverHostResouces(ipaddress, settings.CredentialSNMP.CommunityRead, settings.CredentialSNMP.ProtocolVersion)
                            Else
                                mibList = NetworkAgent_DiscoverHostRessources.NetworkAgent_DiscoverHostResouces(settings.NetworkAgentID, ipaddress, settings.CredentialSNMP)
                            End If

                            ' A dot is appended so that only IDs under enterprise 9 (Cisco),
                            ' such as "1.3.6.1.4.1.9.1.1", match, and not 94 or 9999.
                            If (settings.SNMP_SysObjectID & ".").StartsWith("1.3.6.1.4.1.9.") Then
                                Dim CPUMon As New SNMPMonitorConfiguration
                                CPUMon.MonAgentType = MonitorAgentType.SNMPMon
                                CPUMon.MonType = MonitorType.SNMPCPUTotal
                                CPUMon.OID = "CPUMONITOR"
                                CPUMon.Description = "CPU Total"
                                CPUMon.Active = True
                                mibList.Add(CPUMon)

                                Dim memMon As New SNMPMonitorConfiguration
                                memMon.MonAgentType = MonitorAgentType.SNMPMon
                                memMon.MonType = MonitorType.MemoryMon
                                memMon.OID = "MEMORYMONITOR"
                                memMon.Description = "Physical Memory"
                                memMon.Active = True
                                mibList.Add(memMon)

                                ' PSU and fan inventory follow the same pattern as the hardware
                                ' cases: a direct call, or the agent-routed version when
                                ' NetworkAgentID is set.
                                If String.IsNullOrEmpty(settings.NetworkAgentID) Then
                                    mibList.AddRange(HWInventory_Cisco.DiscoverHostResoucesHWHCiscoPSU(settings.IPAddress, settings.CredentialSNMP))
                                    mibList.AddRange(HWInventory_Cisco.DiscoverHostResoucesHWHCiscoFAN(settings.IPAddress, settings.CredentialSNMP))
                                Else
                                    mibList.AddRange(NetworkAgent_HWInventory_Cisco.NetworkAgent_DiscoverHostResouces_HW_Cisco_PSU(settings.NetworkAgentID, settings.IPAddress, settings.CredentialSNMP))
                                    mibList.AddRange(NetworkAgent_HWInventory_Cisco.NetworkAgent_DiscoverHostResouces_HW_Cisco_FAN(settings.NetworkAgentID, settings.IPAddress, settings.CredentialSNMP))
                                End If

                                ' This DeviceType is compared exactly and case-sensitively. It
                                ' adds a raw CPU monitor on top of the generic CPU monitor added
                                ' above.
                                If settings.DeviceType = "CISCOFTD" Then
                                    If String.IsNullOrEmpty(settings.NetworkAgentID) Then
                                        mibList.AddRange(DiscoverHostRessourcesCiscoFTD.DiscoverHostRessources_Cisco_Firepower_CPURAW_Monitor(settings.IPAddress, settings.CredentialSNMP))
                                    Else
                                        mibList.AddRange(NetworkAgent_DiscoverHostRessourcesCiscoFTD.NetworkAgent_DiscoverHostRessources_Cisco_Firepower_CPURAW_Monitor(settings.NetworkAgentID, settings.IPAddress, settings.CredentialSNMP))
                                    End If
                                End If
                            End If
                    End Select
                End If
            ElseIf settings.AgentEnabled Then


                'Get Windows Host Ressources

                'Agent Mon
                Dim agentMonList As List(Of SNMPMonitorConfiguration) = AgentService.AgentServiceHostDiscovery(settings.DeviceID, settings.IPAddress)
                ' A null or empty result from the agent adds nothing. Items are copied one by one
                ' into monList, so they go through the logged loop below.
                If Not IsNothing(agentMonList) Then
                    If agentMonList.Count > 0 Then
                        For Each agentMon As SNMPMonitorConfiguration In agentMonList
                            monList.Add(agentMon)
                        Next
                    End If
                    agentMonList = Nothing
                End If


                ' The DHCP PowerShell discovery is called with the DeviceID only. The agent is
                ' expected to run it on the host itself.
                Dim PSMonList As List(Of SNMPMonitorConfiguration) = AgentService.AgentDiscoverHostResoucesPowerShellWindowsDHCP(settings.DeviceID)
                If Not IsNothing(PSMonList) Then
                    If PSMonList.Count > 0 Then
                        For Each psMon As SNMPMonitorConfiguration In PSMonList
                            monList.Add(psMon)
                        Next
                    End If
                    PSMonList = Nothing
                End If

            End If

            ' This block runs for every host that has a VMware credential ID, whichever discovery
            ' path ran above.
            If Not String.IsNullOrEmpty(settings.CredentialVMware_ID) Then
                ' The credential is resolved with this class's own GetDeviceCredential, whereas
                ' the WMI path resolves it through ServerDBlog.
                vmcred = GetDeviceCredential(settings.CredentialVMware_ID)
                If Not IsNothing(vmcred) Then

                    vmagent = New VMwareAgent(VMwareSessionType.None)
                    ' If the login fails, no datastore monitors are added and nothing is logged.
                    If vmagent.Login(settings.IPAddress, vmcred) Then

                        'Discover VMWARE Datastores
                        Dim vmdatastoreList As New List(Of vmDatastore)
                        vmdatastoreList = vmagent.getDataStores
                        If Not IsNothing(vmdatastoreList) Then

                            For Each vmds As vmDatastore In vmdatastoreList
                                Dim VMDSMon As New SNMPMonitorConfiguration
                                VMDSMon.MonAgentType = MonitorAgentType.VMWareDsMon
                                VMDSMon.MonType = MonitorType.VMWareDsUsedSpace     'VMware DS Used capacity
                                ' The datastore's vmID is stored as the OID, and its name as the
                                ' description. One used-space monitor is created per datastore.
                                VMDSMon.OID = vmds.vmID
                                VMDSMon.Description = vmds.Name
                                VMDSMon.Active = True
                                vmMonList.Add(VMDSMon)
                            Next
                        End If

                    End If
                End If
            End If

            ' For the VMHOST type, the CPU and memory monitors carry MonAgentType VMWareDsMon
            ' rather than SNMPMon. They are added to monList, so they are logged with the "WMI
            ' Mon" label.
            If settings.DeviceType = "VMHOST" Then
                Dim CPUMon As New SNMPMonitorConfiguration
                CPUMon.MonAgentType = MonitorAgentType.VMWareDsMon
                CPUMon.MonType = MonitorType.SNMPCPUTotal
                CPUMon.OID = "CPUMONITOR"
                CPUMon.Description = "CPU Total"
                CPUMon.Active = True
                monList.Add(CPUMon)


                Dim memMon As New SNMPMonitorConfiguration
                memMon.MonAgentType = MonitorAgentType.VMWareDsMon
                memMon.MonType = MonitorType.MemoryMon
                memMon.OID = "MEMORYMONITOR"
                memMon.Description = "Physical Memory"
                memMon.Active = True
                monList.Add(memMon)

                'Discover Datastores
                Dim vmHost As vmInfrastructureHost = vmInfrastructure.vmGetVirtualInfrastructureHostByDeviceID(settings.DeviceID)
                If Not IsNothing(vmHost) Then
                    Dim vmdatastoreList As New List(Of vmDatastore)
                    vmdatastoreList = mdDefaults.VirtualInfrastructureConnections.vmInfrastructure_DiscoverDatastoresFromConnection(vmHost.vmInfrastructureID)
                    If Not IsNothing(vmdatastoreList) Then
                        For Each vmds As vmDatastore In vmdatastoreList
                            Dim VMDSMon As New SNMPMonitorConfiguration
                            VMDSMon.MonAgentType = MonitorAgentType.VMWareDsMon
                            VMDSMon.MonType = MonitorType.VMWareDsUsedSpace   'VMware DS Used capacity
                            VMDSMon.OID = vmds.vmID
                            VMDSMon.Description = vmds.Name
                            VMDSMon.Active = True
                            vmMonList.Add(VMDSMon)
                        Next
                    End If
                End If
            End If

            If Not IsNothing(monList) Then
                For Each mon As SNMPMonitorConfiguration In monList
                    ' Device is set from the ipaddress argument converted by INET_ATON, not from
                    ' settings.IPAddress. The log line therefore prints the numeric value.
                    mon.Device = INET_ATON(ipaddress)
                    mdDefaults.ServerDBlog.SendErrorMessage("DiscoverHostRessources", "IP " & mon.Device & " : WMI Mon : " & mon.Description)
                    ' The second argument is False in all three loops. Only a monitor whose stored
                    ' result has Status True is linked to the device with SNMPAddMonitorToDevice.
                    Dim res As SNMP_Data = SNMPAddMonitor(mon, False)

                    If res.Status Then
                        'Monitor added
                        mdDefaults.ServerDBlog.SendErrorMessage("DiscoverHostRessources", "AddWMI Mon Success " & res.StatusText)
                        SNMPAddMonitorToDevice(ipaddress, mon)
                    Else
                        'Monitor already exist
                        mdDefaults.ServerDBlog.SendErrorMessage("DiscoverHostRessources", "AddWMI Mon Error " & res.StatusText)
                    End If
                Next
            End If

            ' The monitors in mibList follow the same store-then-link rule as those in monList,
            ' but results are not logged, so a rejected SNMP monitor leaves no trace.
            If Not IsNothing(mibList) Then
                For Each mon As SNMPMonitorConfiguration In mibList
                    mon.Device = INET_ATON(ipaddress)
                    Dim res As SNMP_Data = SNMPAddMonitor(mon, False)
                    If res.Status Then
                        'Monitor added
                        SNMPAddMonitorToDevice(ipaddress, mon)
                    End If
                Next
            End If

            'Add vMware Monitors
            If Not IsNothing(vmMonList) Then
                ' Datastore monitors are stored last, after the SNMP monitors, using the same
                ' store-then-link rule with logging.
                For Each mon As SNMPMonitorConfiguration In vmMonList
                    mon.Device = INET_ATON(ipaddress)
                    mdDefaults.ServerDBlog.SendErrorMessage("DiscoverHostRessources", "IP " & mon.Device & " : VMware Mon : " & mon.Description)
                    Dim res As SNMP_Data = SNMPAddMonitor(mon, False)
                    If res.Status Then
                        'Monitor added
                        mdDefaults.ServerDBlog.SendErrorMessage("DiscoverHostRessources", "Add VMware Mon Success " & res.StatusText)
                        SNMPAddMonitorToDevice(ipaddress, mon)
                    Else
                        'Monitor already exist
                        mdDefaults.ServerDBlog.SendErrorMessage("DiscoverHostRessources", "Add VMware Mon Error " & res.StatusText)
                    End If
                Next
            End If

            ' True means the lists were processed without an exception. It does not mean that any
            ' monitor was added.
            Return True
        Catch ex As Exception
            ' Only the exception message is logged; the stack trace is not.
            mdDefaults.ServerDBlog.SendErrorMessage("DiscoverHostRessources", "Error : " & ex.Message)
            Return False
        Finally
        End Try

    End Function


End Class
