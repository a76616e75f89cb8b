' Reads switch tables from a device over SNMP, either directly from this host or through a network
' agent when DeviceConfiguration.NetworkAgentID is set, and turns the walked rows into typed
' lists. LLDP neighbour rows are joined with the local port table and with the polled interface
' list to find each neighbour's local IfIndex and its IPv4 management addresses. MAC forwarding
' entries and bridge base ports are walked once per VLAN and then joined on base port and VLAN, so
' each MAC carries the IfIndex of the port it was learned on. Every method catches all exceptions
' and returns either Nothing or the list built so far, so callers must check the result.
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports FGAlerter
Imports PelbeVel
Imports FGLogging
Imports FGServerCommGeneral
Imports NSMSTeams
Imports NSSnmpInfo
Imports nswcf
Imports nswcf.SyslogServer
Imports RawNetwork
Imports RedFishApi
Imports FGSchedule
Imports Newtonsoft.Json
Imports NSslackClient
Imports edtFTPnet
Imports FGDBLogging
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Net

Partial Public Class SyslogHost
#Region "SNMP For Devices"

    ''' <summary>
    ''' Builds one SNMP_LLDP_Interface per remote LLDP row by combining three walks: the remote
    ''' table, the local port table and the remote management address table. Returns Nothing if any
    ''' step throws.
    ''' </summary>
    Public Function getSNMPAllLLDPRemoteInterfaces() As List(Of SNMP_LLDP_Interface)
        Try
            Dim SNMP As New NSSnmpInfo.SNMP_Info
            Dim NewInterfaces As New List(Of SNMP_LLDP_Interface)
            Dim rawLLDP As List(Of SNMP_lldpRemTable)
            Dim rawLLDPLocal As List(Of SNMP_lldpLocPortTable)
            Dim rawLLDPAddress As List(Of SNMP_lldpRemManAddr)
            ' With no agent ID the device is queried directly from this host. Otherwise the same
            ' three tables are fetched through the network agent named by NetworkAgentID.
            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                rawLLDP = SNMP.getLLDPRemote(mIPAddress, Me.DeviceConfiguration.CredentialSNMP.CommunityRead, Me.DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                ' Sorting by lldpRemIndex makes the returned list follow remote index order,
                ' whatever order the walk delivered.
                rawLLDP = rawLLDP.OrderBy(Function(l) l.lldpRemIndex).ToList
                rawLLDPLocal = SNMP.getLLDPLocal(mIPAddress, Me.DeviceConfiguration.CredentialSNMP.CommunityRead, Me.DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                rawLLDPAddress = SNMP.getLLDPRemoteManAddr(mIPAddress, Me.DeviceConfiguration.CredentialSNMP, 3000)
            Else
                rawLLDP = NetworkAgent_getLLDPRemote(DeviceConfiguration.NetworkAgentID, mIPAddress, Me.DeviceConfiguration.CredentialSNMP, 3000)
                rawLLDP = rawLLDP.OrderBy(Function(l) l.lldpRemIndex).ToList
                rawLLDPLocal = NetworkAgent_getLLDPLocal(DeviceConfiguration.NetworkAgentID, mIPAddress, Me.DeviceConfiguration.CredentialSNMP, 3000)
                rawLLDPAddress = NetworkAgent_getLLDPRemoteManAddr(DeviceConfiguration.NetworkAgentID, mIPAddress, Me.DeviceConfiguration.CredentialSNMP, 3000)
            End If
            For Each tLldp As SNMP_lldpRemTable In rawLLDP
                Dim tempLLDP As New SNMP_LLDP_Interface

                tempLLDP.DeviceID = Me.DeviceID
                tempLLDP.RemotePortDescription = tLldp.lldpRemPortDesc
                tempLLDP.RemoteSystem = tLldp.lldpRemSysdesc
                tempLLDP.RemoteChassisID = tLldp.lldpRemChassisId
                tempLLDP.RemoteHostname = tLldp.lldpRemSysName
                tempLLDP.RemoteLocalPortNum = tLldp.lldpRemLocalPortNum

                Console.WriteLine("LLDP Index " & tLldp.lldpRemIndex)

                ' When the neighbour sends no port description, the port ID is used instead. If
                ' both are empty, RemotePortDescription stays empty.
                If String.IsNullOrEmpty(tLldp.lldpRemPortDesc) Then
                    If String.IsNullOrEmpty(tLldp.lldpRemPortId) = False Then tempLLDP.RemotePortDescription = tLldp.lldpRemPortId
                End If
                Console.WriteLine("LLDP Port Description " & tLldp.lldpRemPortDesc)
                Console.WriteLine("LLDP Port ID " & tLldp.lldpRemPortId)
                Console.WriteLine("LLDP System Description " & tLldp.lldpRemSysdesc)
                Console.WriteLine("LLDP System Name " & tLldp.lldpRemSysName)
                Console.WriteLine("LLDP System Chassis ID " & tLldp.lldpRemChassisId)
                Console.WriteLine("LLDP System Chassis SubType " & tLldp.lldpRemChassisIdSubtype.ToString)
                Console.WriteLine("LLDP Local Port Number " & tLldp.lldpRemLocalPortNum)

                ' The remote row's lldpRemLocalPortNum links it to the local port table.
                ' FirstOrDefault gives Nothing when no local row has that port number.
                Dim singleLLDPLocal As SNMP_lldpLocPortTable = rawLLDPLocal.Where(Function(l) l.lldpLocPortNum = tLldp.lldpRemLocalPortNum).FirstOrDefault

                If Not IsNothing(singleLLDPLocal) Then
                    Console.WriteLine("LLDP Local Port Description " & singleLLDPLocal.lldpLocPortDesc)
                    Console.WriteLine("LLDP Local Port ID " & singleLLDPLocal.lldpLocPortNum)
                End If
                ' getAllSNMPInterfacesByList is called once for every neighbour row, not once per
                ' method call.
                Dim tempInterfaces As List(Of SNMP_Interface) = ObtaVia.SNMPInterfaces.getAllSNMPInterfacesByList(mIPAddress)
                ' When no local port row matched, no interface is found and LocalIfIndex is left
                ' unset. The local IfIndex is taken as the interface whose IfIndex equals
                ' lldpLocPortNum.
                Dim SingleInterface As SNMP_Interface = tempInterfaces.Where(Function(i) Not IsNothing(singleLLDPLocal) AndAlso i.IfIndex = singleLLDPLocal.lldpLocPortNum).FirstOrDefault
                If Not IsNothing(SingleInterface) Then
                    Console.WriteLine("LLDP Local IfIndex " & SingleInterface.IfIndex)
                    tempLLDP.LocalIfIndex = SingleInterface.IfIndex
                End If

                If Not IsNothing(rawLLDPAddress) Then
                    ' Management addresses are tied to neighbours by lldpRemIndex, and a neighbour
                    ' may have several. Only entries with IpVersion 4 are added to
                    ' RemoteManagementAddress; entries with any other version are left out.
                    Dim rawAddresses As List(Of SNMP_lldpRemManAddr) = rawLLDPAddress.Where(Function(a) a.lldpRemIndex = tLldp.lldpRemIndex).ToList

                    If Not IsNothing(rawAddresses) Then

                        For Each raw In rawAddresses
                            Console.WriteLine("LLDP Management Address " & raw.lldpRemManAddr)
                            Console.WriteLine("LLDP Management OID " & raw.lldpRemManAddrOID)
                            If raw.IpVersion = 4 Then
                                tempLLDP.RemoteManagementAddress.Add(raw.lldpRemManAddr)
                            End If
                        Next
                    End If
                End If
                NewInterfaces.Add(tempLLDP)
                Console.WriteLine("")

            Next

            Return NewInterfaces

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Walks the bridge forwarding table (dot1dTpFdbTable, 1.3.6.1.2.1.17.4.3.1) for one VLAN and
    ''' returns one entry per learned MAC with its bridge base port. Returns Nothing when no SNMP
    ''' credential is configured or when anything throws.
    ''' </summary>
    Public Function getSNMP_MacAddressTable(Optional VlanID As Integer = 1) As List(Of SNMP_MacAddressTable)
        Dim NewInterfaces As New List(Of SNMP_MacAddressTable)
        Dim rawMac As List(Of SNMP_Walk_Data)
        Try
            If IsNothing(DeviceConfiguration.CredentialSNMP) Then Return Nothing
            Dim _DeviceCredential As New DeviceCredential
            ' For VLANs other than 1, the read community becomes "community@vlan", so the device
            ' answers with that VLAN's table. For example, "public" becomes "public@20" for VLAN
            ' 20. Only the community, protocol version and credential type are copied into this
            ' per-VLAN credential; the timeout is read from the configured credential.
            If VlanID = 1 Then
                _DeviceCredential.CommunityRead = DeviceConfiguration.CredentialSNMP.CommunityRead
            Else
                _DeviceCredential.CommunityRead = DeviceConfiguration.CredentialSNMP.CommunityRead & "@" & VlanID
            End If
            _DeviceCredential.ProtocolVersion = DeviceConfiguration.CredentialSNMP.ProtocolVersion
            _DeviceCredential.CredentialType = DeviceConfiguration.CredentialSNMP.CredentialType
            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                Dim SNMP As New NSSnmpInfo.SNMP_Info
                rawMac = SNMP.WalkSubTree2(IPAddress, _DeviceCredential.CommunityRead, _DeviceCredential.ProtocolVersion, "1.3.6.1.2.1.17.4.3.1", DeviceConfiguration.CredentialSNMP.Timeout, 161)
            Else
                rawMac = NetworkAgentService.NetworkAgent_SNMPWalk(DeviceConfiguration.NetworkAgentID, IPAddress, "1.3.6.1.2.1.17.4.3.1", _DeviceCredential, DeviceConfiguration.CredentialSNMP.Timeout, SNMPWalkMethod.WalkSubTree2)

            End If

            If Not IsNothing(rawMac) Then
                For Each tMac As SNMP_Walk_Data In rawMac
                    Dim mOID As String = tMac.OID
                    Dim oidParts() As String = Split(tMac.OID, ".")
                    ' Stripping the leading dot lets the StartsWith checks below match whether or
                    ' not the walk returned OIDs that begin with a dot.
                    If tMac.OID.StartsWith(".") Then
                        tMac.OID = Right(tMac.OID, tMac.OID.Length - 1)
                    End If

                    Select Case True
                        ' Only column 2 (the port) rows are kept; rows from the other columns fall
                        ' through. The row index after the column is the MAC as six decimal parts.
                        ' For example, ...17.4.3.1.2.0.17.34.51.68.85 with value 7 means that MAC
                        ' was learned on base port 7. The whole OID is handed to SNMPOIDToMAC to
                        ' form PhysAddress.
                        Case tMac.OID.StartsWith("1.3.6.1.2.1.17.4.3.1.2")
                            Dim tempInterface As New SNMP_MacAddressTable
                            tempInterface.PhysAddress = mdSyslogFunctions.SNMPOIDToMAC(tMac.OID)
                            tempInterface.VlanID = VlanID
                            tempInterface.BasePort = tMac.Value

                            NewInterfaces.Add(tempInterface)
                    End Select
                Next
            End If


            Return NewInterfaces
        Catch ex As Exception
            Return Nothing
        Finally
            rawMac = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Walks the IP-to-media table (1.3.6.1.2.1.4.22) and joins its columns into one record per
    ''' row, holding IfIndex, MAC and IP address. Returns Nothing with no SNMP credential or on any
    ''' exception.
    ''' </summary>
    Public Function getSNMP_ipNetToMediaTable() As List(Of SNMP_ipnetToMediaTable)
        Try
            Dim NewInterfaces As New List(Of SNMP_ipnetToMediaTable)
            If IsNothing(DeviceConfiguration.CredentialSNMP) Then Return Nothing
            Dim rawData As List(Of SNMP_Walk_Data)

            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                Dim SNMP As New NSSnmpInfo.SNMP_Info
                rawData = SNMP.WalkSubTree2(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion, "1.3.6.1.2.1.4.22", Me.DeviceConfiguration.CredentialSNMP.Timeout, 161)
            Else
                rawData = NetworkAgentService.NetworkAgent_SNMPWalk(DeviceConfiguration.NetworkAgentID, IPAddress, "1.3.6.1.2.1.4.22", DeviceConfiguration.CredentialSNMP, Me.DeviceConfiguration.CredentialSNMP.Timeout, SNMPWalkMethod.WalkSubTree2)

            End If


            ' If the walk returned Nothing, this loop throws and the method returns Nothing.
            For Each tData As SNMP_Walk_Data In rawData
                Dim mOID As String = tData.OID
                Dim oidParts() As String = Split(tData.OID, ".")
                ' The row key is the last five OID parts: the ifIndex followed by the four IPv4
                ' octets. For example, ...4.22.1.3.5.10.0.0.1 gives ID "5.10.0.0.1". Every column
                ' of the same row yields the same key, and that is how the columns are joined. The
                ' key is taken before the leading dot is removed, which leaves the last five parts
                ' unchanged.
                Dim tempID As String = oidParts(oidParts.Length - 5) & "." & oidParts(oidParts.Length - 4) & "." & oidParts(oidParts.Length - 3) & "." & oidParts(oidParts.Length - 2) & "." & oidParts(oidParts.Length - 1)
                If tData.OID.StartsWith(".") Then
                    tData.OID = Right(tData.OID, tData.OID.Length - 1)
                End If

                Select Case True
                    ' Column 1 rows create the records; columns 2 and 3 only look them up by ID.
                    ' This relies on the walk returning all column 1 rows before the others, as a
                    ' subtree walk in OID order does. A later-column row with no matching record
                    ' makes Find return Nothing, the assignment throws, and the method returns
                    ' Nothing.
                    Case tData.OID.StartsWith("1.3.6.1.2.1.4.22.1.1.")
                        ' IfIndex
                        Dim tempInterface As New SNMP_ipnetToMediaTable
                        tempInterface.IfIndex = tData.Value.ToString
                        tempInterface.ID = tempID
                        NewInterfaces.Add(tempInterface)
                    Case tData.OID.StartsWith("1.3.6.1.2.1.4.22.1.2.")
                        ' Physical
                        Dim tempInterface As SNMP_ipnetToMediaTable = NewInterfaces.Find(Function(i) i.ID = tempID)
                        ' The MAC is decoded from the raw octet value rather than the display
                        ' value. When decoding gives an empty string, PhysAddress is left unset.
                        Dim tempMACAddress As String = mdSyslogFunctions.SNMPOctetToMAC(tData.Raw)
                        If String.IsNullOrEmpty(tempMACAddress) Then
                        Else
                            tempInterface.PhysAddress = tempMACAddress
                        End If
                    Case tData.OID.StartsWith("1.3.6.1.2.1.4.22.1.3.")
                        ' IPAddress
                        Dim tempInterface As New SNMP_ipnetToMediaTable
                        ' The IP address is set on the record created by the column 1 row with the
                        ' same key.
                        tempInterface = NewInterfaces.Find(Function(i) i.ID = tempID)
                        tempInterface.IPAddress = tData.Value.ToString
                End Select

            Next

            Return NewInterfaces
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks the bridge base port table (dot1dBasePortTable, 1.3.6.1.2.1.17.1.4) for one VLAN,
    ''' using the same "community@vlan" rule as getSNMP_MacAddressTable, and hands the rows to
    ''' WalkToBaseTable. Returns Nothing when no SNMP credential is set. When WalkToBaseTable fails,
    ''' its Nothing is passed on as the result.
    ''' </summary>
    Public Function getSNMP_BasePortList(Optional VlanID As Integer = 1) As List(Of SNMP_Base_PortTable)
        Dim NewInterfaces As New List(Of SNMP_Base_PortTable)
        Dim rawMac As List(Of SNMP_Walk_Data)
        Try
            If IsNothing(DeviceConfiguration.CredentialSNMP) Then Return Nothing
            Dim _DeviceCredential As New DeviceCredential
            If VlanID = 1 Then
                _DeviceCredential.CommunityRead = DeviceConfiguration.CredentialSNMP.CommunityRead
            Else
                _DeviceCredential.CommunityRead = DeviceConfiguration.CredentialSNMP.CommunityRead & "@" & VlanID
            End If
            _DeviceCredential.ProtocolVersion = DeviceConfiguration.CredentialSNMP.ProtocolVersion
            _DeviceCredential.CredentialType = DeviceConfiguration.CredentialSNMP.CredentialType
            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                Dim SNMP As New NSSnmpInfo.SNMP_Info
                rawMac = SNMP.WalkSubTree2(IPAddress, _DeviceCredential.CommunityRead, _DeviceCredential.ProtocolVersion, "1.3.6.1.2.1.17.1.4", Me.DeviceConfiguration.CredentialSNMP.Timeout, 161)
            Else
                rawMac = NetworkAgentService.NetworkAgent_SNMPWalk(DeviceConfiguration.NetworkAgentID, IPAddress, "1.3.6.1.2.1.17.1.4", _DeviceCredential, Me.DeviceConfiguration.CredentialSNMP.Timeout, SNMPWalkMethod.WalkSubTree2)

            End If
            If Not IsNothing(rawMac) Then
                NewInterfaces = WalkToBaseTable(rawMac, VlanID)
            End If


            Return NewInterfaces
        Catch ex As Exception
            Return NewInterfaces
        Finally
            rawMac = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns a base port table walk into one SNMP_Base_PortTable per base port, tagged with VlanID.
    ''' Returns an empty list for Nothing input and Nothing if any row throws.
    ''' </summary>
    Public Function WalkToBaseTable(Walkdata As List(Of SNMP_Walk_Data), Optional VlanID As Integer = 1) As List(Of SNMP_Base_PortTable)
        Dim NewInterfaces As New List(Of SNMP_Base_PortTable)
        Try
            If Not IsNothing(Walkdata) Then
                For Each tMac As SNMP_Walk_Data In Walkdata
                    If tMac.OID.StartsWith(".") Then
                        tMac.OID = Right(tMac.OID, tMac.OID.Length - 1)
                    End If
                    Dim oidParts() As String = Split(tMac.OID, ".")
                    Dim ID As Long

                    Select Case True
                        ' Column 1 holds the base port number itself and creates the record.
                        ' Columns 2 to 5 find that record by the last OID part, which is the base
                        ' port index. For example, ...17.1.4.1.2.7 with value 10107 sets
                        ' BaseIfPortIndex 10107 on base port 7. Column 1 rows must come first in
                        ' the walk; otherwise Find gives Nothing and the method returns Nothing.
                        Case tMac.OID.StartsWith("1.3.6.1.2.1.17.1.4.1.1.")
                            Dim tempInterface As New SNMP_Base_PortTable
                            tempInterface.VlanID = VlanID
                            tempInterface.BasePort = tMac.Value
                            NewInterfaces.Add(tempInterface)
                        Case tMac.OID.StartsWith("1.3.6.1.2.1.17.1.4.1.2.")
                            ' The OID part is a String converted implicitly to Long. A non-numeric
                            ' part throws, and the method then returns Nothing.
                            ID = oidParts(oidParts.Length - 1)
                            Dim indexID As Long = oidParts(oidParts.Length - 2)
                            Dim tempInterface As SNMP_Base_PortTable = NewInterfaces.Find(Function(i) i.BasePort = ID)
                            tempInterface.BaseIfPortIndex = tMac.Value

                        Case tMac.OID.StartsWith("1.3.6.1.2.1.17.1.4.1.3.")
                            ID = oidParts(oidParts.Length - 1)
                            Dim indexID As Long = oidParts(oidParts.Length - 2)
                            Dim tempInterface As SNMP_Base_PortTable = NewInterfaces.Find(Function(i) i.BasePort = ID)
                            tempInterface.BasePortCircuit = tMac.Value.ToString

                            ' .iso(1).org(3).dod(6).internet(1).mgmt(2).mib-2(1).dot1dBridge(17).dot1dBase(1).dot1dBasePortTable(4).dot1dBasePortEntry(1).dot1dBasePortDelayExceededDiscards(4)
                        Case tMac.OID.StartsWith("1.3.6.1.2.1.17.1.4.1.4.")
                            ID = oidParts(oidParts.Length - 1)
                            Dim indexID As Long = oidParts(oidParts.Length - 2)
                            Dim tempInterface As SNMP_Base_PortTable = NewInterfaces.Find(Function(i) i.BasePort = ID)
                            tempInterface.BasePortDelayExceededDiscards = tMac.Value
                        Case tMac.OID.StartsWith("1.3.6.1.2.1.17.1.4.1.5.")
                            ID = oidParts(oidParts.Length - 1)
                            Dim indexID As Long = oidParts(oidParts.Length - 2)
                            Dim tempInterface As SNMP_Base_PortTable = NewInterfaces.Find(Function(i) i.BasePort = ID)
                            tempInterface.BasePortMtuExceededDiscards = tMac.Value
                    End Select
                Next
                Return NewInterfaces
            End If
            Return NewInterfaces

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Grabbes from the device the MAC addresses that it can see over SNMP
    ''' </summary>
    ''' <returns>provides a list of SNMP_MacAddressTable records</returns>
    ''' <remarks></remarks>
    Public Function getSNMP_MacAddressTableList(Optional VlanID As Integer = 0) As List(Of SNMP_MacAddressTable)
        Dim NewInterfaces As New List(Of SNMP_MacAddressTable)
        Dim NewBaseTable As New List(Of SNMP_Base_PortTable)

        Dim ciscoVLANs As New List(Of SNMP_vtpVLAN)
        Try
            ' VlanID 0 means every active VLAN reported by getSNMP_CiscoActiveVLANS is walked, and
            ' VLAN 1 alone is used when that list is empty. A non-zero VlanID walks only that
            ' VLAN.
            If VlanID = 0 Then
                ciscoVLANs = getSNMP_CiscoActiveVLANS()
                If ciscoVLANs.Count = 0 Then
                    Dim tVlan As New SNMP_vtpVLAN
                    tVlan.VLANIndex = 1
                    ciscoVLANs.Add(tVlan)
                End If
            Else
                Dim tVlan As New SNMP_vtpVLAN
                tVlan.VLANIndex = VlanID
                ciscoVLANs.Add(tVlan)
            End If

            ' Each VLAN is walked twice, once for MACs and once for base ports. If either call
            ' returns Nothing, AddRange throws and the catch returns the MACs gathered so far,
            ' with IfIndex not yet filled in.
            For Each Vlan As SNMP_vtpVLAN In ciscoVLANs
                NewInterfaces.AddRange(getSNMP_MacAddressTable(Vlan.VLANIndex))
                NewBaseTable.AddRange(getSNMP_BasePortList(Vlan.VLANIndex))

            Next
            ' Matching uses BasePort and VlanID, so each MAC takes the IfIndex from the base
            ' port table of its own VLAN.
            For Each basePort As SNMP_Base_PortTable In NewBaseTable
                ' Every base port is compared with every MAC, so the cost grows with the product
                ' of the two list sizes. For example, a MAC on base port 7 in VLAN 20 gets the
                ' BaseIfPortIndex of base port 7 from VLAN 20's walk, not from VLAN 1's.
                For Each mac As SNMP_MacAddressTable In NewInterfaces
                    If basePort.BasePort = mac.BasePort AndAlso basePort.VlanID = mac.VlanID Then
                        mac.IfIndex = basePort.BaseIfPortIndex
                    End If

                Next
            Next
            Return NewInterfaces
        Catch ex As Exception
            Return NewInterfaces
        Finally
            ' Clearing these locals in Finally does not change the result, because Return has
            ' already evaluated NewInterfaces before Finally runs.
            ciscoVLANs = Nothing
            NewInterfaces = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Asks SNMP_Info to discover Fibre Channel ports at the configured IP address, always directly
    ''' rather than through a network agent. Returns Nothing if that throws, including when no SNMP
    ''' credential is set.
    ''' </summary>
    Public Function getSNMPAllFibreInterfaces() As ArrayList
        Dim SNMP As New NSSnmpInfo.SNMP_Info
        Try
            Return SNMP.DiscoverFibreChanelPorts(Me.DeviceConfiguration.IPAddress, Me.DeviceConfiguration.CredentialSNMP.CommunityRead, Me.DeviceConfiguration.CredentialSNMP.ProtocolVersion)
        Catch ex As Exception
            Return Nothing
        Finally
            SNMP = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the interface list stored in the device configuration without querying the device.
    ''' Returns Nothing if reading it throws.
    ''' </summary>
    Public Function getSNMPSelectedInterfaces() As ArrayList
        Try
            Return Me.DeviceConfiguration.SNMPInterfaces
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region


End Class
