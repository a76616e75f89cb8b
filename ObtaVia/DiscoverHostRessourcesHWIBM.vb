' Builds monitor configurations from the hardware an IBM IMM controller reports over SNMP, with
' one public function per component class: memory, physical disks, power supplies, temperature
' sensors, fans and voltages. Each function gets a fresh NSSnmpInfo.SNMP_Info, calls its IBM_IMM
' discovery method with the given address and credential, and turns each returned item into an
' active SNMPMonitorConfiguration. Each configuration holds the item's Index as OID and its Name
' as Description. The MonitorType values stamped here are the SNMP_Poller_HW_IDRAC_* members the
' Dell iDRAC module also uses, so a monitor's type alone does not reveal which controller it came
' from. The functions share no state and need no call order.
Imports PelbeVel

Module DiscoverHostRessourcesHWIBM
    ''' <summary>
    ''' Result rules: a list of one configuration per memory item in discovery order, an empty
    ''' ArrayList when discovery returns an empty list, and Nothing when discovery returns Nothing
    ''' or anything throws.
    ''' </summary>
    Public Function DiscoverHostResoucesHWHIBM_IMM_Mem(ByVal IPAddress As String, ByVal Cred As DeviceCredential) As ArrayList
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
            ' Address and credential are handed to the discovery call without validation in this
            ' function; any exception the call raises is swallowed by the Catch below and becomes
            ' a Nothing result.
            SNMPHW = SNMPInfo.SNMP_HW_Discover_IBM_IMM_Memory(IPAddress, Cred)

            If Not IsNothing(SNMPHW) Then
                For Each HWM In SNMPHW
                    SNMPMonitorConfiguration = New SNMPMonitorConfiguration
                    SNMPMonitorConfiguration.MonAgentType = MonitorAgentType.None
                    ' Memory monitors get MonitorType SNMP_Poller_HW_IDRAC_Memory, the same type
                    ' the Dell memory function assigns.
                    SNMPMonitorConfiguration.MonType = MonitorType.SNMP_Poller_HW_IDRAC_Memory
                    ' For an item with Index 7 the monitor's OID becomes 7, and the item's Name is
                    ' copied to Description.
                    SNMPMonitorConfiguration.OID = HWM.Index
                    SNMPMonitorConfiguration.Description = HWM.Name
                    SNMPMonitorConfiguration.Active = True
                    Monitor_List.Add(SNMPMonitorConfiguration)
                Next
                DiscoverHostResoucesHWHIBM_IMM_Mem = Monitor_List
            Else
                DiscoverHostResoucesHWHIBM_IMM_Mem = Nothing
            End If

        Catch ex As Exception
            ' Any exception, including one raised while reading an item in the loop, discards the
            ' partly built list and returns Nothing.
            DiscoverHostResoucesHWHIBM_IMM_Mem = Nothing
        Finally
            ' Nulling locals after the return value is set leaves the returned ArrayList intact,
            ' since the function's return variable holds its own reference.
            Monitor_List = Nothing
            SNMPMonitorConfiguration = Nothing
            SNMPHW = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same pattern for physical disks, stamped SNMP_Poller_HW_IDRAC_Disk.
    ''' </summary>
    Public Function DiscoverHostResoucesHWHIBM_IMM_Disk(ByVal IPAddress As String, ByVal Cred As DeviceCredential) As ArrayList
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
        ' HWM holds the current disk; despite the loop variable name shared across this module,
        ' here it is typed Asset_HW_PhysicalDisk.
        Dim HWM As Asset_HW_PhysicalDisk

        Try
            Monitor_List = New ArrayList
            SNMPHW = SNMPInfo.SNMP_HW_Discover_IBM_IMM_Disk(IPAddress, Cred)

            ' An empty disk list skips the loop and still returns an ArrayList with Count 0, which
            ' is different from the Nothing returned for a missing list.
            If Not IsNothing(SNMPHW) Then
                For Each HWM In SNMPHW
                    SNMPMonitorConfiguration = New SNMPMonitorConfiguration
                    SNMPMonitorConfiguration.MonAgentType = MonitorAgentType.None
                    SNMPMonitorConfiguration.MonType = MonitorType.SNMP_Poller_HW_IDRAC_Disk
                    SNMPMonitorConfiguration.OID = HWM.Index
                    SNMPMonitorConfiguration.Description = HWM.Name
                    SNMPMonitorConfiguration.Active = True
                    Monitor_List.Add(SNMPMonitorConfiguration)
                Next
                DiscoverHostResoucesHWHIBM_IMM_Disk = Monitor_List
            Else
                DiscoverHostResoucesHWHIBM_IMM_Disk = Nothing
            End If

        Catch ex As Exception
            ' Failures are not logged or rethrown here, so the caller cannot tell a thrown
            ' exception from a Nothing list returned by discovery.
            DiscoverHostResoucesHWHIBM_IMM_Disk = Nothing
        Finally
            Monitor_List = Nothing
            SNMPMonitorConfiguration = Nothing
            SNMPHW = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Power-supply variant: stamps SNMP_Poller_HW_IDRAC_PSU and otherwise follows the memory
    ''' function's rules.
    ''' </summary>
    Public Function DiscoverHostResoucesHWHIBM_IMM_PSU(ByVal IPAddress As String, ByVal Cred As DeviceCredential) As ArrayList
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
        Dim HWM As Asset_HW_PowerSupply

        Try
            Monitor_List = New ArrayList
            SNMPHW = SNMPInfo.SNMP_HW_Discover_IBM_IMM_PSU(IPAddress, Cred)

            If Not IsNothing(SNMPHW) Then
                ' One configuration per supply; a list of four supplies gives four monitors in the
                ' same order, all enabled.
                For Each HWM In SNMPHW
                    SNMPMonitorConfiguration = New SNMPMonitorConfiguration
                    SNMPMonitorConfiguration.MonAgentType = MonitorAgentType.None
                    SNMPMonitorConfiguration.MonType = MonitorType.SNMP_Poller_HW_IDRAC_PSU
                    SNMPMonitorConfiguration.OID = HWM.Index
                    SNMPMonitorConfiguration.Description = HWM.Name
                    ' Active is set to True unconditionally, so discovery output alone decides
                    ' which components get monitored.
                    SNMPMonitorConfiguration.Active = True
                    Monitor_List.Add(SNMPMonitorConfiguration)
                Next
                DiscoverHostResoucesHWHIBM_IMM_PSU = Monitor_List
            Else
                DiscoverHostResoucesHWHIBM_IMM_PSU = Nothing
            End If

        Catch ex As Exception
            DiscoverHostResoucesHWHIBM_IMM_PSU = Nothing
        Finally
            Monitor_List = Nothing
            SNMPMonitorConfiguration = Nothing
            SNMPHW = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Temperature variant, stamped SNMP_Poller_HW_IDRAC_Temp; no sensor is filtered out, so each
    ''' returned sensor produces a monitor.
    ''' </summary>
    Public Function DiscoverHostResoucesHWHIBM_IMM_Temp(ByVal IPAddress As String, ByVal Cred As DeviceCredential) As ArrayList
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
        ' HWM here holds an Asset_HW_Temp; only its Index and Name are read.
        Dim HWM As Asset_HW_Temp

        Try
            Monitor_List = New ArrayList
            ' Each call to this function performs its own discovery; results are not cached
            ' between calls.
            SNMPHW = SNMPInfo.SNMP_HW_Discover_IBM_IMM_Temp(IPAddress, Cred)

            If Not IsNothing(SNMPHW) Then
                For Each HWM In SNMPHW
                    SNMPMonitorConfiguration = New SNMPMonitorConfiguration
                    SNMPMonitorConfiguration.MonAgentType = MonitorAgentType.None
                    SNMPMonitorConfiguration.MonType = MonitorType.SNMP_Poller_HW_IDRAC_Temp
                    SNMPMonitorConfiguration.OID = HWM.Index
                    SNMPMonitorConfiguration.Description = HWM.Name
                    SNMPMonitorConfiguration.Active = True
                    Monitor_List.Add(SNMPMonitorConfiguration)
                Next
                DiscoverHostResoucesHWHIBM_IMM_Temp = Monitor_List
            Else
                DiscoverHostResoucesHWHIBM_IMM_Temp = Nothing
            End If

        Catch ex As Exception
            DiscoverHostResoucesHWHIBM_IMM_Temp = Nothing
        Finally
            Monitor_List = Nothing
            SNMPMonitorConfiguration = Nothing
            SNMPHW = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Fan variant, stamped SNMP_Poller_HW_IDRAC_FAN.
    ''' </summary>
    Public Function DiscoverHostResoucesHWHIBM_IMM_FAN(ByVal IPAddress As String, ByVal Cred As DeviceCredential) As ArrayList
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
        Dim HWM As Asset_HW_FAN

        Try
            Monitor_List = New ArrayList
            ' The fan lookup for this module is SNMP_HW_Discover_IBM_IMM_FAN, with upper-case FAN,
            ' matching the MonitorType member used below.
            SNMPHW = SNMPInfo.SNMP_HW_Discover_IBM_IMM_FAN(IPAddress, Cred)

            If Not IsNothing(SNMPHW) Then
                For Each HWM In SNMPHW
                    SNMPMonitorConfiguration = New SNMPMonitorConfiguration
                    SNMPMonitorConfiguration.MonAgentType = MonitorAgentType.None
                    SNMPMonitorConfiguration.MonType = MonitorType.SNMP_Poller_HW_IDRAC_FAN
                    ' Worked case: fans reported with Index 1 and 2 yield two configurations with
                    ' OID 1 and 2 and a Description equal to each fan's Name, both typed
                    ' SNMP_Poller_HW_IDRAC_FAN.
                    SNMPMonitorConfiguration.OID = HWM.Index
                    SNMPMonitorConfiguration.Description = HWM.Name
                    SNMPMonitorConfiguration.Active = True
                    Monitor_List.Add(SNMPMonitorConfiguration)
                Next
                DiscoverHostResoucesHWHIBM_IMM_FAN = Monitor_List
            Else
                DiscoverHostResoucesHWHIBM_IMM_FAN = Nothing
            End If

        Catch ex As Exception
            DiscoverHostResoucesHWHIBM_IMM_FAN = Nothing
        Finally
            Monitor_List = Nothing
            SNMPMonitorConfiguration = Nothing
            SNMPHW = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Voltage variant, stamped SNMP_Poller_HW_IDRAC_Voltage; it shares the Nothing and empty-list
    ''' rules of the other five component functions.
    ''' </summary>
    Public Function DiscoverHostResoucesHWHIBM_IMM_Voltage(ByVal IPAddress As String, ByVal Cred As DeviceCredential) As ArrayList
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
        Dim HWM As Asset_HW_Voltage

        Try
            Monitor_List = New ArrayList
            SNMPHW = SNMPInfo.SNMP_HW_Discover_IBM_IMM_Voltage(IPAddress, Cred)

            If Not IsNothing(SNMPHW) Then
                ' Each pass allocates a new SNMPMonitorConfiguration, so no two entries in the
                ' returned list share an object.
                For Each HWM In SNMPHW
                    SNMPMonitorConfiguration = New SNMPMonitorConfiguration
                    SNMPMonitorConfiguration.MonAgentType = MonitorAgentType.None
                    SNMPMonitorConfiguration.MonType = MonitorType.SNMP_Poller_HW_IDRAC_Voltage
                    SNMPMonitorConfiguration.OID = HWM.Index
                    SNMPMonitorConfiguration.Description = HWM.Name
                    SNMPMonitorConfiguration.Active = True
                    Monitor_List.Add(SNMPMonitorConfiguration)
                Next
                ' A fresh ArrayList is returned on each call, so the caller owns it and may change
                ' it freely.
                DiscoverHostResoucesHWHIBM_IMM_Voltage = Monitor_List
            Else
                DiscoverHostResoucesHWHIBM_IMM_Voltage = Nothing
            End If

        Catch ex As Exception
            DiscoverHostResoucesHWHIBM_IMM_Voltage = Nothing
        Finally
            Monitor_List = Nothing
            SNMPMonitorConfiguration = Nothing
            SNMPHW = Nothing
        End Try
    End Function

End Module
