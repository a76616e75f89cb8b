' Reads LLDP neighbour and local-port data and Cisco VLAN data from a device over SNMP, turns
' walked rows into typed lists, and can set an interface's access VLAN. The LLDP readers always go
' through NetworkAgentService; the Cisco methods call the SNMP library directly unless the device
' configuration names a network agent, then send the same walk or set through the agent. Walked
' rows are parsed one at a time: a leading dot is removed, the table column is picked by OID
' prefix, and the row index is read from the OID tail. Rows of later columns are merged into
' entries made by an earlier column, so the parsing relies on the walk returning rows in column
' order. getSNMP_CiscoInterface_VLAN_Configuration collects interfaces, access VLANs and trunk
' states and passes them to WalkToInterfaceVLANConfiguration, which joins them by ifIndex.
Imports System.Data.SqlClient
Imports System.Net
Imports FGAlerter.FGAlerter
Imports FGAlerter
Imports FGDBLogging
Imports PelbeVel
Imports FGLogging
Imports FGReport.report
Imports FGReport
Imports System.ServiceModel
Imports System.Threading
Imports System.Windows.Forms
Imports FGServerCommGeneral
Imports FGSchedule
Imports NSMSTeams
Imports NSslackClient
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports FGLogging.FGLog
Imports NSSnmpInfo
Imports NSSWRemoteFileGenerel.CsSWRemoteActions
Imports NSPIXActions.PIXAction
Imports NSWMI.PerformanceReader
Imports NSvMware.VmwareAction
Imports FGServerCommGeneral.Network_Agent
Imports XenAction


Partial Public Class SyslogHost


