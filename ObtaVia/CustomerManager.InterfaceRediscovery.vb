' Network-interface operations of the device manager, mostly forwarded to a per-device host object
' held in mHostObject or to the ServerDBlog database layer, with exceptions turned into Nothing or
' False. The central routine rediscovers one device's interfaces. It gathers live interfaces from
' SNMP, WMI or the agent service, Fibre Channel queries and virtual infrastructure host NICs into
' one list, removes stored interfaces no longer present, adds or updates the rest, and returns the
' stored list re-read from the database. The other methods forward single requests for MAC tables,
' interface selection, interface updates and descriptions. getSNMPInfo polls basic system values
' straight from an SNMP agent.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.FileIO

Imports System.Data
Imports System.Security.Cryptography
Imports PelbeVel
Imports MySql.Data.Types
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net
Imports System.Data.SqlClient
Imports RedFishApiStandard.Redfish_Methods
Imports NSSWRemoteFileGenerel.SWRemoteFileGenerelService
Imports FGAlerter
Imports PelbeVel.mdColours
Imports System.Reflection.Emit
Imports PelbeVel.FG_Enums

Partial Friend Class CustomerManager
    Inherits MarshalByRefObject
    Implements ISyslogServerManager


#Region "Network Interfaces"

    ''' <summary>
    ''' Resolves the device ID to its settings and asks the host object registered under that
    ''' device's IP address for the MAC address table; VLAN 0 is the default and is passed through
    ''' unchanged. Any exception returns Nothing rather than an empty list.
    ''' </summary>
    Public Function getSNMP_MacAddresTableAsList(ByVal DeviceID As String, Optional ByVal VLAN As Integer = 0) As List(Of SNMP_MacAddressTable) Implements ISyslogServerManager.getSNMP_MacAddresTableAsList
        Try
            Dim d = getDeviceSettingsByDeviceID(DeviceID)
            Return mHostObject(d.IPAddress).getSNMP_MacAddressTableList(VLAN)
        Catch ex As Exception
            Return Nothing
        End Try


    End Function
    ''' <summary>
    ''' Uses the same lookup as the MAC table call, but clears every stored interface through the
    ''' host object. An exception yields Nothing instead of an ActionResult, so callers must test
    ''' for Nothing.
    ''' </summary>
    Public Function SNMPRemoveAllInterfacesByDeviceID(ByVal DeviceID As String) As ActionResult Implements ISyslogServerManager.SNMPRemoveAllInterfacesByDeviceID
        Try
            Dim d = getDeviceSettingsByDeviceID(DeviceID)
            Return mHostObject(d.IPAddress).ClearAllNetworkInterfaces
        Catch ex As Exception
            Return Nothing
        End Try


    End Function
    ''' <summary>
    ''' Device is both the mHostObject key and the address passed through INET_ATON as the device
    ''' key for the database calls. It returns the refreshed stored list, or Nothing when discovery
    ''' produced no list, when the VM host NIC step fails, or on any exception. Example: stored
    ''' interfaces with IfIndex 3 and 7 and live SNMP interfaces 3 and 9 of the same type lead to 7
    ''' being removed, 3 updated and 9 added, and the method returns 3 and 9.
    ''' </summary>
    Public Function SNMPReDiscoverAllInterfacesReturnList(ByVal Device As String) As List(Of SNMP_Interface) Implements ISyslogServerManager.SNMPReDiscoverAllInterfacesReturnList
        Dim FoundInterfaces As New List(Of SNMP_IfIndexOperationalStatus)
        Dim WMIInterfaces As New List(Of SNMP_IfIndexOperationalStatus)
        Dim FibreInterfaces As ArrayList = Nothing

        Dim ExistingInterfaces As List(Of SNMP_Interface)
        Dim DeviceConfig As DeviceSettings

        Try
            ' Diagnostics in this file all go through SendErrorMessage, including informational
            ' messages like this one.
            ServerDBlog.SendErrorMessage("SNMPReDiscoveryAllInterfaces", "Device = " & Device)

            DeviceConfig = mHostObject(Device).DeviceConfiguration
            ' SNMP polling runs only when the agent is off and an SNMP credential is set;
            ' otherwise FoundInterfaces stays the empty list created above.
            If DeviceConfig.AgentEnabled = False Then
                If String.IsNullOrEmpty(DeviceConfig.CredentialSNMP_ID) = False Then
                    FoundInterfaces = mHostObject(Device).getSNMPAllinterfaces
                End If
                If IsNothing(FoundInterfaces) = False Then
                    ServerDBlog.SendErrorMessage("SNMPReDiscoverAllInterfacesReturnList", "Device = " & Device & " - found " & FoundInterfaces.Count & " Interfaces ")
                Else
                    ServerDBlog.SendErrorMessage("SNMPReDiscoverAllInterfacesReturnList", "Device = " & Device & " No Interfaces found")
                End If
            End If
            ' The WMI and agent sources exclude each other. Host WMI polling runs when WMI is on
            ' and the agent off, and the agent service runs when the agent is on and WMI off. With
            ' both enabled or both disabled, neither runs and WMIInterfaces stays the initial
            ' empty list.
            If DeviceConfig.WMIEnable = True And DeviceConfig.AgentEnabled = False Then

                WMIInterfaces = mHostObject(Device).WMIgetAllInterfacesFromDevice
                If IsNothing(WMIInterfaces) = False Then
                    ' The SNMP call may have returned Nothing, so a fresh list is created before
                    ' WMI results are appended.
                    If IsNothing(FoundInterfaces) Then FoundInterfaces = New List(Of SNMP_IfIndexOperationalStatus)
                    For Each discoveredInterface In WMIInterfaces
                        FoundInterfaces.Add(discoveredInterface)
                    Next
                End If
            ElseIf DeviceConfig.WMIEnable = False And DeviceConfig.AgentEnabled = True Then
                WMIInterfaces = AgentService.AgentServiceWMIGetAllNetworkInterfaces(DeviceConfig.DeviceID, DeviceConfig.IPAddress)
                If IsNothing(WMIInterfaces) = False Then
                    For Each discoveredInterface In WMIInterfaces
                        FoundInterfaces.Add(discoveredInterface)

                    Next
                End If
            End If
            If IsNothing(WMIInterfaces) = False Then
                ServerDBlog.SendErrorMessage("SNMPReDiscoverAllInterfacesReturnList", "Device = " & Device & " - found " & If(IsNothing(FoundInterfaces), 0, FoundInterfaces.Count) & " WMI Interfaces ")
            Else
                ServerDBlog.SendErrorMessage("SNMPReDiscoverAllInterfacesReturnList", "Device = " & Device & " No WMI Interfaces found")
            End If

            ' Fibre Channel interfaces are fetched only when the device's sysObjectID starts with
            ' the 16-character prefix compared here. A failure in this step is only logged, and
            ' discovery continues with what was found so far.
            Try
                If IsNothing(mHostObject(Device).SNMPObjectID) = False Then
                    Dim s As String
                    s = mHostObject(Device).SNMPObjectID
                    ' Left returns the whole string when it is shorter than 16 characters, so
                    ' short IDs simply fail the comparison.
                    s = Left(s, 16)
                    If s.Equals("1.3.6.1.4.1.1588") Then FibreInterfaces = mHostObject(Device).getSNMPAllFibreInterfaces

                End If
                ' FibreInterfaces is an untyped ArrayList, so each element is cast to
                ' SNMP_IfIndexOperationalStatus as it is enumerated.
                If IsNothing(FibreInterfaces) = False Then
                    For Each discoveredInterface As SNMP_IfIndexOperationalStatus In FibreInterfaces
                        FoundInterfaces.Add(discoveredInterface)
                    Next
                End If
            Catch ex As Exception
                ServerDBlog.SendErrorMessage("SNMPReDiscoverAllInterfacesReturnList", "Device = " & Device & " - Error when checking for Fibre Channel Interfaces " & ex.Message)
            End Try

            ' VM host NICs are added only for devices of type "VMHOST" that have an infrastructure
            ' host record. A failure here is logged and ends the rediscovery with Nothing, so the
            ' stored VM host NICs are not removed below as undiscovered.
            Try

                'add any vm infrastructure nics

                If DeviceConfig.DeviceType = "VMHOST" Then
                    If vmCheckIfExistVirtualInfrastructureHostByDeviceID(DeviceConfig.DeviceID) = True Then
                        Dim h = vm_getInfrastructureHostByDeviceID(DeviceConfig.DeviceID)

                        If IsNothing(h) = False Then
                            Dim hostNics As List(Of SNMP_IfIndexOperationalStatus) = VirtualInfrastructureConnections.vmInfrastructure_DiscoverHostNicsFromConnection(h.vmInfrastructureID, h.vmInstanceUUID)
                            ' When nothing was found earlier, the host NIC list becomes the found
                            ' list itself; otherwise it is appended.
                            If IsNothing(FoundInterfaces) Then FoundInterfaces = hostNics Else FoundInterfaces.AddRange(hostNics)
                        End If

                    End If
                End If

            Catch ex As Exception
                ServerDBlog.SendErrorMessage("SNMPReDiscoverAllInterfacesReturnList", "Device = " & Device & " - Error when checking for VM host NICs " & ex.Message)
                Return Nothing
            End Try

            ' The stored list is read once, before any change. Both the removal pass and the
            ' add-or-update pass therefore compare against the database state from before this
            ' run.
            ExistingInterfaces = Me.SNMPGetAllInterfacesByDeviceAsList(Device)

            If IsNothing(ExistingInterfaces) = False Then
                'Make sure all selected interfaces are discovered
                For Each storedInterface As SNMP_Interface In ExistingInterfaces
                    Dim storedIfIndex As Integer
                    Dim storedIfName As String = 0

                    Dim ifindexfound As Boolean = False
                    Dim InterfaceType As Integer
                    ' Stored WMI interfaces are matched to live ones by interface name, and all
                    ' others by IfIndex against NodeIndex. In both cases the interface type must
                    ' also match, so an interface whose type changed counts as missing and is
                    ' removed.
                    Select Case storedInterface.InterfaceType
                        Case SNMP_InterfaceType.cWMIInterface

                            storedIfName = storedInterface.NodeIfName
                            storedIfIndex = storedInterface.IfIndex
                            InterfaceType = storedInterface.InterfaceType

                            ' The flag ends True only if some found interface matches both name
                            ' and type, because the loop exits at the first full match.
                            For Each foundInterface In FoundInterfaces

                                If foundInterface.NodeIfName = storedIfName Then
                                    If foundInterface.InterfaceType = InterfaceType Then
                                        ifindexfound = True
                                        Exit For
                                    Else
                                        ifindexfound = False
                                    End If
                                End If
                            Next
                            ' WMI rows are removed by name and type. Success or failure is logged,
                            ' and the loop goes on with the next stored interface either way.
                            If ifindexfound = False Then
                                'Get the Interface by the name show the name and the Interface ID
                                If ServerDBlog.SNMP_RemoveInterfaceByIfName(INET_ATON(Device), storedIfName, InterfaceType) = True Then
                                    ServerDBlog.SendErrorMessage("SNMPReDiscoverAllInterfacesReturnList", "Device = " & Device & " Interface " & storedIfName & " Removed Succesfully")
                                Else
                                    ServerDBlog.SendErrorMessage("SNMPReDiscoverAllInterfacesReturnList", "Device = " & Device & " Interface " & storedIfName & " Could not be removed")
                                End If

                            End If

                        Case Else
                            storedIfIndex = storedInterface.IfIndex
                            InterfaceType = storedInterface.InterfaceType

                            For Each foundInterface In FoundInterfaces
                                If foundInterface.NodeIndex = storedIfIndex Then
                                    If foundInterface.InterfaceType = InterfaceType Then
                                        ifindexfound = True
                                        Exit For
                                    Else
                                        ifindexfound = False
                                    End If
                                End If
                            Next
                            ' Example: a stored IfIndex 7 with no found interface of NodeIndex 7
                            ' and the same type is removed through SNMP_RemoveInterface.
                            If ifindexfound = False Then
                                If ServerDBlog.SNMP_RemoveInterface(INET_ATON(Device), storedIfIndex, InterfaceType) = True Then
                                    ServerDBlog.SendErrorMessage("SNMPReDiscoverAllInterfacesReturnList", "Device = " & Device & " Interface " & storedIfIndex & " Removed Succesfully")
                                Else
                                    ServerDBlog.SendErrorMessage("SNMPReDiscoverAllInterfacesReturnList", "Device = " & Device & " Interface " & storedIfIndex & " Could not be removed")
                                End If

                            End If

                    End Select
                Next

            End If



            'Add/update any new rules
            If IsNothing(FoundInterfaces) = False Then

                For Each foundInterface In FoundInterfaces
                    ' In this pass, agent interfaces are matched to stored rows by name and all
                    ' other types by index, and only existence is checked, not type. A match
                    ' updates the row; no match inserts it.
                    Select Case foundInterface.InterfaceType

                        Case SNMP_InterfaceType.cAgentInterface
                            Dim snmpresult As List(Of SNMP_Interface)
                            ' The Select is an identity projection; the Where alone keeps the
                            ' stored rows whose NodeIfName equals the found name.
                            snmpresult = ExistingInterfaces.Select(Function(i) i).Where(Function(i) i.NodeIfName.Equals(foundInterface.NodeIfName)).ToList
                            If snmpresult.Count > 0 Then

                                If ServerDBlog.SNMP_UpdateInterfaceByIfName(INET_ATON(Device), foundInterface) = False Then
                                    ServerDBlog.SendErrorMessage("SNMPReDiscoverAllInterfacesReturnList", "Device = " & Device & " - Updating Interface WMI " & foundInterface.NodeIfName)
                                End If
                            Else

                                If ServerDBlog.SNMP_AddInterface(INET_ATON(Device), foundInterface) = False Then
                                End If
                            End If


                        Case Else
                            Dim snmpresult As List(Of SNMP_Interface)
                            ' A found interface whose NodeIndex equals a stored IfIndex is treated
                            ' as existing and updated by index.
                            snmpresult = ExistingInterfaces.Select(Function(i) i).Where(Function(i) i.IfIndex.Equals(foundInterface.NodeIndex)).ToList
                            If snmpresult.Count > 0 Then

                                If ServerDBlog.SNMP_UpdateInterface(INET_ATON(Device), foundInterface) = False Then
                                    ServerDBlog.SendErrorMessage("SNMPReDiscoverAllInterfacesReturnList", "Device = " & Device & " - Updating Interface SNMP " & foundInterface.NodeIndex)
                                End If
                            Else

                                If ServerDBlog.SNMP_AddInterface(INET_ATON(Device), foundInterface) = False Then
                                End If
                            End If
                    End Select
                Next

                ' The result is re-read from the database so that it reflects the removals,
                ' updates and inserts made above, rather than the raw discovery list.
                Return SNMPGetAllInterfacesByDeviceAsList(Device)

            Else
                Return Nothing
            End If


        Catch ex As Exception
            Return Nothing

        Finally
            ' Clears the local references on every exit path, including the early Return Nothing
            ' branches.
            DeviceConfig = Nothing
            WMIInterfaces = Nothing
            FoundInterfaces = Nothing
            FibreInterfaces = Nothing
            ExistingInterfaces = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Forwards to the host object for the device's selected interfaces; any exception returns
    ''' Nothing.
    ''' </summary>
    Public Function SNMPGetSelectedInterfaces(ByVal Device As String) As ArrayList Implements ISyslogServerManager.SNMPGetSelectedInterfaces
        Try
            Return mHostObject(Device).getSNMPselectedinterfaces
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function SNMPAddStatisticsInterfaces(ByVal Device As String, ByVal SNMPInterfaces As System.Collections.ArrayList) As Boolean Implements ISyslogServerManager.SNMPAddStatisticsInterfaces

        Try
            ' A False result and an exception both log a failure for the device and return False,
            ' so callers cannot tell them apart from the return value.
            If mHostObject(Device).SNMPAddInterfaces(SNMPInterfaces) = True Then Return True Else ServerDBlog.SendErrorMessage("SNMPAddStatisticsInterfaces", "Device " & Device & " Failed") : Return False
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("SNMPAddStatisticsInterfaces", "Device " & Device & " Failed" & ex.Message)
            Return False
        End Try

    End Function
    Public Function UpdateNetworkInterfaceByDevice(ByVal Device As String, ByVal NetworkInterface As SNMP_Interface) As Boolean Implements ISyslogServerManager.UpdateNetworkInterfaceByDevice

        Try
            ' Follows the same pattern as SNMPAddStatisticsInterfaces, applied to a single
            ' interface.
            If mHostObject(Device).UpdateNetworkInterface(NetworkInterface) = True Then Return True Else ServerDBlog.SendErrorMessage("UpdateNetworkInterfaceByDevice", "Device " & Device & " Failed") : Return False
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("UpdateNetworkInterfaceByDevice", "Device " & Device & " Failed" & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the description directly from the database layer by numeric device key and interface
    ''' ID, without a host object; an exception gives Nothing.
    ''' </summary>
    Public Function SNMPgetInterfaceDescription(ByVal Device As Long, ByVal InterfaceId As Integer) As String Implements ISyslogServerManager.SNMPgetInterfaceDescription

        Try
            Return ServerDBlog.SNMPgetInterfacesDescription(Device, InterfaceId)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads basic SNMP system details. It returns Nothing if the sysObjectID read fails, if the ID
    ''' is not numeric once its dots are removed, or if an exception occurs.
    ''' </summary>
    Public Function getSNMPInfo(ByVal Device As String, ByVal ReadCommunity As String, ByVal snmpversion As Integer) As SNMP_SystemInfo Implements ISyslogServerManager.getSNMPInfo
        Try
            Dim snmpinfo As New NSSnmpInfo.SNMP_Info
            Dim Result As New SNMP_SystemInfo
            Dim oResults As New SNMP_Data
            ' The sysObjectID read acts as the reachability check. It gets the extra argument 3000
            ' that the later reads do not, and a False status ends the method with Nothing before
            ' any other query is sent.
            oResults = snmpinfo.getSNMP_SysObjectID(Device, ReadCommunity, "", snmpversion, 3000)
            If oResults.Status = True Then
                ' Example: a value of 1.3.6.1.4.1.99999.1 becomes 136141999991 once its dots are
                ' removed and passes the numeric check below.
                Result.SysObjectID = oResults.Value

                ' The remaining queries run only when the returned sysObjectID is numeric once its
                ' dots are removed.
                If IsNumeric(Replace(CStr(Result.SysObjectID), ".", "")) Then
                    ' Each field below falls back to an empty string when its read reports
                    ' failure, so an agent that answers only some queries still yields a result.
                    Dim sysContactData As New SNMP_Data
                    sysContactData = snmpinfo.getSNMP_Syscontact(Device, ReadCommunity, "", snmpversion)
                    If sysContactData.Status = True Then
                        Result.SysContact = Trim(sysContactData.Value)

                    Else
                        Result.SysContact = ""
                    End If

                    Dim sysDescrData As New SNMP_Data
                    sysDescrData = snmpinfo.getSNMP_SysDescr(Device, ReadCommunity, "", snmpversion)
                    If sysDescrData.Status = True Then
                        Result.SysDescription = Trim(sysDescrData.Value)

                    Else
                        Result.SysDescription = ""
                    End If
                    Dim sysLocationData As New SNMP_Data
                    ' The location read passes the community and version positionally with three
                    ' optional arguments skipped. Unlike contact, description and name, its value
                    ' is not trimmed.
                    sysLocationData = snmpinfo.getSNMP_SysLocation(Device, ReadCommunity, , , , snmpversion)
                    If sysLocationData.Status = True Then
                        Result.SysLocation = sysLocationData.Value

                    Else
                        Result.SysLocation = ""
                    End If
                    Dim sysNameData As New SNMP_Data
                    sysNameData = snmpinfo.getSNMP_SysName(Device, ReadCommunity, "", snmpversion)
                    If sysNameData.Status = True Then
                        Result.SysName = Trim(sysNameData.Value)

                    Else
                        Result.SysName = ""
                    End If

                    Dim uptimeTicks As New Int64
                    uptimeTicks = snmpinfo.get_snmpuptime(Device, ReadCommunity, , , , snmpversion)
                    ' Uptime counts as valid only when above zero; zero or a negative value leaves
                    ' SysUptime empty instead of formatting it.
                    If uptimeTicks > 0 Then
                        Result.SysUptime = snmpinfo.convertSysuptimeToStr(uptimeTicks)

                    Else
                        Result.SysUptime = ""
                    End If

                    ' Every collected value is logged before the result is returned.
                    ServerDBlog.SendErrorMessage("getSNMPInfo", "Syscontact " & Result.SysContact)
                    ServerDBlog.SendErrorMessage("getSNMPInfo", "SysDescription " & Result.SysDescription)
                    ServerDBlog.SendErrorMessage("getSNMPInfo", "SysLocation " & Result.SysLocation)
                    ServerDBlog.SendErrorMessage("getSNMPInfo", "SysName " & Result.SysName)
                    ServerDBlog.SendErrorMessage("getSNMPInfo", "SysUptime " & Result.SysUptime)
                    Return Result
                Else
                    ServerDBlog.SendErrorMessage("Error in getSNMPInfo", "SysobjectID not Numeric")
                    Return Nothing
                End If

            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' An exception from any read is logged with its message and returns Nothing,
            ' discarding the values already collected.
            ServerDBlog.SendErrorMessage("Error in getSNMPInfo", ex.Message.ToString)
            Return Nothing

        End Try

    End Function


#End Region



End Class
