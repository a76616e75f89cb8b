' Partial SyslogHost methods that read and change device state over SNMP by sending walks, gets
' and sets through NetworkAgentService, addressed by a network agent ID and a target IP. Interface
' data is gathered with four walks and merged into SNMP_IfIndexOperationalStatus objects keyed by
' ifIndex, which is always the last arc of the returned OID. The Cisco helpers start a
' running-config copy and then poll its state, read trunk state, access VLAN and trunk VLAN
' bitmaps per interface. The LLDP reader creates remote-table rows from one column and fills later
' columns by matching their index, so it depends on the column-by-column order of the walk. Most
' failures are swallowed and turn into Nothing, False or a partial list.
Imports System.Threading
Imports MySql.Data.MySqlClient
Imports PelbeVel

Partial Public Class SyslogHost

#Region "snmp exteneded functions"

    ''' <summary>
    ''' Builds the interface list for this host's own device from Me.DeviceConfiguration and
    ''' Me.mIPAddress. The ifTable walk creates the objects, and the ifXTable walks then enrich them
    ''' in place. Each enrichment step has its own Try, so a failure in one still leaves the others'
    ''' results. Only a failed base conversion or an error outside the inner blocks returns Nothing.
    ''' </summary>
    Public Function NetworkAgent_getSNMP_IfIndex() As List(Of SNMP_IfIndexOperationalStatus)
        Dim CredToUse As DeviceCredential
        Dim SNMP_OI As New NSSnmpInfo.SNMP_Info

        Dim Interface_lst As New List(Of SNMP_IfIndexOperationalStatus)
        Dim locRawData_WalkIfName As New List(Of SNMP_Walk_Data)
        Dim locRawData_WalkIfStatus As New List(Of SNMP_Walk_Data)
        Dim locRawData_WalkIfAlias As New List(Of SNMP_Walk_Data)
        Dim locRawData_WalkSpeed As New List(Of SNMP_Walk_Data)

        Try

            ' A credential is used only when both the ID string and the credential object are
            ' present. Otherwise CredToUse stays Nothing and is passed to every walk as it is.
            If Not String.IsNullOrEmpty(Me.DeviceConfiguration.CredentialSNMP_ID) Then
                If Not IsNothing(Me.DeviceConfiguration.CredentialSNMP) Then
                    CredToUse = Me.DeviceConfiguration.CredentialSNMP
                End If
            End If

            'ifName
            locRawData_WalkIfStatus = NetworkAgentService.NetworkAgent_SNMPWalk(Me.DeviceConfiguration.NetworkAgentID, Me.mIPAddress, "1.3.6.1.2.1.2.2.1", CredToUse, 3000, SNMPWalkMethod.WalkNext)
            locRawData_WalkIfAlias = NetworkAgentService.NetworkAgent_SNMPWalk(Me.DeviceConfiguration.NetworkAgentID, Me.mIPAddress, "1.3.6.1.2.1.31.1.1.1.1", CredToUse, 3000, SNMPWalkMethod.WalkNext)
            locRawData_WalkSpeed = NetworkAgentService.NetworkAgent_SNMPWalk(Me.DeviceConfiguration.NetworkAgentID, Me.mIPAddress, "1.3.6.1.2.1.31.1.1.1.15", CredToUse, 3000, SNMPWalkMethod.WalkNext)
            locRawData_WalkIfName = NetworkAgentService.NetworkAgent_SNMPWalk(Me.DeviceConfiguration.NetworkAgentID, Me.mIPAddress, "1.3.6.1.2.1.31.1.1.1.18", CredToUse, 3000, SNMPWalkMethod.WalkNext)

            ' If the ifTable walk returns Nothing, Interface_lst stays the empty list created
            ' above, and the method ends by returning that empty list. A Nothing from
            ' WalkToInterface instead aborts the whole method with Nothing.
            If Not IsNothing(locRawData_WalkIfStatus) Then
                Interface_lst = SNMP_OI.WalkToInterface(locRawData_WalkIfStatus)
                If IsNothing(Interface_lst) Then
                    Return Nothing
                End If
            End If

            'ifName exeutel
            Try
                ' Names come from the column-1 walk when it answered. Without it, each interface
                ' falls back to its trimmed NodeDescr, and rows with an empty description keep
                ' whatever name they had.
                If Not IsNothing(locRawData_WalkIfAlias) Then
                    Interface_lst = SNMP_OI.WalkIfNameToInterface(Interface_lst, locRawData_WalkIfAlias)
                Else
                    For Each iRow In Interface_lst
                        If Not String.IsNullOrEmpty(iRow.NodeDescr) Then
                            iRow.NodeIfName = iRow.NodeDescr.Trim
                        End If
                    Next
                End If
            Catch ex As Exception

            End Try

            'ifalias
            Try
                ' Column 18 values are written as NodeIfAlias. An empty value is stored as ""
                ' rather than left unchanged.
                If Not IsNothing(locRawData_WalkIfName) And Not IsNothing(Interface_lst) Then
                    For Each iRow In locRawData_WalkIfName
                        Dim locInterface As SNMP_IfIndexOperationalStatus
                        Dim locOiD() As String = Split(iRow.OID, ".")

                        ' The last arc is the ifIndex, e.g. "1.3.6.1.2.1.31.1.1.1.18.10" gives 10.
                        ' A non-numeric arc throws here and ends only this section.
                        Dim iIfIndexID As Long = locOiD(locOiD.Length - 1)

                        ' Walk rows whose ifIndex has no interface from the ifTable walk are
                        ' ignored.
                        locInterface = Interface_lst.Find(Function(p) p.IfIndex = iIfIndexID)

                        If Not IsNothing(locInterface) Then
                            If Not String.IsNullOrEmpty(iRow.Value.ToString) Then
                                locInterface.NodeIfAlias = iRow.Value.ToString
                            Else
                                locInterface.NodeIfAlias = ""
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception

            End Try

            'ifhighspeed
            Try
                ' Column 15 is read as a speed in Mbps and converted to bits per second.
                If Not IsNothing(locRawData_WalkSpeed) And Not IsNothing(Interface_lst) Then
                    For Each iRow In locRawData_WalkSpeed
                        Dim locInterface As SNMP_IfIndexOperationalStatus
                        Dim locOiD() As String = Split(iRow.OID, ".")

                        Dim iIfIndexID As Long = locOiD(locOiD.Length - 1)

                        locInterface = Interface_lst.Find(Function(p) p.IfIndex = iIfIndexID)

                        ' Example: 1000 becomes 1000 * 1000000 = 1,000,000,000. Values under 100
                        ' leave NodeSpeed as WalkToInterface set it. AndAlso keeps CLng from
                        ' running when no interface matched.
                        If Not IsNothing(locInterface) AndAlso CLng(iRow.Value) >= 100 Then
                            locInterface.NodeSpeed = CLng(iRow.Value) * 1000000
                        Else

                        End If

                    Next
                End If
            Catch ex As Exception

            End Try

            Return Interface_lst

        Catch ex As Exception
            ' Reached only for errors outside the three guarded sections, such as a failing walk
            ' call or base conversion.
            Return Nothing
        Finally
            ' Runs after the return value is taken, so clearing the raw walk lists does not affect
            ' the returned Interface_lst.
            If Not IsNothing(locRawData_WalkIfStatus) Then
                locRawData_WalkIfStatus.Clear()
                locRawData_WalkIfStatus = Nothing
            End If
            If Not IsNothing(locRawData_WalkIfName) Then
                locRawData_WalkIfName.Clear()
                locRawData_WalkIfName = Nothing
            End If
            If Not IsNothing(locRawData_WalkSpeed) Then
                locRawData_WalkSpeed.Clear()
                locRawData_WalkSpeed = Nothing
            End If
            If Not IsNothing(locRawData_WalkIfAlias) Then
                locRawData_WalkIfAlias.Clear()
                locRawData_WalkIfAlias = Nothing
            End If
        End Try

    End Function
    ''' <summary>
    ''' Asks a Cisco device to copy its configuration through a temporary copy-table row. The result
    ''' is True only if the copy reports success within a fixed wait. The Version parameter is not
    ''' read.
    ''' </summary>
    Public Function NetworkAgent_CiscoSaveRunningConfig(ByVal NetworkAgentID As String, ByVal device As String, ByVal Cred As DeviceCredential, ByVal Version As Integer) As Boolean
        ' A random row index is used so that all columns below address the same new row. Every OID
        ' is built as column plus "." plus this index.
        Dim copyRowIndex As Integer = mdSyslogFunctions.getRandomInt(1, 254)

        Dim iSnmpDataValArry As New List(Of SNMP_Data_Value)
        Dim iSnmpSetValue As New List(Of SNMP_Data_Value)
        Dim iSnmpSetSTatus As New List(Of SNMP_Data_Value)

        Dim iSNMPData As SNMP_Data_Value
        Dim iSNMPData_SR As SNMP_Data_Value
        Dim iSNMPData_SC As SNMP_Data_Value
        Dim locCopyStatus As SNMP_Data

        Try

            ' Columns 3 and 4 of the row are set to 4 and 3. All three values go out together in
            ' one set request.
            iSNMPData = New SNMP_Data_Value("1.3.6.1.4.1.9.9.96.1.1.1.1.3." & copyRowIndex.ToString, SNMP_DataType.SNMP_Integer, 4)
            iSnmpDataValArry.Add(iSNMPData)

            iSNMPData_SR = New SNMP_Data_Value("1.3.6.1.4.1.9.9.96.1.1.1.1.4." & copyRowIndex.ToString, SNMP_DataType.SNMP_Integer, 3)
            iSnmpDataValArry.Add(iSNMPData_SR)

            ' Row status 4 (createAndGo) creates the row and starts the copy in the same request
            ' as source and destination. The result of the set is not checked.
            iSNMPData_SC = New SNMP_Data_Value("1.3.6.1.4.1.9.9.96.1.1.1.1.14." & copyRowIndex.ToString, SNMP_DataType.SNMP_Integer, 4)
            iSnmpDataValArry.Add(iSNMPData_SC)
            NetworkAgentService.NetworkAgent_SNMPSet(NetworkAgentID, device, iSnmpDataValArry, Cred, Cred.Timeout)

            ' Fixed 3-second wait before polling. A copy that has not finished by then reads as a
            ' state other than 3, so the method returns False even if the copy succeeds later.
            Threading.Thread.Sleep(3000)

            ' Reads column 10 of the same row index with the credential's own timeout.
            locCopyStatus = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, device, "1.3.6.1.4.1.9.9.96.1.1.1.1.10." & copyRowIndex.ToString, Cred, Cred.Timeout)

            ' True only when the get succeeds and ccCopyState is 3 (successful). The value is
            ' written to the console.
            If locCopyStatus.Status = True AndAlso locCopyStatus.Value.ToString = "3" Then
                Console.WriteLine("Return Val " & locCopyStatus.Value.ToString)
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
        Finally
            ' An exception falls into the empty Catch, and the function then ends without a
            ' Return, so the caller gets the Boolean default False.
            iSnmpDataValArry = Nothing
            iSnmpSetValue = Nothing
            iSnmpSetSTatus = Nothing
            iSNMPData = Nothing
            iSNMPData_SR = Nothing
            iSNMPData_SC = Nothing
            locCopyStatus = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Walks column 14 of 1.3.6.1.4.1.9.9.46.1.6.1.1 and yields one SNMP_InterfaceTrunkState per
    ''' returned row. There is no deduplication, and an interface appears only if the device
    ''' returned a row for it.
    ''' </summary>
    Public Function NetworkAgent_getCiscoVlanTrunkStatusByIfIndex(ByVal NetworkAgentID As String, ByVal ip As String, ByVal Cred As PelbeVel.DeviceCredential, ByVal Timeout As Integer) As List(Of SNMP_InterfaceTrunkState)
        Dim locAllList As New List(Of SNMP_Walk_Data)
        Dim locTrunks As New List(Of SNMP_InterfaceTrunkState)
        Try
            locAllList = NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentID, ip, "1.3.6.1.4.1.9.9.46.1.6.1.1.14", Cred, Timeout, PelbeVel.SNMPWalkMethod.WalkNext)

            If Not IsNothing(locAllList) Then
                For Each iRow In locAllList
                    Dim locTrunk As New SNMP_InterfaceTrunkState
                    ' Leading dots are stripped from the walk row itself, so the caller-visible
                    ' OID strings in locAllList are changed too.
                    If iRow.OID.StartsWith(".") Then
                        iRow.OID = Right(iRow.OID, iRow.OID.Length - 1)
                    End If
                    Dim locOiD() As String = Split(iRow.OID, ".")

                    ' The last arc is the ifIndex. A non-numeric arc throws and ends the loop,
                    ' returning the trunks collected so far.
                    Dim iIfIndexID As Long = locOiD(locOiD.Length - 1)
                    locTrunk.IfIndex = iIfIndexID

                    ' 1 maps to Trunking and 2 to NotTrunking. Any other value, including
                    ' unexpected ones, maps to Off.
                    Select Case iRow.Value
                        Case 1
                            locTrunk.TrunkState = Interface_TrunkState.Trunking
                        Case 2
                            locTrunk.TrunkState = Interface_TrunkState.NotTrunking
                        Case Else
                            locTrunk.TrunkState = Interface_TrunkState.Off
                    End Select
                    locTrunks.Add(locTrunk)
                Next
            End If

            Return locTrunks

        Catch ex As Exception
            ' On error, the partial list built before the failure is returned instead of Nothing.
            Return locTrunks
        Finally
            locAllList = Nothing
            locTrunks = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks column 2 of 1.3.6.1.4.1.9.9.68.1.2.2.1 and pairs each row's last OID arc (the ifIndex)
    ''' with its value as the VLAN ID.
    ''' </summary>
    Public Function NetworkAgent_getCiscoVlanAccessByIfIndex(ByVal NetworkAgentID As String, ByVal ip As String, ByVal Cred As PelbeVel.DeviceCredential, ByVal Timeout As Integer) As List(Of SNMP_InterfaceAccess)
        Dim locAllList As New List(Of SNMP_Walk_Data)
        Dim locAccess As New List(Of SNMP_InterfaceAccess)
        Try
            locAllList = NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentID, ip, "1.3.6.1.4.1.9.9.68.1.2.2.1.2", Cred, Timeout, PelbeVel.SNMPWalkMethod.WalkNext)

            If Not IsNothing(locAllList) Then
                For Each iRow In locAllList
                    Dim locAc As New SNMP_InterfaceAccess
                    If iRow.OID.StartsWith(".") Then
                        iRow.OID = Right(iRow.OID, iRow.OID.Length - 1)
                    End If
                    Dim locOiD() As String = Split(iRow.OID, ".")

                    Dim iIfIndexID As Long = locOiD(locOiD.Length - 1)
                    locAc.IfIndex = iIfIndexID
                    ' The value is assigned without a check, so a non-numeric value raises an
                    ' exception that ends the loop.
                    locAc.VlaNId = iRow.Value

                    locAccess.Add(locAc)
                Next
            End If

            Return locAccess

        Catch ex As Exception
            ' As in the trunk reader, an error returns the rows gathered up to that point.
            Return locAccess
        Finally
            locAllList = Nothing
            locAccess = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetches four VLAN bitmap columns for a single interface in one multi-OID get and stores
    ''' their raw bytes.
    ''' </summary>
    Public Function NetworkAgent_getSNMP_CiscoTrunkVLANS(ByVal NetworkAgentID As String, ByVal Ipaddress As String, ByVal Cred As DeviceCredential, ByVal IfInterface As Integer, ByVal timeout As Integer) As PelbeVel.SNMP_TrunkVLANS
        Dim locReturn As New PelbeVel.SNMP_TrunkVLANS
        Try

            Dim locSNMPDataVal As PelbeVel.SNMP_Data_Value
            Dim locSNMPDatavals As New List(Of PelbeVel.SNMP_Data_Value)

            ' Each request entry carries SNMP_NotSet and no value, because only the OID matters
            ' for a get. The interface number is appended as the row index.
            locSNMPDataVal = New PelbeVel.SNMP_Data_Value("1.3.6.1.4.1.9.9.46.1.6.1.1.4." & IfInterface, SNMP_DataType.SNMP_NotSet, Nothing)
            locSNMPDatavals.Add(locSNMPDataVal)
            locSNMPDataVal = New PelbeVel.SNMP_Data_Value("1.3.6.1.4.1.9.9.46.1.6.1.1.17." & IfInterface, SNMP_DataType.SNMP_NotSet, Nothing)
            locSNMPDatavals.Add(locSNMPDataVal)
            locSNMPDataVal = New PelbeVel.SNMP_Data_Value("1.3.6.1.4.1.9.9.46.1.6.1.1.18." & IfInterface, SNMP_DataType.SNMP_NotSet, Nothing)
            locSNMPDatavals.Add(locSNMPDataVal)
            locSNMPDataVal = New PelbeVel.SNMP_Data_Value("1.3.6.1.4.1.9.9.46.1.6.1.1.19." & IfInterface, SNMP_DataType.SNMP_NotSet, Nothing)
            locSNMPDatavals.Add(locSNMPDataVal)

            Dim locSNMPData As List(Of PelbeVel.SNMP_Walk_Data)
            ' The result is read by position, so the order in which the four OIDs are added
            ' decides which field receives which column.
            locSNMPData = NetworkAgentService.NetworkAgent_SNMPgetArray(NetworkAgentID, Ipaddress, locSNMPDatavals, Cred, timeout)

            If Not IsNothing(locSNMPData) Then
                ' Index 0 to 3 map to columns 4, 17, 18 and 19. A response with fewer than four
                ' rows throws, and the function then returns Nothing. A Nothing response returns
                ' the object with no bitmaps set.
                locReturn.VLANS = locSNMPData(0).Raw
                locReturn.VLANS2K = locSNMPData(1).Raw
                locReturn.VLANS3K = locSNMPData(2).Raw
                locReturn.VLANS4K = locSNMPData(3).Raw
            End If
            Return locReturn
        Catch ex As Exception
        Finally
            ' This runs after Return has taken its value, so the caller still receives the
            ' populated object.
            locReturn = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads the LLDP remote table with a single walk and rebuilds one SNMP_lldpRemTable per
    ''' neighbour.
    ''' </summary>
    Public Function NetworkAgent_getLLDPRemote(ByVal NetworkAgentID As String, ByVal ip As String, ByVal Cred As DeviceCredential, ByVal Timeout As Integer) As List(Of SNMP_lldpRemTable)
        Dim locList As New List(Of SNMP_Walk_Data)
        'LLDP_REM_CHASSIS_ID_SUBTYPE "1.0.8802.1.1.2.1.4.1.1.4"
        'LLDP_REM_CHASSIS_ID  		"1.0.8802.1.1.2.1.4.1.1.5"
        'LLDP_REM_Port_Id_Subtype  		"1.0.8802.1.1.2.1.4.1.1.6"
        'LLDP_REM_Port_Id  		"1.0.8802.1.1.2.1.4.1.1.7"
        'LLDP_REM_PORT_DESC "1.0.8802.1.1.2.1.4.1.1.8"
        'LLDP_REM_SYSNAME "1.0.8802.1.1.2.1.4.1.1.9"
        'LLDP_REM_SYSDESC "1.0.8802.1.1.2.1.4.1.1.10"
        'LLDP_REM_SYS_CAP_SUPPORTED "1.0.8802.1.1.2.1.4.1.1.11"
        'LLDP_REM_SYS_CAP_ENABLED "1.0.8802.1.1.2.1.4.1.1.12"

        Dim locList_lldp As New List(Of SNMP_lldpRemTable)
        Try

            ' One walk covers every column of the entry. With WalkNext the rows arrive column by
            ' column, so all column-4 rows precede the column-5 to column-12 rows that look them
            ' up.
            locList = NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentID, ip, "1.0.8802.1.1.2.1.4.1", Cred, Timeout, SNMPWalkMethod.WalkNext)
            If Not IsNothing(locList) Then
                For Each iRow In locList
                    If iRow.OID.StartsWith(".") Then
                        iRow.OID = Right(iRow.OID, iRow.OID.Length - 1)
                    End If

                    ' Column rows end in timeMark.localPortNum.remIndex, and only the last two
                    ' arcs are used. Example: "1.0.8802.1.1.2.1.4.1.1.5.0.12.3" gives local port
                    ' 12 and remote index 3.
                    Dim locIndexInOID As String() = Split(iRow.OID, ".")

                    ' The first matching prefix wins. The trailing dot makes each prefix match
                    ' exactly one column number.
                    Select Case True
                        ' Only the chassis ID subtype column creates entries. Rows of any other
                        ' column whose port and index pair has no entry yet are dropped.
                        Case iRow.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.4.")
                            Dim locEntity As New SNMP_lldpRemTable
                            locEntity.lldpRemChassisIdSubtype = iRow.Value
                            locEntity.lldpRemLocalPortNum = locIndexInOID(locIndexInOID.Length - 2)
                            locEntity.lldpRemIndex = locIndexInOID(locIndexInOID.Length - 1)
                            locList_lldp.Add(locEntity)
                        Case iRow.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.5.")
                            ' The arcs are converted to Long implicitly. A non-numeric arc throws,
                            ' and the whole method returns Nothing.
                            Dim iRemoteID As Long = locIndexInOID(locIndexInOID.Length - 1)
                            Dim iLocalPortNUM As Long = locIndexInOID(locIndexInOID.Length - 2)
                            Dim locEntity As SNMP_lldpRemTable = locList_lldp.Find(Function(p) p.lldpRemLocalPortNum = iLocalPortNUM And p.lldpRemIndex = iRemoteID)

                            If Not IsNothing(locEntity) Then
                                If Not String.IsNullOrEmpty(iRow.Value) Then
                                    ' The chassis ID format depends on the subtype stored from
                                    ' column 4. A MAC address is formatted from the raw bytes, and
                                    ' the interface name, local and network address subtypes use
                                    ' the value text.
                                    Select Case locEntity.lldpRemChassisIdSubtype
                                        Case LldpChassisIdSubtype.macAddress
                                            locEntity.lldpRemChassisId = mdSyslogFunctions.ByteToMacAddress(iRow.Raw)
                                        Case LldpChassisIdSubtype.interfaceName
                                            locEntity.lldpRemChassisId = iRow.Value.ToString
                                        Case LldpChassisIdSubtype.local
                                            locEntity.lldpRemChassisId = iRow.Value.ToString
                                        Case LldpChassisIdSubtype.networkAddress
                                            locEntity.lldpRemChassisId = iRow.Value.ToString
                                        Case Else
                                            ' Any other subtype treats the value as Base64 and
                                            ' decodes it to UTF-8 text. A value that is not valid
                                            ' Base64 throws and discards the whole result.
                                            Dim locEncoding As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()
                                            locEntity.lldpRemChassisId = locEncoding.GetString(Convert.FromBase64String(iRow.Value))
                                    End Select
                                Else
                                    locEntity.lldpRemChassisId = ""
                                End If
                            End If

                        Case iRow.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.6.")
                            Dim iRemoteID As Long = locIndexInOID(locIndexInOID.Length - 1)
                            Dim iLocalPortNUM As Long = locIndexInOID(locIndexInOID.Length - 2)
                            Dim locEntity As SNMP_lldpRemTable = locList_lldp.Find(Function(p) p.lldpRemLocalPortNum = iLocalPortNUM And p.lldpRemIndex = iRemoteID)
                            If Not IsNothing(locEntity) Then
                                locEntity.lldpRemPortIdSubtype = iRow.Value
                            End If
                        Case iRow.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.7.")
                            Dim iRemoteID As Long = locIndexInOID(locIndexInOID.Length - 1)
                            Dim iLocalPortNUM As Long = locIndexInOID(locIndexInOID.Length - 2)
                            Dim locEntity As SNMP_lldpRemTable = locList_lldp.Find(Function(p) p.lldpRemLocalPortNum = iLocalPortNUM And p.lldpRemIndex = iRemoteID)
                            If Not IsNothing(locEntity) Then
                                ' Port IDs with the MAC subtype are formatted from raw bytes.
                                ' Every other subtype keeps the value text, and an empty value
                                ' becomes "".
                                Select Case locEntity.lldpRemPortIdSubtype
                                    Case LldpPortIdSubtype.macAddress
                                        If Not String.IsNullOrEmpty(iRow.Value) Then
                                            locEntity.lldpRemPortId = mdSyslogFunctions.ByteToMacAddress(iRow.Raw)
                                        Else
                                            locEntity.lldpRemPortId = ""
                                        End If
                                    Case Else
                                        If Not String.IsNullOrEmpty(iRow.Value) Then
                                            locEntity.lldpRemPortId = iRow.Value
                                        Else
                                            locEntity.lldpRemPortId = ""
                                        End If
                                End Select

                            End If
                        ' Port description, system name and system description are trimmed before
                        ' being stored, and empty values become "".
                        Case iRow.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.8.")
                            Dim iRemoteID As Long = locIndexInOID(locIndexInOID.Length - 1)
                            Dim iLocalPortNUM As Long = locIndexInOID(locIndexInOID.Length - 2)
                            Dim locEntity As SNMP_lldpRemTable = locList_lldp.Find(Function(p) p.lldpRemLocalPortNum = iLocalPortNUM And p.lldpRemIndex = iRemoteID)
                            If Not IsNothing(locEntity) Then
                                If Not String.IsNullOrEmpty(iRow.Value) Then
                                    locEntity.lldpRemPortDesc = Trim(iRow.Value)
                                Else
                                    locEntity.lldpRemPortDesc = ""
                                End If
                            End If
                        Case iRow.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.9.")
                            Dim iRemoteID As Long = locIndexInOID(locIndexInOID.Length - 1)
                            Dim iLocalPortNUM As Long = locIndexInOID(locIndexInOID.Length - 2)
                            Dim locEntity As SNMP_lldpRemTable = locList_lldp.Find(Function(p) p.lldpRemLocalPortNum = iLocalPortNUM And p.lldpRemIndex = iRemoteID)
                            If Not IsNothing(locEntity) Then
                                If Not String.IsNullOrEmpty(iRow.Value) Then
                                    locEntity.lldpRemSysName = Trim(iRow.Value)
                                Else
                                    locEntity.lldpRemSysName = ""
                                End If
                            End If
                        Case iRow.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.10.")
                            Dim iRemoteID As Long = locIndexInOID(locIndexInOID.Length - 1)
                            Dim iLocalPortNUM As Long = locIndexInOID(locIndexInOID.Length - 2)
                            Dim locEntity As SNMP_lldpRemTable = locList_lldp.Find(Function(p) p.lldpRemLocalPortNum = iLocalPortNUM And p.lldpRemIndex = iRemoteID)
                            If Not IsNothing(locEntity) Then
                                If Not String.IsNullOrEmpty(iRow.Value) Then
                                    locEntity.lldpRemSysdesc = Trim(iRow.Value)
                                Else
                                    locEntity.lldpRemSysdesc = ""
                                End If
                            End If
                        ' Columns 11 and 12 are matched so that they do not fall through, but no
                        ' field is written for them.
                        Case iRow.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.11.")
                            Dim iRemoteID As Long = locIndexInOID(locIndexInOID.Length - 1)
                            Dim iLocalPortNUM As Long = locIndexInOID(locIndexInOID.Length - 2)
                            Dim locEntity As SNMP_lldpRemTable = locList_lldp.Find(Function(p) p.lldpRemLocalPortNum = iLocalPortNUM And p.lldpRemIndex = iRemoteID)
                            If Not IsNothing(locEntity) Then
                                If Not String.IsNullOrEmpty(iRow.Value) Then
                                Else
                                End If
                            End If
                        Case iRow.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.12.")
                            Dim iRemoteID As Long = locIndexInOID(locIndexInOID.Length - 1)
                            Dim iLocalPortNUM As Long = locIndexInOID(locIndexInOID.Length - 2)
                            Dim locEntity As SNMP_lldpRemTable = locList_lldp.Find(Function(p) p.lldpRemLocalPortNum = iLocalPortNUM And p.lldpRemIndex = iRemoteID)
                            If Not IsNothing(locEntity) Then
                                If Not String.IsNullOrEmpty(iRow.Value) Then
                                End If
                            End If
                    End Select
                Next
                ' Entries keep default values for columns the device did not return.
                Return locList_lldp
            Else
                Return Nothing
            End If

        Catch ex As Exception
            ' Any conversion or decoding error discards every entry built so far.
            Return Nothing
        Finally
            locList = Nothing
            locList_lldp = Nothing
        End Try
    End Function

#End Region

End Class
