' Turns the hardware components that a Dell iDRAC reports over SNMP into monitor configurations,
' with one public function per component class: memory, physical disks, power supplies, fans,
' temperature sensors and voltages. Each function creates its own NSSnmpInfo.SNMP_Info and asks it
' for the component list at the given address with the given credential. It then maps each
' returned item to an SNMPMonitorConfiguration that carries the item's Index as OID and its Name
' as Description. The functions share no state and need no call order, and apart from the item
' type, the discovery method and the MonitorType, their bodies are the same.
Imports PelbeVel

Module DiscoverHostRessourcesHWDell
    ''' <summary>
    ''' Returns one configuration per discovered memory item, in the order the discovery call lists
    ''' them. The result is Nothing when that call yields Nothing or when any step throws, but an
    ''' empty ArrayList when it yields an empty list, so a caller must test for Nothing before
    ''' reading Count.
    ''' </summary>
    Public Function DiscoverHostResoucesHWHDelliDracMem(ByVal IPAddress As String, ByVal Cred As DeviceCredential) As ArrayList
        ' ===============================================================================
        '
        ' inputs:
        '   - IPAddress   (IP Address )
        '   - Cred        (credential )
        '
        ' output:
        '   - Monitor_List: an Arraylist containing all monitor to be created.
        '
        ' ===============================================================================
        Dim SNMPInfo As New NSSnmpInfo.SNMP_Info
        Dim SNMPMonitorConfiguration As SNMPMonitorConfiguration
        Dim Monitor_List As ArrayList
        Dim SNMPHW As List(Of Asset_HW_Memory)
        Dim HWM As Asset_HW_Memory

        Try
            Monitor_List = New ArrayList
            ' All network work for this function happens inside this call; whatever it throws is
            ' caught below and turned into a Nothing result instead of reaching the caller.
            SNMPHW = SNMPInfo.SNMP_HW_Discover_DelliDrac_Memory(IPAddress, Cred)

            If Not IsNothing(SNMPHW) Then
                For Each HWM In SNMPHW
                    SNMPMonitorConfiguration = New SNMPMonitorConfiguration
                    SNMPMonitorConfiguration.MonAgentType = MonitorAgentType.None
                    SNMPMonitorConfiguration.MonType = MonitorType.SNMP_Poller_HW_IDRAC_Memory
                    ' The item's Index goes into OID and its Name into Description without change;
                    ' for example an item with Index 3 gives a monitor whose OID is 3 and whose
                    ' Description is that item's Name.
                    SNMPMonitorConfiguration.OID = HWM.Index
                    SNMPMonitorConfiguration.Description = HWM.Name
                    ' Each discovered item is created enabled; nothing here skips absent or failed
                    ' components, so every listed item becomes an active monitor.
                    SNMPMonitorConfiguration.Active = True
                    Monitor_List.Add(SNMPMonitorConfiguration)
                Next
                DiscoverHostResoucesHWHDelliDracMem = Monitor_List
            Else
                DiscoverHostResoucesHWHDelliDracMem = Nothing
            End If

        Catch ex As Exception
            ' An exception partway through the loop throws away the configurations already built,
            ' so the caller receives either all monitors or none.
            DiscoverHostResoucesHWHDelliDracMem = Nothing
        Finally
            ' Clearing these locals does not touch the returned list: the function's return
            ' variable was assigned before Finally runs and keeps its own reference.
            Monitor_List = Nothing
            SNMPMonitorConfiguration = Nothing
            SNMPHW = Nothing
            SNMPInfo = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Follows the memory function step for step, but requests physical disks and types each
    ''' monitor SNMP_Poller_HW_IDRAC_Disk; the Nothing and empty-list rules are the same.
    ''' </summary>
    Public Function DiscoverHostResoucesHWHDelliDracDisk(ByVal IPAddress As String, ByVal Cred As DeviceCredential) As ArrayList
        ' ===============================================================================
        '
        ' inputs:
        '   - IPAddress   (IP Address )
        '   - Cred        (credential )
        '
        ' output:
        '   - Monitor_List: an Arraylist containing all monitor to be created.
        '
        ' ===============================================================================
        Dim SNMPInfo As New NSSnmpInfo.SNMP_Info
        Dim SNMPMonitorConfiguration As SNMPMonitorConfiguration
        Dim Monitor_List As ArrayList
        Dim SNMPHW As List(Of Asset_HW_PhysicalDisk)
        ' Only Index and Name of each Asset_HW_PhysicalDisk are read below; any other disk details
        ' the discovery returns are not carried into the monitor.
        Dim HWD As Asset_HW_PhysicalDisk

        Try
            Monitor_List = New ArrayList
            SNMPHW = SNMPInfo.SNMP_HW_Discover_DelliDrac_Disk(IPAddress, Cred)

            If Not IsNothing(SNMPHW) Then
                For Each HWD In SNMPHW
                    SNMPMonitorConfiguration = New SNMPMonitorConfiguration
                    SNMPMonitorConfiguration.MonAgentType = MonitorAgentType.None
                    SNMPMonitorConfiguration.MonType = MonitorType.SNMP_Poller_HW_IDRAC_Disk
                    SNMPMonitorConfiguration.OID = HWD.Index
                    SNMPMonitorConfiguration.Description = HWD.Name
                    SNMPMonitorConfiguration.Active = True
                    Monitor_List.Add(SNMPMonitorConfiguration)
                Next
                DiscoverHostResoucesHWHDelliDracDisk = Monitor_List
            Else
                DiscoverHostResoucesHWHDelliDracDisk = Nothing
            End If

        Catch ex As Exception
            ' The caught exception is neither logged nor rethrown, so a failed disk lookup and a
            ' device that returns no disk list look identical to the caller.
            DiscoverHostResoucesHWHDelliDracDisk = Nothing
        Finally
            Monitor_List = Nothing
            SNMPMonitorConfiguration = Nothing
            SNMPHW = Nothing
            SNMPInfo = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds power-supply monitors typed SNMP_Poller_HW_IDRAC_PSU; a device whose list holds two
    ''' supplies yields a two-entry ArrayList.
    ''' </summary>
    Public Function DiscoverHostResoucesHWHDelliDracPSU(ByVal IPAddress As String, ByVal Cred As DeviceCredential) As ArrayList
        ' ===============================================================================
        '
        ' inputs:
        '   - IPAddress   (IP Address )
        '   - Cred        (credential )
        '
        ' output:
        '   - Monitor_List: an Arraylist containing all monitor to be created.
        '
        ' ===============================================================================
        Dim SNMPInfo As New NSSnmpInfo.SNMP_Info
        Dim SNMPMonitorConfiguration As SNMPMonitorConfiguration
        Dim Monitor_List As ArrayList
        Dim SNMPHW As List(Of Asset_HW_PowerSupply)
        Dim HWP As Asset_HW_PowerSupply

        Try
            Monitor_List = New ArrayList
            SNMPHW = SNMPInfo.SNMP_HW_Discover_DelliDrac_PSU(IPAddress, Cred)

            ' Only a Nothing list is rejected here; the entries themselves are not checked before
            ' their Index and Name are copied.
            If Not IsNothing(SNMPHW) Then
                For Each HWP In SNMPHW
                    SNMPMonitorConfiguration = New SNMPMonitorConfiguration
                    SNMPMonitorConfiguration.MonAgentType = MonitorAgentType.None
                    SNMPMonitorConfiguration.MonType = MonitorType.SNMP_Poller_HW_IDRAC_PSU
                    SNMPMonitorConfiguration.OID = HWP.Index
                    SNMPMonitorConfiguration.Description = HWP.Name
                    SNMPMonitorConfiguration.Active = True
                    Monitor_List.Add(SNMPMonitorConfiguration)
                Next
                DiscoverHostResoucesHWHDelliDracPSU = Monitor_List
            Else
                DiscoverHostResoucesHWHDelliDracPSU = Nothing
            End If

        Catch ex As Exception
            DiscoverHostResoucesHWHDelliDracPSU = Nothing
        Finally
            Monitor_List = Nothing
            SNMPMonitorConfiguration = Nothing
            SNMPHW = Nothing
            ' The reference to the SNMP_Info made at the top is dropped here on every path,
            ' including after a caught exception.
            SNMPInfo = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds fan monitors typed SNMP_Poller_HW_IDRAC_FAN from the device's fan list; return rules
    ''' match the other functions in this module.
    ''' </summary>
    Public Function DiscoverHostResoucesHWHDelliDracFAN(ByVal IPAddress As String, ByVal Cred As DeviceCredential) As ArrayList
        ' ===============================================================================
        '
        ' inputs:
        '   - IPAddress   (IP Address )
        '   - Cred        (credential )
        '
        ' output:
        '   - Monitor_List: an Arraylist containing all monitor to be created.
        '
        ' ===============================================================================
        Dim SNMPInfo As New NSSnmpInfo.SNMP_Info
        Dim SNMPMonitorConfiguration As SNMPMonitorConfiguration
        Dim Monitor_List As ArrayList
        Dim SNMPHW As List(Of Asset_HW_FAN)
        Dim HWF As Asset_HW_FAN

        Try
            Monitor_List = New ArrayList
            ' The fan, temperature and voltage lookups are named SNMP_HW_Discover_Dell_iDrac_*
            ' while memory, disk and PSU use SNMP_HW_Discover_DelliDrac_*; both spellings must be
            ' kept exactly as they are when editing these calls.
            SNMPHW = SNMPInfo.SNMP_HW_Discover_Dell_iDrac_FAN(IPAddress, Cred)

            If Not IsNothing(SNMPHW) Then
                For Each HWF In SNMPHW
                    SNMPMonitorConfiguration = New SNMPMonitorConfiguration
                    SNMPMonitorConfiguration.MonAgentType = MonitorAgentType.None
                    SNMPMonitorConfiguration.MonType = MonitorType.SNMP_Poller_HW_IDRAC_FAN
                    SNMPMonitorConfiguration.OID = HWF.Index
                    SNMPMonitorConfiguration.Description = HWF.Name
                    SNMPMonitorConfiguration.Active = True
                    Monitor_List.Add(SNMPMonitorConfiguration)
                Next
                DiscoverHostResoucesHWHDelliDracFAN = Monitor_List
            Else
                DiscoverHostResoucesHWHDelliDracFAN = Nothing
            End If

        Catch ex As Exception
            DiscoverHostResoucesHWHDelliDracFAN = Nothing
        Finally
            Monitor_List = Nothing
            SNMPMonitorConfiguration = Nothing
            SNMPHW = Nothing
            SNMPInfo = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds temperature-sensor monitors typed SNMP_Poller_HW_IDRAC_Temp.
    ''' </summary>
    Public Function DiscoverHostResoucesHWHDelliDracTemp(ByVal IPAddress As String, ByVal Cred As DeviceCredential) As ArrayList
        ' ===============================================================================
        '
        ' inputs:
        '   - IPAddress   (IP Address )
        '   - Cred        (credential )
        '
        ' output:
        '   - Monitor_List: an Arraylist containing all monitor to be created.
        '
        ' ===============================================================================
        Dim SNMPInfo As New NSSnmpInfo.SNMP_Info
        Dim SNMPMonitorConfiguration As SNMPMonitorConfiguration
        Dim Monitor_List As ArrayList
        Dim SNMPHW As List(Of Asset_HW_Temp)
        Dim HWT As Asset_HW_Temp

        Try
            Monitor_List = New ArrayList
            SNMPHW = SNMPInfo.SNMP_HW_Discover_Dell_iDrac_Temp(IPAddress, Cred)

            If Not IsNothing(SNMPHW) Then
                ' Worked case: if discovery returns sensors with Index 1, 2 and 3, the loop adds
                ' three configurations in that order with OID 1, 2 and 3, each typed
                ' SNMP_Poller_HW_IDRAC_Temp and marked Active.
                For Each HWT In SNMPHW
                    SNMPMonitorConfiguration = New SNMPMonitorConfiguration
                    SNMPMonitorConfiguration.MonAgentType = MonitorAgentType.None
                    SNMPMonitorConfiguration.MonType = MonitorType.SNMP_Poller_HW_IDRAC_Temp
                    SNMPMonitorConfiguration.OID = HWT.Index
                    SNMPMonitorConfiguration.Description = HWT.Name
                    SNMPMonitorConfiguration.Active = True
                    Monitor_List.Add(SNMPMonitorConfiguration)
                Next
                DiscoverHostResoucesHWHDelliDracTemp = Monitor_List
            Else
                DiscoverHostResoucesHWHDelliDracTemp = Nothing
            End If

        Catch ex As Exception
            DiscoverHostResoucesHWHDelliDracTemp = Nothing
        Finally
            Monitor_List = Nothing
            SNMPMonitorConfiguration = Nothing
            SNMPHW = Nothing
            SNMPInfo = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds voltage-probe monitors typed SNMP_Poller_HW_IDRAC_Voltage; like the others it creates
    ''' a fresh SNMP_Info per call, so calling all six functions for one host runs six separate
    ''' discoveries.
    ''' </summary>
    Public Function DiscoverHostResoucesHWHDelliDracVoltage(ByVal IPAddress As String, ByVal Cred As DeviceCredential) As ArrayList
        ' ===============================================================================
        '
        ' inputs:
        '   - IPAddress   (IP Address )
        '   - Cred        (credential )
        '
        ' output:
        '   - Monitor_List: an Arraylist containing all monitor to be created.
        '
        ' ===============================================================================
        Dim SNMPInfo As New NSSnmpInfo.SNMP_Info
        Dim SNMPMonitorConfiguration As SNMPMonitorConfiguration
        Dim Monitor_List As ArrayList
        Dim SNMPHW As List(Of Asset_HW_Voltage)
        Dim HWV As Asset_HW_Voltage

        Try
            Monitor_List = New ArrayList
            SNMPHW = SNMPInfo.SNMP_HW_Discover_Dell_iDrac_Voltage(IPAddress, Cred)

            If Not IsNothing(SNMPHW) Then
                For Each HWV In SNMPHW
                    SNMPMonitorConfiguration = New SNMPMonitorConfiguration
                    SNMPMonitorConfiguration.MonAgentType = MonitorAgentType.None
                    SNMPMonitorConfiguration.MonType = MonitorType.SNMP_Poller_HW_IDRAC_Voltage
                    SNMPMonitorConfiguration.OID = HWV.Index
                    SNMPMonitorConfiguration.Description = HWV.Name
                    SNMPMonitorConfiguration.Active = True
                    Monitor_List.Add(SNMPMonitorConfiguration)
                Next
                ' The ArrayList built in the loop is returned; each call produces a new list, so a
                ' caller may keep or change it without affecting later calls.
                DiscoverHostResoucesHWHDelliDracVoltage = Monitor_List
            Else
                DiscoverHostResoucesHWHDelliDracVoltage = Nothing
            End If

        Catch ex As Exception
            DiscoverHostResoucesHWHDelliDracVoltage = Nothing
        Finally
            Monitor_List = Nothing
            SNMPMonitorConfiguration = Nothing
            SNMPHW = Nothing
            SNMPInfo = Nothing
        End Try
    End Function
End Module