#Region "Network Agent LLDP"
    ''' <summary>
    ''' Walks the remote management address table through the given agent with GetBulk. Column 1 and
    ''' column 3 rows each add a new entry, and column 4 and 5 values are merged into the matching
    ''' column-3 entry. The result is Nothing when the agent returns Nothing or the walk throws, and
    ''' an empty list when the walk returns no rows.
    ''' </summary>
    Public Function NetworkAgent_getLLDPRemoteManAddr(ByVal NetworkAgentID As String, ip As String, Cred As DeviceCredential, Timeout As Integer) As List(Of SNMP_lldpRemManAddr)
        Dim oidlist As New List(Of SNMP_Walk_Data)
        Dim LLDPRemoteManAddrList As New List(Of SNMP_lldpRemManAddr)
        Try
            oidlist = NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentID, ip, "1.0.8802.1.1.2.1.4.2.1", Cred, Timeout, SNMPWalkMethod.GetBulk)
            If IsNothing(oidlist) = False Then
                For Each line As SNMP_Walk_Data In oidlist
                    Try

                    ' With the leading dot removed, the prefix tests and the Replace calls below
                    ' work whether or not the agent writes OIDs with a leading dot.
                    If line.OID.StartsWith(".") Then line.OID = Microsoft.VisualBasic.Right(line.OID, line.OID.Length - 1)
                    Dim oidParts As String() = Strings.Split(line.OID, ".")

                    Select Case True

                        ' A column 1 row makes its own entry: the row value becomes the subtype,
                        ' the second-to-last OID part is read as an integer into the address
                        ' field, and the last part becomes the interface subtype. If a part is not
                        ' numeric, CInt throws and the row-level Catch skips that row.
                        Case line.OID.StartsWith("1.0.8802.1.1.2.1.4.2.1.1.")
                            Dim remoteMAnAddr As New SNMP_lldpRemManAddr
                            remoteMAnAddr.lldpRemManAddrSubType = CInt(line.Value)
                            remoteMAnAddr.lldpRemManAddr = CInt(oidParts(oidParts.Length - 2))
                            remoteMAnAddr.lldpRemManAddrIfSubtype = oidParts(oidParts.Length - 1)
                            LLDPRemoteManAddrList.Add(remoteMAnAddr)

                        Case line.OID.StartsWith("1.0.8802.1.1.2.1.4.2.1.3.")
                            Dim remoteMAnAddr As New SNMP_lldpRemManAddr
                            ' After the column prefix is removed, the index parts are read by
                            ' position: part 1 is the local port number, part 2 the remote index,
                            ' part 4 picks the address form, and every part after it is an address
                            ' byte.
                            Dim oidIndex As String = line.OID.Replace("1.0.8802.1.1.2.1.4.2.1.3.", "")
                            Dim indexParts As String() = Strings.Split(oidIndex, ".")
                            Dim ipadd As String = ""
                            Dim addressParts As List(Of String) = New List(Of String)
                            addressParts = indexParts.ToList

                            remoteMAnAddr.lldpRemManAddrIfSubtype = line.Value()
                            remoteMAnAddr.lldpRemLocalPortNum = CInt(indexParts(1))
                            remoteMAnAddr.lldpRemIndex = CInt(indexParts(2))


                            ' indexParts(4) is a string compared with integer cases, so it is
                            ' converted for the test. A non-numeric part throws and skips the row.
                            ' Any value other than 4 or 16 leaves the address unset, but the entry
                            ' is still added.
                            Select Case indexParts(4)

                                Case 4 ' IPV4

                                    ' Example: the index 0.5.1.1.4 followed by four byte values
                                    ' gives local port 5 and remote index 1. Removing the first
                                    ' five parts leaves only the four bytes, and they are joined
                                    ' with dots.
                                    addressParts.RemoveRange(0, 5)
                                    ipadd = String.Join(".", addressParts.ToArray)
                                    remoteMAnAddr.IpVersion = 4
                                    remoteMAnAddr.lldpRemManAddr = ipadd

                                Case 16 ' IPV6

                                    ' IPv6 bytes are joined the same way, so the stored text is
                                    ' sixteen dot-separated decimal numbers, not colon notation.
                                    ' Columns 4 and 5 build their lookup key with this same join,
                                    ' so the three blocks must stay identical or the later matches
                                    ' fail.
                                    addressParts.RemoveRange(0, 5)
                                    ipadd = String.Join(".", addressParts.ToArray)
                                    remoteMAnAddr.IpVersion = 6
                                    remoteMAnAddr.lldpRemManAddr = ipadd

                            End Select

                            LLDPRemoteManAddrList.Add(remoteMAnAddr)

                        Case line.OID.StartsWith("1.0.8802.1.1.2.1.4.2.1.4.")
#Region "HRSTORE"

                            ' Column 4 rebuilds the address text exactly as column 3 stored it, so
                            ' the Find below can use it together with the local port number as the
                            ' key.
                            Dim oidIndex As String = line.OID.Replace("1.0.8802.1.1.2.1.4.2.1.4.", "")
                            Dim indexParts As String() = Strings.Split(oidIndex, ".")
                            Dim ipadd As String = ""

                            Dim addressParts As List(Of String) = New List(Of String)
                            addressParts = indexParts.ToList

                            Select Case indexParts(4)

                                Case 4 ' IPV4

                                    addressParts.RemoveRange(0, 5)
                                    ipadd = String.Join(".", addressParts.ToArray)


                                Case 16 ' IPV6

                                    addressParts.RemoveRange(0, 5)
                                    ipadd = String.Join(".", addressParts.ToArray)

                            End Select

#End Region
                            ' This match is on the address text built from column 3 and the local
                            ' port number. A walk
                            ' returns rows in OID order, so column 3 entries exist before columns
                            ' 4 and 5 are read. Rows with no matching entry are dropped.
                            Dim remoteMAnAddr As SNMP_lldpRemManAddr = LLDPRemoteManAddrList.Find(Function(c) c.lldpRemManAddr = ipadd AndAlso c.lldpRemLocalPortNum = CInt(indexParts(1)))

                            If IsNothing(remoteMAnAddr) = False Then remoteMAnAddr.lldpRemManAddrIfId = line.Value

                        Case line.OID.StartsWith("1.0.8802.1.1.2.1.4.2.1.5.")
