' Serves the SNMP side of the ISyslogServerManager contract: monitor updates, one-off reads, walks
' and get-next, Cisco VLAN reads and writes, LLDP neighbour discovery, and reads of the latest
' stored samples. Database work goes through ServerDBlog. Live device work goes either to a new
' SNMP_Info created for each call or to the per-device objects in mHostObject, which are looked up
' by the device's address string. Addresses are turned into numeric form with INET_ATON before
' database calls, and back into strings with INET_NTOA before mHostObject lookups. Each method
' catches every exception and returns Nothing, False or a failed status object instead of
' throwing, so callers must check for those.
Imports NSSnmpInfo
Imports PelbeVel
Imports System.Runtime.Remoting
Imports System.ServiceModel
Imports System.Security.Cryptography
Imports FGAlerter
Imports System.Runtime.Remoting.Messaging

Partial Friend Class CustomerManager
    Inherits MarshalByRefObject
    Implements ISyslogServerManager

    ''' <summary>
    ''' Looks the monitor up first and only writes when the lookup succeeds. The result always
    ''' echoes the requested OID so the caller can match the reply to its request. Device arrives as
    ''' an address string and is stored in its INET_ATON numeric form.
    ''' </summary>
    Public Function SNMPUpdateMonitor(ByVal monitorID As Integer, ByVal Device As String, ByVal OID As String, ByVal Description As String, ByVal Interval As Integer, ByVal Active As Boolean, _
                                                       ByVal Legend As String, ByVal DataType As Long) As PelbeVel.SNMP_Data Implements ISyslogServerManager.SNMPUpdateMonitor
        Dim SnmpData As New PelbeVel.SNMP_Data


        Dim _existMonitorID As New PelbeVel.SNMP_Data
        Try
            ' The lookup's Status and StatusText decide the branch below, so these two fields are
            ' the contract with SNMP_ExistMonitorID.
            _existMonitorID = ServerDBlog.SNMP_ExistMonitorID(monitorID)
            ' Not binds tighter than And here. A failed lookup whose text is exactly "Monitor Not
            ' Found" ends the call with a failed result.
            If Not _existMonitorID.Status = True And _existMonitorID.StatusText = "Monitor Not Found" Then
                SnmpData.Status = False
                SnmpData.StatusText = "Update Monitor Failed, Monitor already exist."
                SnmpData.OID = OID
                Return SnmpData
            End If
            ' A failed lookup with any other text skips the write and returns Nothing rather than
            ' a status object.
            If _existMonitorID.Status Then
                If ServerDBlog.SNMP_UpdateMonitor(monitorID, INET_ATON(Device), OID, Description, Interval, Active, Legend, DataType) Then
                    SnmpData.Status = True
                    SnmpData.StatusText = "Monitor Updated successfully"
                    SnmpData.OID = OID

                    Return SnmpData
                Else
                    SnmpData.Status = False
                    SnmpData.StatusText = "Update Monitor Failed"
                    SnmpData.OID = OID

                    Return SnmpData
                End If
            Else
                Return Nothing
            End If

        Catch ex As Exception
            ' Exceptions from the lookup or the update end up here, and the message is appended to
            ' the status text.
            SnmpData.Status = False
            SnmpData.StatusText = "Update Monitor Failed with exception " + ex.Message
            SnmpData.OID = OID

            Return SnmpData
        End Try


    End Function


    ''' <summary>
    ''' Follows the same lookup-then-update flow as the overload above. The difference is that the
    ''' whole configuration goes to the database as it is, with no address conversion in this
    ''' method.
    ''' </summary>
    Public Function SNMPUpdateMonitor(ByVal SNMPMonitor As SNMPMonitorConfiguration) As PelbeVel.SNMP_Data Implements ISyslogServerManager.SNMPUpdateMonitor
        Dim SnmpData As New PelbeVel.SNMP_Data
        Dim _existMonitorID As New PelbeVel.SNMP_Data
        Try
            _existMonitorID = ServerDBlog.SNMP_ExistMonitorID(SNMPMonitor.MonitorID)
            If Not _existMonitorID.Status = True And _existMonitorID.StatusText = "Monitor Not Found" Then
                SnmpData.Status = False
                SnmpData.StatusText = "Update Monitor Failed, Monitor already exist."
                SnmpData.OID = SNMPMonitor.OID
                Return SnmpData
            End If
            If _existMonitorID.Status Then
                If ServerDBlog.SNMP_UpdateMonitor(SNMPMonitor) Then
                    SnmpData.Status = True
                    SnmpData.StatusText = "Monitor Updated successfully"
                    SnmpData.OID = SNMPMonitor.OID

                    Return SnmpData
                Else
                    SnmpData.Status = False
                    SnmpData.StatusText = "Update Monitor Failed"
                    SnmpData.OID = SNMPMonitor.OID
                    Return SnmpData
                End If
            Else
                Return Nothing
            End If

        Catch ex As Exception
            SnmpData.Status = False
            SnmpData.StatusText = "Update Monitor Failed with exception " + ex.Message
            SnmpData.OID = SNMPMonitor.OID

            Return SnmpData
        End Try


    End Function

    Public Function AgentSNMPUpdateMonitor(ByVal SNMPMonitor As SNMPMonitorConfiguration) As Boolean Implements ISyslogServerManager.AgentSNMPUpdateMonitor

        Try

            ' SNMPMonitor.Device is converted back to an address string to find the host object,
            ' and the value that object returns is coerced to Boolean with CBool. A failed lookup
            ' or any other exception gives False.
            Return CBool(mHostObject(INET_NTOA(SNMPMonitor.Device)).UpdateSNMPMonitor(SNMPMonitor))


        Catch ex As Exception
            Return False
        End Try


    End Function

    ''' <summary>
    ''' True only means no exception was raised. Nothing returned by SaveMonitorDataFromAgent is
    ''' inspected.
    ''' </summary>
    Public Function AgentSNMPSendMonitorData(ByVal SNMPMonitor As SNMPMonitorConfiguration) As Boolean Implements ISyslogServerManager.AgentSNMPSendMonitorData

        Try

            mHostObject(INET_NTOA(SNMPMonitor.Device)).SaveMonitorDataFromAgent(SNMPMonitor)
            Return True
        Catch ex As Exception
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Does a single read against the device through a fresh SNMP_Info, without touching any stored
    ''' monitor. Any exception gives Nothing.
    ''' </summary>
    Public Function SNMPMonitorTest(ByVal Device As String, ByVal Readcommunity As String, ByVal WriteCommunity As String, ByVal OID As String, ByVal Version As Integer) As PelbeVel.SNMP_Data Implements ISyslogServerManager.SNMPMonitorTest
        Try
            Dim _SNMPInfo As New SNMP_Info
            Dim outdata As New PelbeVel.SNMP_Data
            outdata = _SNMPInfo.getSNMP_Data(Device, Readcommunity, WriteCommunity, OID, Version)
            ' The read value is logged before it is returned. If the result is Nothing, this
            ' throws and the caller gets Nothing instead of the data.
            ServerDBlog.SendErrorMessage("SNMPMonitorTest", "Value " & Convert.ToString(outdata.Value))
            Return outdata
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This and the getLatest readers below are thin pass-throughs to ServerDBlog. Every failure,
    ''' including a database error, is reported as Nothing, so Nothing cannot be told apart from "no
    ''' sample".
    ''' </summary>
    Public Function getLatestProcessMonitorData(ByVal MonitorID As Integer) As PelbeVel.WMI_ProcessData Implements ISyslogServerManager.getLatestProcessMonitorData
        Try
            Return ServerDBlog.getLatestProcessMonitorData(MonitorID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function getLatestMonitorData(ByVal MonitorID As Integer) As PelbeVel.MonitorData Implements ISyslogServerManager.getLatestMonitorData
        Try
            Return ServerDBlog.getLatestMonitorData(MonitorID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function getLatestStorageData(ByVal MonitorID As Integer) As PelbeVel.StorageData Implements ISyslogServerManager.getLatestStorageData
        Try
            Return ServerDBlog.getLatestStorageData(MonitorID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' CPU, memory and interface traffic samples are keyed by the device string rather than by a
    ''' monitor ID.
    ''' </summary>
    Public Function getLatestCPUData(ByVal Device As String) As PelbeVel.CPUData Implements ISyslogServerManager.getLatestCPUData
        Try
            Return ServerDBlog.getLatestCPUData(Device)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function getLatestMemoryData(ByVal Device As String) As PelbeVel.MemoryData Implements ISyslogServerManager.getLatestMemoryData
        Try
            Return ServerDBlog.getLatestMemoryData(Device)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' InterfaceId is passed on unchanged as the second key, next to the device.
    ''' </summary>
    Public Function getLatestNetworkInterfaceTrafficData(ByVal Device As String, ByVal InterfaceId As Long) As PelbeVel.NetworkInterfaceData Implements ISyslogServerManager.getLatestNetworkInterfaceTrafficData
        Try

            Return ServerDBlog.getLatestNetworkInterfaceTraffic(Device, InterfaceId)

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks the device from a fresh SNMP_Info using only a community and a version. The collection
    ''' type it returns differs from the list returned by the other walk methods.
    ''' </summary>
    Public Function SNMPWalk(ByVal Device As String, ByVal ReadCommunity As String, ByVal SNMPVersion As Integer) As SNMPWalkCollection Implements ISyslogServerManager.SNMPWalk
        Try
            Dim _SNMPInfo As New SNMP_Info
            ServerDBlog.SendErrorMessage("SNMPWalk", "Stating SNMP Walk on " & Device & " with Community " & ReadCommunity & " SNMP Version " & SNMPVersion)
            Return _SNMPInfo.Walk(Device, ReadCommunity, SNMPVersion)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walk2 takes the OID before the version. The timeout comes from the Timeout parameter, while
    ''' the port comes from the credential. SNMPGetNext below takes its timeout from the credential
    ''' instead.
    ''' </summary>
    Public Function SNMPWalkWithDeviceCredentials(ByVal IPAddress As String, ByVal OID As String, ByVal SNMPCredentials As DeviceCredential, ByVal Timeout As Integer, ByVal Method As SNMPWalkMethod) As List(Of SNMP_Walk_Data) Implements ISyslogServerManager.SNMPWalkWithDeviceCredentials
        Try
            Dim _SNMPInfo As New SNMP_Info
            ServerDBlog.SendErrorMessage("SNMPWalk", "Stating SNMP WalkWithDeviceCredentials on " & IPAddress & " with Community " & SNMPCredentials.CommunityRead & " SNMP Version " & SNMPCredentials.ProtocolVersion & " Port " & SNMPCredentials.Port)
            Return _SNMPInfo.Walk2(IPAddress, SNMPCredentials.CommunityRead, OID, SNMPCredentials.ProtocolVersion, Timeout, SNMPCredentials.Port)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Walks only the subtree under OID. WalkSubTree2 takes the version before the OID, which is
    ''' the reverse of Walk2.
    ''' </summary>
    Public Function SNMPWalkSubtree2(ByVal Device As String, ByVal ReadCommunity As String, ByVal SNMPVersion As Integer, ByVal OID As String) As List(Of SNMP_Walk_Data) Implements ISyslogServerManager.SNMPWalkSubtree2
        Dim _SNMPInfo As New SNMP_Info
        Try
            ServerDBlog.SendErrorMessage("SNMPWalk", "Stating SNMP WalkSubtree2 on " & Device & " with Community " & ReadCommunity & " SNMP Version " & SNMPVersion)
            ' 5000 sits in the place where the credential variant passes Timeout, and 161 is the
            ' standard SNMP agent port, so this overload cannot reach agents on other ports.
            Return _SNMPInfo.WalkSubTree2(Device, ReadCommunity, SNMPVersion, OID, 5000, 161)

        Catch ex As Exception
            Return Nothing
        Finally
            ' The Finally runs after the Return expression has been evaluated, so clearing the
            ' local does not affect the list already handed back.
            _SNMPInfo = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Uses the same WalkSubTree2 call as above, but the community, version and port come from the
    ''' credential and the timeout comes from the caller.
    ''' </summary>
    Public Function SNMPWalkSubtree2WithDeviceCredentials(ByVal IPAddress As String, ByVal SNMPCredentials As DeviceCredential, ByVal Timeout As Integer, ByVal OID As String) As List(Of SNMP_Walk_Data) Implements ISyslogServerManager.SNMPWalkSubtree2WithDeviceCredentials
        Dim _SNMPInfo As New SNMP_Info
        Try
            ServerDBlog.SendErrorMessage("SNMPWalkSubTree2WithDeviceCredentials", "Stating SNMP WalkSubTree2WithDeviceCredentials on " & IPAddress & " with Community " & SNMPCredentials.CommunityRead & " SNMP Version " & SNMPCredentials.ProtocolVersion & " " & SNMPCredentials.Port)
            Return _SNMPInfo.WalkSubTree2(IPAddress, SNMPCredentials.CommunityRead, SNMPCredentials.ProtocolVersion, OID, Timeout, SNMPCredentials.Port)

        Catch ex As Exception
            Return Nothing
        Finally
            _SNMPInfo = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the single entry that follows OID. Community, version, timeout and port all come
    ''' from the credential.
    ''' </summary>
    Public Function SNMPGetNext(ByVal IPAddress As String, ByVal OID As String, ByVal SNMPCredentials As DeviceCredential) As PelbeVel.SNMP_Walk_Data Implements ISyslogServerManager.SNMPGetNext
        Dim _SNMPInfo As New SNMP_Info
        Try
            ServerDBlog.SendErrorMessage("SNMPGetNext", "Stating SNMP SNMPGetNext on " & IPAddress & " with Community " & SNMPCredentials.CommunityRead & " SNMP Version " & SNMPCredentials.ProtocolVersion & " " & SNMPCredentials.Port)
            Return _SNMPInfo.SNMPGetNext(IPAddress, SNMPCredentials.CommunityRead, SNMPCredentials.ProtocolVersion, OID, SNMPCredentials.Timeout, SNMPCredentials.Port)
        Catch ex As Exception
            Return Nothing
        Finally
            _SNMPInfo = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reconciles the stored interfaces of a device with what the device reports now. Stored
    ''' interfaces that are gone, or that changed type, are removed. Live ones already stored are
    ''' updated and new ones are added. The stored list is then re-read and returned. A match needs
    ''' both the node index and the interface type to agree.
    ''' </summary>
    Public Function SNMPReDiscoverAllInterfaces(ByVal Device As String) As DataSetData Implements ISyslogServerManager.SNMPReDiscoverAllInterfaces
        Try
            ServerDBlog.SendErrorMessage("SNMPReDiscoveryAllInterfaces", "Device = " & Device)
            Dim InterfaceList As New ArrayList
            ' If getSNMPAllinterfaces returns Nothing, ArrayList.AddRange throws
            ' ArgumentNullException and the outer handler returns Nothing before any database
            ' change.
            InterfaceList.AddRange(mHostObject.Item(Device).getSNMPAllinterfaces)
            If Not IsNothing(InterfaceList) Then
                ServerDBlog.SendErrorMessage("SNMPReDiscoveryAllInterfaces", "Device = " & Device & " - found " & InterfaceList.Count & " Interfaces ")
            Else
                ServerDBlog.SendErrorMessage("SNMPReDiscoveryAllInterfaces", "Device = " & Device & " No Interfaces found")

            End If
            ' Any failure while gathering Fibre Channel interfaces is only logged, and
            ' reconciliation carries on with the standard interface list.
            Try
                Dim FibreInterfaceList As ArrayList = Nothing
                'Check if Fibre Channel Interfaces
                If Not IsNothing(mHostObject.Item(Device).SNMPObjectID) Then
                    Dim ObjNumber As String = CStr(mHostObject.Item(Device).SNMPObjectID)
                    ' Only the first 16 characters of the object ID are compared. For example,
                    ' "1.3.6.1.4.1.1588.2.1" is cut to "1.3.6.1.4.1.1588" and matches, which adds
                    ' the Fibre Channel interfaces to the list.
                    ObjNumber = Left(ObjNumber, 16)
                    If ObjNumber.Equals("1.3.6.1.4.1.1588") Then
                        FibreInterfaceList = CType(mHostObject.Item(Device).getSNMPAllFibreInterfaces, ArrayList)
                    End If

                End If
                If Not IsNothing(FibreInterfaceList) Then

                    For Each FibreInterface As SNMP_IfIndexOperationalStatus In FibreInterfaceList
                        InterfaceList.Add(FibreInterface)
                    Next
                End If
            Catch ex As Exception
                ServerDBlog.SendErrorMessage("SNMPReDiscoveryAllInterfaces", "Device = " & Device & " - Error when checking for Fibre Channel Interfaces " & ex.Message)
            End Try
            'Check in the database for the number of interfaces 
            Dim RetData As DataSetData
            RetData = New DataSetData
            ' This snapshot, taken before any removal or addition, is used by both passes below.
            RetData = ServerDBlog.SNMPgetAllInterfacesByDevice(INET_ATON(Device))

            If Not IsNothing(RetData) Then
                If RetData.Data.Tables(0).Rows.Count > 0 Then

                    For Each _row As DataRow In RetData.Data.Tables(0).Rows
                        ' Column 0 holds the node index and column 14 holds the interface type. A
                        ' DBNull type is treated as 0.
                        Dim DBNodeIndex As Integer = CInt(_row(0))

                        Dim DBInterfaceType As Integer
                        If IsDBNull(_row(14)) Then
                            DBInterfaceType = 0
                        Else
                            DBInterfaceType = CInt(_row(14))
                        End If

                        Dim InterfaceFound As Boolean = False

                        'go through the new list of interface and check if the interface is avaiable
                        ' alos chech the interface type
                        For Each _interface As SNMP_IfIndexOperationalStatus In InterfaceList
                            ' An index match with a different type leaves InterfaceFound False and
                            ' keeps searching. Only a match on both index and type stops the loop.
                            If _interface.NodeIndex = DBNodeIndex Then
                                'Found the Index hat mathes
                                'Now check if the type is the Same
                                If _interface.InterfaceType = DBInterfaceType Then
                                    InterfaceFound = True
                                    Exit For
                                Else
                                    InterfaceFound = False
                                End If

                            End If

                        Next
                        ' If Not Found than the interface is Removed from the Device
                        If Not InterfaceFound Then
                            ' For example, a stored row with index 5 and type 6 against a live
                            ' entry with index 5 and type 1 is removed here. The second pass then
                            ' finds no snapshot row for index 5 with type 1 and adds the live
                            ' entry as new.
                            If ServerDBlog.SNMP_RemoveInterface(INET_ATON(Device), DBNodeIndex, DBInterfaceType) Then
                                ServerDBlog.SendErrorMessage("SNMPReDiscoveryAllInterfaces", "Device = " & Device & " Interface " & DBNodeIndex & " Removed Succesfully")
                            Else
                                ServerDBlog.SendErrorMessage("SNMPReDiscoveryAllInterfaces", "Device = " & Device & " Interface " & DBNodeIndex & " Could not be removed")
                            End If
                        End If


                    Next
                End If


            End If
            ' Nor Check for 
            ' Interfaces in the Interface list that are not in the RetData
            If InterfaceList.Count > 0 Then
                For _int As Integer = 0 To InterfaceList.Count - 1
                    Dim interfaceid As SNMP_IfIndexOperationalStatus = CType(InterfaceList.Item(_int), SNMP_IfIndexOperationalStatus)
                    ' The search runs on the in-memory snapshot, using the column names nodeid and
                    ' InterfaceType. If the database returned Nothing, this line throws and the
                    ' outer handler returns Nothing.
                    Dim _interfaceRows() As DataRow = RetData.Data.Tables(0).Select("nodeid =" & interfaceid.NodeIndex & " and InterfaceType = " & CInt(interfaceid.InterfaceType))

                    If _interfaceRows.Length > 0 Then
                        'the interface is All ready in the DB

                        'Update the Interface 
                        If Not ServerDBlog.SNMP_UpdateInterface(INET_ATON(Device), CType(InterfaceList.Item(_int), SNMP_IfIndexOperationalStatus)) = True Then
                            ' Only a failed update is logged.
                            ServerDBlog.SendErrorMessage("SNMPReDiscoveryAllInterfaces", "Device = " & Device & " - Updating Interface" & interfaceid.NodeIndex)
                        End If

                    Else
                        'interface is not there
                        'so add the interface to the DB
                        If ServerDBlog.SNMP_AddInterface(INET_ATON(Device), CType(InterfaceList.Item(_int), SNMP_IfIndexOperationalStatus)) Then
                        End If

                    End If

                Next

                ' The list is re-read from the database so the caller sees the rows after the
                ' removals and additions above.
                Return ServerDBlog.SNMPgetAllInterfacesByDevice(INET_ATON(Device))

            Else
                ' When the device reports no interfaces, every stored row has already been treated
                ' as missing and sent for removal above, and the caller still gets Nothing.
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads from the device only when the agent is disabled and an SNMP credential ID is set.
    ''' Otherwise control falls off the end of the function, which returns Nothing, the same result
    ''' as an exception.
    ''' </summary>
    Public Function getCiscoVLANConfiguration(ByVal Device As String) As List(Of SNMP_Interface_VLAN_conf) Implements ISyslogServerManager.getCiscoVLANConfiguration
        Try

            Dim _devicesettings As DeviceSettings = CType(mHostObject.Item(Device).DeviceConfiguration, DeviceSettings)

            If Not _devicesettings.AgentEnabled Then
                If Not String.IsNullOrEmpty(_devicesettings.CredentialSNMP_ID) Then
                    ' Ok so there is A SNMPDevice ID Assosited with the device
                    Return CType(mHostObject.Item(Device).getSNMP_CiscoInterface_VLAN_Configuration, List(Of SNMP_Interface_VLAN_conf))

                End If
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Uses the same agent and credential gate as getCiscoVLANConfiguration, so a Nothing result
    ''' does not say which condition failed.
    ''' </summary>
    Public Function getCiscoActiveVLANS(ByVal Device As String) As List(Of SNMP_vtpVLAN) Implements ISyslogServerManager.getCiscoActiveVLANS
        Try

            Dim _devicesettings As DeviceSettings = CType(mHostObject.Item(Device).DeviceConfiguration, DeviceSettings)

            If Not _devicesettings.AgentEnabled Then
                If Not String.IsNullOrEmpty(_devicesettings.CredentialSNMP_ID) Then
                    ' Ok so there is A SNMPDevice ID Assosited with the device
                    Return CType(mHostObject.Item(Device).getSNMP_CiscoActiveVLANS, List(Of SNMP_vtpVLAN))

                End If
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Writes the access VLAN on the interface IfIndex through the device's host object, under the
    ''' same agent and credential gate. A gated-out device returns Nothing, not a failed SNMP_Data.
    ''' </summary>
    Public Function setCiscoAccessVLAN(ByVal Device As String, ByVal IfIndex As Integer, ByVal VLAN As Integer) As PelbeVel.SNMP_Data Implements ISyslogServerManager.setCiscoAccessVLAN

        Try

            Dim _devicesettings As DeviceSettings = CType(mHostObject.Item(Device).DeviceConfiguration, DeviceSettings)

            If Not _devicesettings.AgentEnabled Then
                If Not String.IsNullOrEmpty(_devicesettings.CredentialSNMP_ID) Then
                    ' Ok so there is A SNMPDevice ID Assosited with the device
                    Return CType(mHostObject.Item(Device).setCiscoAccessVlan(IfIndex, VLAN), PelbeVel.SNMP_Data)

                End If
            End If

        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    Public Function DiscoverAllLLDPRemoteInterfaceNeighbours(DeviceID As String) As List(Of SNMP_LLDP_Interface) Implements ISyslogServerManager.DiscoverAllLLDPRemoteInterfaceNeighbours

        Try
            ' The device ID is resolved to its settings first, because mHostObject is keyed by the
            ' IP address stored there rather than by the ID.
            Dim _DeviceSettings As DeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
            If Not IsNothing(_DeviceSettings) Then
                Return CType(mHostObject.Item(_DeviceSettings.IPAddress).getSNMPAllLLDPRemoteInterfaces(), List(Of SNMP_LLDP_Interface))
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Delegates the whole collection to Inventory_SNMP_LLDP. Unlike most methods in this class, an
    ''' exception is reported as a failed ActionResult rather than Nothing.
    ''' </summary>
    Public Function DiscoverLLDPRemoteNeighboursByDeviceID(DeviceID As String) As ActionResult Implements ISyslogServerManager.DiscoverLLDPRemoteNeighboursByDeviceID
        Try

            Return Inventory_SNMP_LLDP.Collect_InventorySNMPLLDPFromDeviceByDeviceID(DeviceID)
        Catch ex As Exception
            Dim _result As New ActionResult
            _result.Status = False
            ' The exception message is lower-cased before it is put into the status text.
            _result.StatusText = ex.Message.ToLower
            Return _result
        End Try

    End Function

    ''' <summary>
    ''' Reads the stored LLDP data for one interface from the database, without querying the device.
    ''' Any error gives Nothing.
    ''' </summary>
    Public Function getLLDP_InterfaceByDeviceIDAndIfIndex(DeviceID As String, IfIndex As Integer) As SNMP_LLDP_Interface Implements ISyslogServerManager.getLLDP_InterfaceByDeviceIDAndIfIndex
        Try
            Return ServerDBlog.Get_LLDP_Interface_ByDeviceIDAndIfindex(DeviceID, IfIndex)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns all stored LLDP interfaces for the device as a list, or Nothing on any error.
    ''' </summary>
    Public Function getLLDP_InterfacesByDeviceIDAsList(DeviceID As String) As List(Of SNMP_LLDP_Interface) Implements ISyslogServerManager.getLLDP_InterfacesByDeviceIDAsList
        Try
            Return ServerDBlog.Get_LLDP_Interfaces_ByDeviceIDAsList(DeviceID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