#Region "HRSTORE"

                            ' Column 5 repeats the column 4 key building and lookup, then stores
                            ' the row value as text in lldpRemManAddrOID on the matched entry.
                            Dim oidIndex As String = line.OID.Replace("1.0.8802.1.1.2.1.4.2.1.5.", "")
                            Dim indexParts As String() = Strings.Split(oidIndex, ".")
                            Dim ipadd As String = ""

                            Dim addressParts As List(Of String) = New List(Of String)
                            addressParts = indexParts.ToList

                            Select Case indexParts(4)

                                Case 4 ' IPV4

                                    addressParts.RemoveRange(0, 5)
                                    ipadd = String.Join(".", addressParts.ToArray)


                                Case 16 ' IPV6

                                    addressParts.RemoveRange(0, 5)
                                    ipadd = String.Join(".", addressParts.ToArray)

                            End Select

#End Region
                            Dim remoteMAnAddr As SNMP_lldpRemManAddr = LLDPRemoteManAddrList.Find(Function(c) c.lldpRemManAddr = ipadd AndAlso c.lldpRemLocalPortNum = CInt(indexParts(1)))

                            If IsNothing(remoteMAnAddr) = False Then remoteMAnAddr.lldpRemManAddrOID = line.Value.ToString
                    End Select
                    Catch rowEx As Exception
                        ' A row that cannot be parsed is skipped.
                    End Try

                Next
                ' Finally only clears local variables. The list reference is already captured as
                ' the return value, so the caller still receives the filled list.
                Return LLDPRemoteManAddrList
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' Callers get Nothing both when the agent returns no data and when the walk call throws, so
            ' the two cases cannot be told apart.
            Return Nothing
        Finally
            oidlist = Nothing

            LLDPRemoteManAddrList = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Walks the local port table through the agent. Column 1 and column 2 rows each add a new
    ''' entry, keyed by the last OID part as the port number. Column 3 and 4 rows fill the port ID
    ''' and description into an existing entry. There is no per-row Catch here, so any row that
    ''' throws makes the whole call return Nothing.
    ''' </summary>
    Public Function NetworkAgent_getLLDPLocal(ByVal NetworkAgentID As String, ip As String, Cred As DeviceCredential, Timeout As Integer) As List(Of SNMP_lldpLocPortTable)
        Dim oidlist As New List(Of SNMP_Walk_Data)
        Dim LLDPLocalList As New List(Of SNMP_lldpLocPortTable)
        Try
            oidlist = NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentID, ip, "1.0.8802.1.1.2.1.3.7", Cred, Timeout, SNMPWalkMethod.GetBulk)
            If IsNothing(oidlist) = False Then
                If IsNothing(oidlist) = False Then
                    For Each line As SNMP_Walk_Data In oidlist
                        Dim LocalPortNum As Long

                        If line.OID.StartsWith(".") Then line.OID = Microsoft.VisualBasic.Right(line.OID, line.OID.Length - 1)
                        Dim oidParts As String() = Strings.Split(line.OID, ".")

                        Select Case True

                            Case line.OID.StartsWith("1.0.8802.1.1.2.1.3.7.1.1.")
                                Dim Local As New SNMP_lldpLocPortTable
                                ' The row value assigned first is overwritten at once, so the
                                ' entry keeps the port number from the OID tail.
                                Local.lldpLocPortNum = line.Value
                                Local.lldpLocPortNum = CInt(oidParts(oidParts.Length - 1))
                                LLDPLocalList.Add(Local)

                            ' Column 2 adds a second entry for the same port instead of updating
                            ' the column-1 entry. A device that returns both columns therefore
                            ' produces two entries per port, and the later Find calls by port
                            ' update only the one added first.
                            Case line.OID.StartsWith("1.0.8802.1.1.2.1.3.7.1.2.")
                                Dim Local As New SNMP_lldpLocPortTable
                                LocalPortNum = CLng(oidParts(oidParts.Length - 1))
                                Local.lldpLocPortIdSubtype = line.Value()
                                Local.lldpLocPortNum = CInt(oidParts(oidParts.Length - 1))
                                LLDPLocalList.Add(Local)

                            ' Columns 3 and 4 need an entry already made by column 1 or 2 for the
                            ' same port. Walk order supplies one; if none exists, Find returns
                            ' Nothing, the assignment throws, and the outer Catch returns Nothing
                            ' for the whole walk.
                            Case line.OID.StartsWith("1.0.8802.1.1.2.1.3.7.1.3.")
                                LocalPortNum = CLng(oidParts(oidParts.Length - 1))
                                Dim Local As SNMP_lldpLocPortTable = LLDPLocalList.Find(Function(c) c.lldpLocPortNum = LocalPortNum)
                                Local.lldpLocPortId = line.Value.ToString

                            Case line.OID.StartsWith("1.0.8802.1.1.2.1.3.7.1.4.")
                                LocalPortNum = CLng(oidParts(oidParts.Length - 1))
                                Dim Local As SNMP_lldpLocPortTable = LLDPLocalList.Find(Function(c) c.lldpLocPortNum = LocalPortNum)
                                Local.lldpLocPortDesc = line.Value.ToString

                        End Select

                    Next
                    Return LLDPLocalList
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            oidlist = Nothing

            LLDPLocalList = Nothing
        End Try
    End Function
#End Region


    ''' <summary>
    ''' Builds a per-interface VLAN view of this device. Both branches get the interface list from
    ''' getAllSNMPInterfacesByList. Access VLANs and trunk states are read with SNMP_Info when no
    ''' agent ID is set, and through the NetworkAgent_ helpers otherwise. A Nothing interface list
    ''' yields an empty list. An exception yields Nothing, because the Catch has no Return.
    ''' </summary>
    Function getSNMP_CiscoInterface_VLAN_Configuration() As List(Of PelbeVel.SNMP_Interface_VLAN_conf)
        Dim mySNMPinfo As New NSSnmpInfo.SNMP_Info
        Dim InterfaceList As New List(Of PelbeVel.SNMP_Interface)
        Dim VLANAccess As New List(Of PelbeVel.SNMP_InterfaceAccess)
        Dim TrunkInfo As New List(Of PelbeVel.SNMP_InterfaceTrunkState)
        Dim ReturnVLANList As New List(Of PelbeVel.SNMP_Interface_VLAN_conf)
        Try
            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                InterfaceList = ObtaVia.SNMPInterfaces.getAllSNMPInterfacesByList(IPAddress)
                If IsNothing(InterfaceList) = False Then
                    ' Access VLANs and trunk states are fetched separately and joined by ifIndex
                    ' later. Either may come back Nothing, and WalkToInterfaceVLANConfiguration
                    ' treats that as an empty list.
                    VLANAccess = mySNMPinfo.getCiscoVlanAccessByIfIndex(IPAddress, Me.DeviceConfiguration.CredentialSNMP, Me.DeviceConfiguration.CredentialSNMP.Timeout)
                    TrunkInfo = mySNMPinfo.getCiscoVlanTrunkStatusByIfIndex(IPAddress, Me.DeviceConfiguration.CredentialSNMP, Me.DeviceConfiguration.CredentialSNMP.Timeout)
                    ReturnVLANList = WalkToInterfaceVLANConfiguration(DeviceConfiguration.NetworkAgentID, InterfaceList, VLANAccess, TrunkInfo)
                Else

                End If
                Return ReturnVLANList
            Else
                InterfaceList = ObtaVia.SNMPInterfaces.getAllSNMPInterfacesByList(IPAddress)
                If IsNothing(InterfaceList) = False Then
                    VLANAccess = NetworkAgent_getCiscoVlanAccessByIfIndex(DeviceConfiguration.NetworkAgentID, mIPAddress, Me.DeviceConfiguration.CredentialSNMP, Me.DeviceConfiguration.CredentialSNMP.Timeout)
                    TrunkInfo = NetworkAgent_getCiscoVlanTrunkStatusByIfIndex(DeviceConfiguration.NetworkAgentID, mIPAddress, Me.DeviceConfiguration.CredentialSNMP, Me.DeviceConfiguration.CredentialSNMP.Timeout)
                    ReturnVLANList = WalkToInterfaceVLANConfiguration(DeviceConfiguration.NetworkAgentID, InterfaceList, VLANAccess, TrunkInfo)
                Else

                End If
                Return ReturnVLANList
            End If
        Catch ex As Exception
        Finally
            InterfaceList = Nothing
            VLANAccess = Nothing
            TrunkInfo = Nothing
            ReturnVLANList = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Walks the VLAN table and returns one entry per column-2 row, filled in by columns 3 to 5. It
    ''' uses a direct walk with the read community, protocol version, timeout and port from the SNMP
    ''' credential, or an agent GetBulk walk when an agent ID is set. The result is an empty list
    ''' when the walk returns Nothing, and Nothing on any exception.
    ''' </summary>
    Function getSNMP_CiscoActiveVLANS() As List(Of PelbeVel.SNMP_vtpVLAN)
        Dim mySNMPinfo As New NSSnmpInfo.SNMP_Info
        Dim SNMPWalkOID As List(Of PelbeVel.SNMP_Walk_Data)
        Dim VLANList As New List(Of PelbeVel.SNMP_vtpVLAN)
        Try
            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                SNMPWalkOID = mySNMPinfo.WalkSubTree2(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion, "1.3.6.1.4.1.9.9.46.1.3.1.1", Me.DeviceConfiguration.CredentialSNMP.Timeout, Me.DeviceConfiguration.CredentialSNMP.Port)
            Else
                SNMPWalkOID = NetworkAgentService.NetworkAgent_SNMPWalk(DeviceConfiguration.NetworkAgentID, IPAddress, "1.3.6.1.4.1.9.9.46.1.3.1.1", DeviceConfiguration.CredentialSNMP, Me.DeviceConfiguration.CredentialSNMP.Timeout, SNMPWalkMethod.GetBulk)
            End If
            If IsNothing(SNMPWalkOID) = False Then
                For Each line As SNMP_Walk_Data In SNMPWalkOID

                    Dim oidParts As String() = Strings.Split(line.OID, ".")
                    ' The VLAN index is taken from the last OID part before the leading dot is
                    ' removed. This gives the same text as taking it afterwards, because only the
                    ' front of the OID changes.
                    Dim VlanIndexText As String = oidParts(oidParts.Length - 1)
                    If line.OID.StartsWith(".") Then line.OID = Microsoft.VisualBasic.Right(line.OID, line.OID.Length - 1)
                    Select Case True
                        ' Column 1 rows are ignored. The prefixes have no trailing dot, and Select
                        ' Case True stops at the first match, so rows of higher columns that start
                        ' with the same digit, such as column 12, also land in this empty case and
                        ' are ignored.
                        Case line.OID.StartsWith("1.3.6.1.4.1.9.9.46.1.3.1.1.1")
                        Case line.OID.StartsWith("1.3.6.1.4.1.9.9.46.1.3.1.1.2")
                            ' Column 2 is the only column that creates entries, and it records the
                            ' index text and state. Columns 3 to 5 find the entry by that index
                            ' text, so they depend on column 2 rows arriving first. A missing
                            ' entry makes the assignment throw and the whole method return
                            ' Nothing.
                            Dim vlan As New SNMP_vtpVLAN
                            vlan.VLANIndex = VlanIndexText
                            vlan.VLANState = line.Value
                            VLANList.Add(vlan)
                        Case line.OID.StartsWith("1.3.6.1.4.1.9.9.46.1.3.1.1.3")
                            Dim vlan As New SNMP_vtpVLAN
                            vlan = VLANList.Find(Function(c) c.VLANIndex = VlanIndexText)
                            ' The row value is compared as a number. Values 1 to 6 map to the
                            ' vtpVlanType members, so a value of 5 gives trunk. Any other value
                            ' leaves VLANType at its default.
                            Select Case line.Value
                                Case 1
                                    vlan.VLANType = vtpVlanType.normal
                                Case 2
                                    vlan.VLANType = vtpVlanType.reserved
                                Case 3
                                    vlan.VLANType = vtpVlanType.internal
                                Case 4
                                    vlan.VLANType = vtpVlanType.secondary
                                Case 5
                                    vlan.VLANType = vtpVlanType.trunk
                                Case 6
                                    vlan.VLANType = vtpVlanType.normal_mode_remapped_vlans
                            End Select
                        Case line.OID.StartsWith("1.3.6.1.4.1.9.9.46.1.3.1.1.4")
                            Dim vlan As New SNMP_vtpVLAN
                            vlan = VLANList.Find(Function(c) c.VLANIndex = VlanIndexText)
                            vlan.VLANName = line.Value.ToString
                        Case line.OID.StartsWith("1.3.6.1.4.1.9.9.46.1.3.1.1.5")
                            Dim vlan As New SNMP_vtpVLAN
                            vlan = VLANList.Find(Function(c) c.VLANIndex = VlanIndexText)
                            vlan.VLANMTU = line.Value

                    End Select
                Next
            Else

            End If
            Return VLANList
        Catch ex As Exception
            Return Nothing
        Finally
            mySNMPinfo = Nothing
            SNMPWalkOID = Nothing
            VLANList = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sets one interface's access VLAN by writing VLAN as an integer to the base OID with IfIndex
    ''' appended. For example, IfIndex 10101 and VLAN 104 write 104 to the OID ending in .10101. The
    ''' function has no declared return type, so it returns Object: whatever the chosen set call
    ''' returns, or Nothing if that call throws.
    ''' </summary>
    Function setCiscoAccessVlan(ByVal IfIndex As Integer, ByVal VLAN As Integer)
        'VLAN
        'CLI
        'Interface Ethernet0/20
        'switchport access vlan 104
        'switchport mode access
        Dim listeOID As New List(Of PelbeVel.SNMP_Data_Value)
        Dim mySNMPinfo As New NSSnmpInfo.SNMP_Info
        Try
            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                ' The direct path passes the write community and protocol version from the SNMP
                ' credential but no timeout.
                Return mySNMPinfo.SNMPSet(Me.mIPAddress, Me.DeviceConfiguration.CredentialSNMP.CommunityWrite, Me.DeviceConfiguration.CredentialSNMP.ProtocolVersion, "1.3.6.1.4.1.9.9.68.1.2.2.1.2." & IfIndex, VLAN, SNMP_DataType.ASN1_INTEGER)
            Else
                ' The agent path wraps the single value in a list and sends it with the whole
                ' credential and its timeout.
                Dim NewOID As New SNMP_Data_Value("1.3.6.1.4.1.9.9.68.1.2.2.1.2." & IfIndex, SNMP_DataType.ASN1_INTEGER, VLAN)
                listeOID.Add(NewOID)
                Return NetworkAgentService.NetworkAgent_SNMPSet(DeviceConfiguration.NetworkAgentID, Me.mIPAddress, listeOID, Me.DeviceConfiguration.CredentialSNMP, Me.DeviceConfiguration.CredentialSNMP.Timeout)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            listeOID = Nothing
            mySNMPinfo = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Exceptions, including a Nothing interface list, make this return Nothing.
    ''' </summary>
    Function WalkToInterfaceVLANConfiguration(ByVal NetworkAgentID As String, ByVal InterfaceList As List(Of SNMP_Interface), ByVal intfaccess As List(Of SNMP_InterfaceAccess), ByVal InterfaceTrunks As List(Of SNMP_InterfaceTrunkState)) As List(Of PelbeVel.SNMP_Interface_VLAN_conf)
        Dim bytrunk As Boolean
        Dim trunkDebugText As String = ""
        Dim vlanDebugText As String = ""
        Dim myinfo As New NSSnmpInfo.SNMP_Info
        Dim list As New List(Of SNMP_Interface_VLAN_conf)
        Try
            ' Only interfaces whose IfType is GigabitEthernet get an entry, and all other types
            ' are left out of the result. Each kept interface yields exactly one configuration, in
            ' the order of InterfaceList.
            For Each intf As SNMP_Interface In InterfaceList
                If intf.IfType = Ethernet_Interface_Type.GigabitEthernet Then

                    Dim myvlanconf As New SNMP_Interface_VLAN_conf
                    myvlanconf.IfInterface = intf
                    bytrunk = False
                    ' A Nothing trunk or access list is replaced by an empty one, so a kept
                    ' interface is still added with only IfInterface set.
                    For Each line In If(InterfaceTrunks, New List(Of SNMP_InterfaceTrunkState))
                        If line.IfIndex = intf.IfIndex Then
                            ' The first matching trunk entry with state Enable is stored, its
                            ' trunk VLANs are fetched with a fixed timeout of 3000, and the scan
                            ' stops. A matching entry in any other state is passed over and the
                            ' scan continues.
                            If line.TrunkState = Interface_TrunkState.Enable Then
                                bytrunk = True
                                trunkDebugText = " > " & line.TrunkState.ToString
                                myvlanconf.InterfaceTrunkState = line
                                If bytrunk Then
                                    Dim Vlantrunks As SNMP_TrunkVLANS
                                    ' An error while fetching trunk VLANs is swallowed. VLANS then
                                    ' stays unset, but the trunk state is still recorded for the
                                    ' interface.
                                    Try
                                    If String.IsNullOrEmpty(NetworkAgentID) Then
                                        Vlantrunks = myinfo.getSNMP_CiscoTrunkVLANS(Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP, intf.IfIndex, 3000)
                                    Else
                                        Vlantrunks = NetworkAgent_getSNMP_CiscoTrunkVLANS(DeviceConfiguration.NetworkAgentID, mIPAddress, Me.DeviceConfiguration.CredentialSNMP, intf.IfIndex, 3000)
                                    End If
                                    myvlanconf.VLANS = Vlantrunks
                                    Catch trunkEx As Exception
                                    End Try
                                Else

                                End If
                                Exit For
                            Else
                                bytrunk = False
                            End If
                        End If
                    Next
                    ' Each matching access entry replaces InterfaceTrunkState with a new VLan
                    ' state. An interface found in both lists therefore ends up marked VLan even
                    ' if a trunk was found and VLANS was filled. When several access entries
                    ' match, the last one wins.
                    For Each Access In If(intfaccess, New List(Of SNMP_InterfaceAccess))
                        If Access.IfIndex = intf.IfIndex Then
                            vlanDebugText = " > VLAN " & Access.VlaNId
                            Dim mytrunkstate As New SNMP_InterfaceTrunkState
                            mytrunkstate.TrunkState = Interface_TrunkState.VLan
                            mytrunkstate.IfIndex = intf.IfIndex
                            myvlanconf.InterfaceTrunkState = mytrunkstate
                            myvlanconf.InterfaceAccess = Access
                        End If
                    Next
                    ' The configuration is added whether or not any trunk or access entry matched
                    ' this interface.
                    list.Add(myvlanconf)
                    trunkDebugText = ""
                    vlanDebugText = " "
                End If
            Next
            Return list
        Catch ex As Exception

        End Try
    End Function
End Class
