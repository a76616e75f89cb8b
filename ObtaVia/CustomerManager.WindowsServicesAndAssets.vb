' Exposes Windows-services baseline handling, Windows and Cisco asset inventory, VM infrastructure
' queries and service-contract records through ISyslogServerManager, on a MarshalByRefObject so
' remoting clients call it by reference. Nearly every method is a thin wrapper that hands off to
' mdDefaults.ServerDBlog, mdDefaults.VirtualInfrastructureConnections, Asset_Windows,
' HWInventory_Cisco or the baseline module, and turns exceptions into Nothing, False or a failed
' ActionResult so they do not reach the caller. Device-ID entry points first resolve
' DeviceSettings, then call the settings-based workers. Baselines live as "*.baseline" files under
' DefWindowsServicesBaselineFolder\DeviceID, and the enable step reloads and rewrites every file
' there.
Imports System.IO
Imports PelbeVel
Imports FGServerCommGeneral
Imports NSSWRemoteFileGenerel
Imports NSSnmpInfo.SNMP
Imports ObtaVia.SDN
Imports NSPIXActions

Partial Friend Class CustomerManager
    Inherits MarshalByRefObject
    Implements ISyslogServerManager


#Region "Partners"


#Region "Chhange Requests"

#End Region


#End Region
#Region "Assets"
#Region "VM"


    ''' <summary>
    ''' Forwards the infrastructure ID and instance UUID unchanged to the virtual infrastructure
    ''' connection layer and hands back its result; an exception is caught and swallowed without an
    ''' explicit return value.
    ''' </summary>
    Public Function vm_DeleteDeviceMarkedForDeleteByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String) As VMActionResult Implements ISyslogServerManager.vm_DeleteDeviceMarkedForDeleteByInstanceUUID

        Try
            Return mdDefaults.VirtualInfrastructureConnections.vmInfrastructure_DeleteDeviceMarkedForDelete(vmInfrastructureID, InstanceUUID)

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Returns the host's availability as SNMP_Data from the infrastructure connection layer;
    ''' Nothing comes back when the lookup throws, and the inner call may also return Nothing by
    ''' itself.
    ''' </summary>
    Public Function vm_getvmHostAvailabilityStatus(vmInfrastructureID As String, HostUUID As String) As SNMP_Data Implements ISyslogServerManager.vm_getvmHostAvailabilityStatus
        Try
            Return mdDefaults.VirtualInfrastructureConnections.vmInfrastructure_getvmHostAvailabilityState(vmInfrastructureID, HostUUID)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function


#End Region



#Region "Baselines"

#Region "Windows"
    ''' <summary>
    ''' Resolves the device's settings by ID and passes them to the settings-based overload, so an
    ''' unknown DeviceID and a thrown exception both yield Nothing rather than an empty list.
    ''' </summary>
    Public Function getAllWindowsServicesDumpfilesByDevice(DeviceID As String) As List(Of WindowsServicesDumpHeaderFile) Implements ISyslogServerManager.getAllWindowsServicesDumpfilesByDevice
        Try

            Dim DevSettings = getDeviceSettingsByDeviceID(DeviceID)
            If Not IsNothing(DevSettings) Then
                Return getAllWindowsServicesDumpfilesByDeviceSettings(DevSettings)
            Else
                Return Nothing
            End If


        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same lookup-then-delegate pattern as the list variant; choosing which dump counts as latest
    ''' is left to getLatestWindowsServicesDumpFileByDeviceSettings.
    ''' </summary>
    Public Function getLatestWindowsServicesDumpFileByDevice(DeviceID As String) As WindowsServicesDumpHeaderFile Implements ISyslogServerManager.getLatestWindowsServicesDumpFileByDevice
        Try

            Dim DevSettings = getDeviceSettingsByDeviceID(DeviceID)
            If Not IsNothing(DevSettings) Then
                Return getLatestWindowsServicesDumpFileByDeviceSettings(DevSettings)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Picks the baseline with the greatest BaselineDatetime, so with baselines taken at T1 &lt; T2
    ''' &lt; T3 the T3 one is returned; an empty list gives Nothing from FirstOrDefault.
    ''' </summary>
    Public Function getLatestWindowsServicesBaselineFileByDevice(DeviceID As String) As WindowsServicesBaseline Implements ISyslogServerManager.getLatestWindowsServicesBaselineFileByDevice
        Try
            ' Nothing here means the baseline folder is unconfigured or the device has no folder,
            ' and execution then falls past the If to the end of the function.
            Dim Allbaselines = getAllWindowsServicesBaselinesByDevice(DeviceID)
            If Not IsNothing(Allbaselines) Then
                Dim baseline = Allbaselines.OrderByDescending(Function(t) t.BaselineDatetime).FirstOrDefault
                If Not IsNothing(baseline) Then
                    Return baseline
                Else
                    Return Nothing
                End If
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads every baseline stored for a device from disk, with three distinct outcomes: Nothing
    ''' when the root folder is unset or the device folder is missing, a possibly empty list on
    ''' success, and the partly filled list if an exception occurs midway.
    ''' </summary>
    Public Function getAllWindowsServicesBaselinesByDevice(DeviceID As String) As List(Of WindowsServicesBaseline) Implements ISyslogServerManager.getAllWindowsServicesBaselinesByDevice
        Dim myFileReturnEvent As New RemoteFileReturnEvent
        Dim myFileManager As New NSSWRemoteFileGenerel.RemoteFileClass
        ' Created before the Try so the Catch block can still return whatever baselines were read
        ' before the failure.
        Dim Returnlist As New List(Of WindowsServicesBaseline)
        Try
            ' Without a configured root there is no place to look, so the caller gets Nothing
            ' rather than an empty list.
            If Not String.IsNullOrEmpty(ServerConfiguration.DefWindowsServicesBaselineFolder) Then
                If checkWindowsServiceBaselineFolderExistByDevice(DeviceID) Then
                    ' The device folder is the root plus the DeviceID, e.g. root "D:\Baselines"
                    ' and device "42" give "D:\Baselines\42", searched for "*.baseline" files
                    ' through the remote file class.
                    myFileReturnEvent = myFileManager.ReturnRemoteDirFiles(ServerConfiguration.DefWindowsServicesBaselineFolder & "\" & DeviceID, "*.baseline")
                    ' A failed directory listing is not an error here; the loop is skipped and an
                    ' empty list is returned.
                    If myFileReturnEvent.Status Then
                        For Each File As String In myFileReturnEvent.RemoteData
                            ' Files that cannot be loaded come back as Nothing and are skipped, so
                            ' one bad file does not hide the other baselines.
                            Dim ReadBaselie = WindowsServicesBaselineModule.LoadWindowsServicesBaselineFromDisk(File)
                            If Not IsNothing(ReadBaselie) Then
                                Returnlist.Add(ReadBaselie)
                            End If
                        Next
                    End If
                    Return Returnlist
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Returnlist
        End Try
    End Function

    ''' <summary>
    ''' The device is found by DeviceID alone; IpAddress is not passed on, and the dump itself is
    ''' produced by CreateWindowsServicesDumpByDeviceSettings.
    ''' </summary>
    Public Function CreateWindowsServicesDumpByDevice(IpAddress As String, DeviceID As String) As WindowsServicesDumpHeaderFile Implements ISyslogServerManager.CreateWindowsServicesDumpByDevice
        Try

            Dim DevSettings = getDeviceSettingsByDeviceID(DeviceID)
            If Not IsNothing(DevSettings) Then
                Return CreateWindowsServicesDumpByDeviceSettings(DevSettings)
            Else
                Return Nothing
            End If


        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike the ID-based entry points this takes the settings object directly, so the caller must
    ''' already hold a valid DeviceSettings; Nothing covers a null argument, a failed creation and
    ''' an exception alike.
    ''' </summary>
    Public Function CreateWindowsServicesBaseline(DevSettings As DeviceSettings) As WindowsServicesBaseline Implements ISyslogServerManager.CreateWindowsServicesBaseline
        Try

                If Not IsNothing(DevSettings) Then

                    Dim Baseline = CreateWindowsServicesBaselineByDeviceSettings(DevSettings)

                    If Not IsNothing(Baseline) Then
                        Return Baseline
                    Else
                        Return Nothing
                    End If



                Else
                    Return Nothing
                End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Passes the user name and description through to ApproveWindowsServicesBaseline; any
    ''' exception becomes False, the same value as a refused approval.
    ''' </summary>
    Public Function ApproveWindowsServicesBaselineByDevice(DeviceID As String, BaselineID As String, Username As String, Description As String) As Boolean Implements ISyslogServerManager.ApproveWindowsServicesBaselineByDevice
        Try
            Return ApproveWindowsServicesBaseline(DeviceID, BaselineID, Username, Description)


        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Mirror of the approve wrapper, calling UnApproveWindowsServicesBaseline with the same four
    ''' values and mapping exceptions to False.
    ''' </summary>
    Public Function UnApproveWindowsServicesBaselineByDevice(DeviceID As String, BaselineID As String, Username As String, Description As String) As Boolean Implements ISyslogServerManager.UnApproveWindowsServicesBaselineByDevice
        Try
            Return UnApproveWindowsServicesBaseline(DeviceID, BaselineID, Username, Description)


        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Compares two dump files for the device via RunWindowsServicesBaselineDiff and returns the
    ''' differing services as WindowsServiceInstallInfo entries; Nothing only signals an exception.
    ''' </summary>
    Public Function getWindowsServicesDiff(DeviceID As String, LatestFile As String, CurrentFile As String) As List(Of WindowsServiceInstallInfo) Implements ISyslogServerManager.getWindowsServicesDiff
        Try

            Return RunWindowsServicesBaselineDiff(DeviceID, LatestFile, CurrentFile)


        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Makes one baseline the active one for a device by setting BaselineStatus True on the match
    ''' and False on every other baseline, then saving each file back, so after a successful run at
    ''' most the matching baseline is enabled.
    ''' </summary>
    Public Function EnableWindowsServicesBaselineByDeviceAndBaselineID(DeviceID As String, BaseslineID As String) As Boolean Implements ISyslogServerManager.EnableWindowsServicesBaselineByDeviceAndBaselineID
        Try
            If Not String.IsNullOrEmpty(ServerConfiguration.DefWindowsServicesBaselineFolder) Then

                ' Baselines are re-read from disk on every call, so the status written here starts
                ' from what is currently stored, not from any cached copy.
                Dim baselines = getAllWindowsServicesBaselinesByDevice(DeviceID)

                If Not IsNothing(baselines) Then
                    For Each baseln In baselines
                        Dim Filename As String

                        ' The match compares the stored BaselineID with the requested ID; if
                        ' several files carried the same ID all of them would be enabled.
                        If baseln.BaselineID = BaseslineID Then
                            baseln.BaselineStatus = True
                            ' The target path is rebuilt from BaselineID rather than taken from
                            ' the listing, so it overwrites the loaded file only when that file is
                            ' named after its own ID.
                            Filename = ServerConfiguration.DefWindowsServicesBaselineFolder & "\" & DeviceID & "\" & baseln.BaselineID & ".baseline"

                            ' The save result is not checked, so a failed write leaves that file
                            ' unchanged without affecting the return value.
                            If WindowsServicesBaselineModule.SaveWindowsServicesBaselineDisk(Filename, baseln) Then

                            End If

                        Else
                            ' Every non-matching baseline is saved with status False, including
                            ' ones that were already False, so each call rewrites every baseline
                            ' file of the device.
                            baseln.BaselineStatus = False
                            Filename = ServerConfiguration.DefWindowsServicesBaselineFolder & "\" & DeviceID & "\" & baseln.BaselineID & ".baseline"

                            If WindowsServicesBaselineModule.SaveWindowsServicesBaselineDisk(Filename, baseln) Then

                            End If

                        End If


                    Next
                End If

            Else
                Return False
            End If

            ' True is returned whenever the root folder is set, even when the device has no
            ' baselines or no baseline matched the ID.
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function


#End Region
#End Region

#Region "Assets"
    ''' <summary>
    ''' Refreshes the stored asset data of every Windows agent device whose status is Up; devices in
    ''' any other state are skipped.
    ''' </summary>
    Public Sub get_Windows_Assets() Implements ISyslogServerManager.get_Windows_Assets
        For Each Device In getDeviceSettingsByDeviceType(PelbeVel.Devicetype.WINDOWSAGENT)
            If Device.Status = DeviceStatus.Up Then

                ' The seven collectors run in this fixed order and their results are ignored;
                ' there is no Try here, so an exception from one collector ends the whole loop,
                ' leaving later collectors and devices unvisited.
                Asset_Windows.Asset_WindowsComputerSystemDatabase(Device.DeviceID)
                Asset_Windows.Asset_WindowsLogicalDiskDatabase(Device.DeviceID)
                Asset_Windows.Asset_WindowsPhysicalDiskDatabase(Device.DeviceID)
                Asset_Windows.Asset_WindowsProcessorskDatabase(Device.DeviceID)
                Asset_Windows.Asset_WindowsFeatureRolesDatabase(Device.DeviceID)
                Asset_Windows.Asset_WindowsIpv4RoutesDatabase(Device.DeviceID)
                Asset_Windows.Asset_WindowsServicesDatabase(Device.DeviceID)
            End If
        Next
    End Sub
    ''' <summary>
    ''' On-demand version of the asset refresh for one device that reports the outcome of each
    ''' collector as a line in DataString.
    ''' </summary>
    Public Function Assets_Collect_Windows_Assests(DeviceID As String) As ActionResult Implements ISyslogServerManager.Assets_Collect_Windows_Assests
        Dim myaction As New ActionResult
        Try
            ' An unknown DeviceID is the only case, apart from an exception, that produces Status
            ' False.
            Dim fdevice = getDeviceSettingsByDeviceID(DeviceID)
            If Not IsNothing(fdevice) Then

                ' Each collector adds a "Collected" or "Failed to Collect" line, so the list
                ' always has seven entries in collector order; if only the route collector fails,
                ' the sixth entry reads "Failed to Collect IPv4 Routes".
                If Asset_Windows.Asset_WindowsComputerSystemDatabase(fdevice.DeviceID) Then
                    myaction.DataString.Add("Collected ComputerSystem")
                Else
                    myaction.DataString.Add("Failed to Collect ComputerSystem")
                End If

                If Asset_Windows.Asset_WindowsLogicalDiskDatabase(fdevice.DeviceID) Then
                    myaction.DataString.Add("Collected LogicalDisk")
                Else
                    myaction.DataString.Add("Failed to Collect Logicaldisk")
                End If
                If Asset_Windows.Asset_WindowsPhysicalDiskDatabase(fdevice.DeviceID) Then
                    myaction.DataString.Add("Collected Physicaldisk")
                Else
                    myaction.DataString.Add("Failed to Collect PhysicalDisk")
                End If
                If Asset_Windows.Asset_WindowsProcessorskDatabase(fdevice.DeviceID) Then
                    myaction.DataString.Add("Collected Processors")
                Else
                    myaction.DataString.Add("Failed to Collect Processors")
                End If
                If Asset_Windows.Asset_WindowsFeatureRolesDatabase(fdevice.DeviceID) Then
                    myaction.DataString.Add("Collected Feature Roles")
                Else
                    myaction.DataString.Add("Failed to Collect Feature roles")
                End If
                If Asset_Windows.Asset_WindowsIpv4RoutesDatabase(fdevice.DeviceID) Then
                    myaction.DataString.Add("Collected IPv4 Routes")
                Else
                    myaction.DataString.Add("Failed to Collect IPv4 Routes")
                End If
                If Asset_Windows.Asset_WindowsServicesDatabase(fdevice.DeviceID) Then
                    myaction.DataString.Add("Collected Windows Services")
                Else
                    myaction.DataString.Add("Failed to Collect Windows Services")
                End If
                ' Status is True as soon as the device was found, even if every collector failed,
                ' so callers must read DataString to learn per-collector results.
                myaction.Status = True
                myaction.StatusText = ""
                Return myaction
            Else
                myaction.Status = False
                myaction.StatusText = "Failed to get devicesettings to Collect Windows Assets for DeviceID " & DeviceID
                Return myaction
            End If
        Catch ex As Exception
            myaction.Status = False
            ' The exception message is appended to the status text, so the caller sees the
            ' DeviceID and the cause together.
            myaction.StatusText = "Failed to Collect Windows Assets for DeviceID " & DeviceID & " " & ex.Message.ToString
            Return myaction
        End Try
    End Function

    ''' <summary>
    ''' Reads the stored computer-system record from the database; Nothing covers both a missing
    ''' record and a database exception.
    ''' </summary>
    Public Function get_Asset_HW_Computersystem(DeviceID As String) As Asset_HW_ComputerSystem Implements ISyslogServerManager.get_Asset_HW_Computersystem
        Try
            Return mdDefaults.ServerDBlog.Get_Asset_HW_ComputerSystem(DeviceID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the stored logical disks as a list; Nothing only arises from an exception or from
    ''' the database layer itself.
    ''' </summary>
    Public Function get_Asset_HW_LogicalDisk(DeviceID As String) As List(Of Asset_HW_LogicalDisk) Implements ISyslogServerManager.get_Asset_HW_LogicalDisk
        Try
            Return mdDefaults.ServerDBlog.Get_Asset_HW_LogicalDisksAsList(DeviceID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same database pass-through for processor records.
    ''' </summary>
    Public Function get_Asset_HW_ProcessorsAsList(DeviceID As String) As List(Of Asset_HW_Processor) Implements ISyslogServerManager.get_Asset_HW_ProcessorsAsList
        Try
            Return mdDefaults.ServerDBlog.Get_Asset_HW_ProcessorsAsList(DeviceID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same database pass-through for physical disk records.
    ''' </summary>
    Public Function get_Asset_HW_PhysicalDiskAsList(DeviceID As String) As List(Of Asset_HW_PhysicalDisk) Implements ISyslogServerManager.get_Asset_HW_PhysicalDiskAsList
        Try
            Return mdDefaults.ServerDBlog.Get_Asset_HW_PhysicalDisksAsList(DeviceID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same database pass-through for installed features and roles.
    ''' </summary>
    Public Function get_Asset_SW_FeatureRolesAsList(DeviceID As String) As List(Of Asset_SW_FeatureRole) Implements ISyslogServerManager.get_Asset_SW_FeatureRolesAsList
        Try
            Return mdDefaults.ServerDBlog.Get_Asset_SW_FeatureRolesAsList(DeviceID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads a VM guest's NICs and replaces each NetworkName, which arrives holding the network's
    ''' reference identifier, with the readable name of the matching infrastructure network.
    ''' </summary>
    Private Function get_Asset_HW_VirtualDeviceNicsAsList(vmInfrastructureID As String, vmInstanceUUID As String) As List(Of vmGuestNic) Implements ISyslogServerManager.get_Asset_HW_VirtualDeviceNicsAsList
        Try
            Dim guestNics = mdDefaults.ServerDBlog.vmgetInfrastructureDeviceGuestNicByvmInstanceUUID(vmInfrastructureID, vmInstanceUUID)
            If Not IsNothing(guestNics) Then
                For Each nic In guestNics
                    ' The NIC's current NetworkName is used as the lookup key together with the
                    ' infrastructure ID, which is why the overwrite below has to come after this
                    ' call.
                    Dim infrastructureNetwork = mdDefaults.ServerDBlog.vmgetInfrastructureNetworkByVirtualInfrastructureIDAndMoref(vmInfrastructureID, nic.NetworkName)

                    If Not IsNothing(infrastructureNetwork) Then
                        ' When no network matches, the NIC keeps its original value, so callers
                        ' may see a mix of resolved names and raw identifiers.
                        nic.NetworkName = infrastructureNetwork.NetworkName
                    End If

                Next
            End If
            Return guestNics
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Database pass-through for the device's stored IPv4 routes.
    ''' </summary>
    Public Function get_Asset_NET_IPv4RouteList(DeviceID As String) As List(Of Asset_NET_RouteIPv4) Implements ISyslogServerManager.get_Asset_NET_IPv4RouteList
        Try
            Return mdDefaults.ServerDBlog.Get_Asset_NET_IPv4RoutesAsList(DeviceID)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Stores one entity-physical record via the database layer; on an exception the failed
    ''' ActionResult carries the exception message.
    ''' </summary>
    Public Function Add_Asset_HW_EntityPhysical(Asset As SNMP_CiscoEntityPhysical) As ActionResult Implements ISyslogServerManager.Add_Asset_HW_EntityPhysical
        Dim myaction As New ActionResult

        Try

            Return mdDefaults.ServerDBlog.Add_Asset_HW_EntityPhysical(Asset)

        Catch ex As Exception
            myaction.Status = False
            myaction.StatusText = "Error in CustomerManager Add_Asset_HW_EntityPhysical " & ex.Message.ToString
            Return myaction
        End Try
    End Function


    ''' <summary>
    ''' Asks the database layer whether an entity-physical record exists for the DeviceID and entity
    ''' Index pair, reporting through an ActionResult; an exception is caught with no explicit
    ''' return value.
    ''' </summary>
    Public Function CheckIfExist_Asset_HW_EntityPhysical(DeviceID As String, Index As Integer) As ActionResult Implements ISyslogServerManager.CheckIfExist_Asset_HW_EntityPhysical
        Try

            Return mdDefaults.ServerDBlog.CheckIfExist_Asset_EntityPhysical(DeviceID, Index)

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Finds entity-physical records by serial number; entClass defaults to 0 and is passed through
    ''' unchanged, its filtering left to the database layer.
    ''' </summary>
    Public Function get_Asset_HW_EntityPhysicalBySerialNumber(SerialNumber As String, Optional entClass As Integer = 0) As List(Of SNMP_CiscoEntityPhysical) Implements ISyslogServerManager.get_Asset_HW_EntityPhysicalBySerialNumber
        Try
            Return mdDefaults.ServerDBlog.Get_Asset_EntityPhysicalBySerialNumber(SerialNumber, entClass)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same lookup keyed by DeviceID, with the same optional entClass handed to the database layer.
    ''' </summary>
    Public Function get_Asset_HW_EntityPhysicalByDeviceID(DeviceID As String, Optional entClass As Integer = 0) As List(Of SNMP_CiscoEntityPhysical) Implements ISyslogServerManager.get_Asset_HW_EntityPhysicalByDeviceID
        Try
            Return mdDefaults.ServerDBlog.Get_Asset_EntityPhysicalByDeviceID(DeviceID, entClass)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Gathers entity-physical data live from the device through HWInventory_Cisco rather than
    ''' reading stored records; Nothing means the collection threw.
    ''' </summary>
    Public Function Collect_Asset_HW_Cisco_Entity_physical(DeviceID As String) As List(Of SNMP_CiscoEntityPhysical) Implements ISyslogServerManager.Collect_Asset_HW_Cisco_Entity_physical
        Try
            Return HWInventory_Cisco.Collect_Cisco_Entity_Physical(DeviceID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Removes the device's entity-physical records; unlike the other ActionResult methods, an
    ''' exception yields Nothing instead of a failed ActionResult, so callers must handle both.
    ''' </summary>
    Public Function Delete_Asset_HW_EntityPhysicalByDeviceID(DeviceID As String) As ActionResult Implements ISyslogServerManager.Delete_Asset_HW_EntityPhysicalByDeviceID
        Try
            Return mdDefaults.ServerDBlog.Delete_Asset_HW_EntityPhysical(DeviceID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns all stored service contracts, or Nothing if the database call throws.
    ''' </summary>
    Public Function get_Asset_ServiceContracts() As List(Of Asset_ServiceContract) Implements ISyslogServerManager.get_Asset_ServiceContracts
        Try
            Return mdDefaults.ServerDBlog.Get_Asset_ServiceContracts()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one service contract by its ID through the database layer.
    ''' </summary>
    Public Function get_Asset_ServiceContractByID(serviceContractID As String) As Asset_ServiceContract Implements ISyslogServerManager.get_Asset_ServiceContractByID
        Try
            Return mdDefaults.ServerDBlog.Get_Asset_ServiceContractByID(serviceContractID)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' The prepared failure result is used only when the database call throws; otherwise the
    ''' database layer's own ActionResult is returned as is.
    ''' </summary>
    Public Function Add_Asset_ServiceContract(Asset As Asset_ServiceContract) As ActionResult Implements ISyslogServerManager.Add_Asset_ServiceContract
        Dim myaction As New ActionResult
        Try
            Return mdDefaults.ServerDBlog.Add_Asset_ServiceContract(Asset)
        Catch ex As Exception
            myaction.Status = False
            myaction.StatusText = "Error in CustomerManager Add_Asset_ServiceContract"
            Return myaction
        End Try
    End Function

    ''' <summary>
    ''' Deletes a service contract by ID; on an exception the caller gets a failed ActionResult with
    ''' a fixed text and no exception detail.
    ''' </summary>
    Public Function Delete_Asset_ServiceContract(ServiceContractID As String) As ActionResult Implements ISyslogServerManager.Delete_Asset_ServiceContract
        Dim myaction As New ActionResult
        Try
            Return mdDefaults.ServerDBlog.Delete_Asset_ServiceContract(ServiceContractID)
        Catch ex As Exception
            myaction.Status = False
            myaction.StatusText = "Error in CustomerManager Delete_Asset_ServiceContract"
            Return myaction
        End Try
    End Function

    ''' <summary>
    ''' Passes the whole contract object to the database layer for update; exceptions become a
    ''' failed ActionResult.
    ''' </summary>
    Public Function Update_Asset_ServiceContract(ServiceContract As Asset_ServiceContract) As ActionResult Implements ISyslogServerManager.Update_Asset_ServiceContract
        Dim myaction As New ActionResult
        Try
            Return mdDefaults.ServerDBlog.Update_Asset_ServiceContract(ServiceContract)
        Catch ex As Exception
            myaction.Status = False
            myaction.StatusText = "Error in CustomerManager Delete_Asset_ServiceContract"
            Return myaction
        End Try
    End Function

    ''' <summary>
    ''' Links one device entry to a service contract through the database layer, with the same
    ''' exception-to-failed-ActionResult handling.
    ''' </summary>
    Public Function Add_Asset_ServiceContractDevice_To_ServiceContract(AssetDevice As Asset_ServiceContract_Device) As ActionResult Implements ISyslogServerManager.Add_Asset_ServiceContractDevice_To_ServiceContract
        Dim myaction As New ActionResult
        Try
            Return mdDefaults.ServerDBlog.Add_Asset_ServiceContract_Device_To_ServiceContract(AssetDevice)
        Catch ex As Exception
            myaction.Status = False
            myaction.StatusText = "Error in CustomerManager Delete_Asset_ServiceContract"
            Return myaction
        End Try
    End Function

    ''' <summary>
    ''' Removes every device entry attached to the given service contract, as selected by the
    ''' database layer using only the contract ID.
    ''' </summary>
    Public Function Delete_Asset_ServiceContractDevice_From_ServiceContract_By_ServiceContractId(ServiceContractId As String) As ActionResult Implements ISyslogServerManager.Delete_Asset_ServiceContractDevice_From_ServiceContract_By_ServiceContractId
        Dim myaction As New ActionResult
        Try
            Return mdDefaults.ServerDBlog.Delete_Asset_ServiceContract_Device_BySeviceContractId(ServiceContractId)
        Catch ex As Exception
            myaction.Status = False
            myaction.StatusText = "Error in CustomerManager Delete_Asset_ServiceContractDevice_From_ServiceContract_By_ServiceContractId"
            Return myaction
        End Try
    End Function

    ''' <summary>
    ''' Removes device entries matching both the serial number and the contract ID, leaving the same
    ''' serial number's links to other contracts alone.
    ''' </summary>
    Public Function Delete_Asset_ServiceContractDevice_From_ServiceContract_By_SerialNumber(SerialNumber As String, ServiceContractId As String) As ActionResult Implements ISyslogServerManager.Delete_Asset_ServiceContractDevice_From_ServiceContract_By_SerialNumber
        Dim myaction As New ActionResult
        Try
            Return mdDefaults.ServerDBlog.Delete_Asset_ServiceContract_Device_BySerialNumber(SerialNumber, ServiceContractId)
        Catch ex As Exception
            myaction.Status = False
            myaction.StatusText = "Error in CustomerManager Delete_Asset_ServiceContractDevice_From_ServiceContract_By_SerialNumber"
            Return myaction
        End Try
    End Function

    ''' <summary>
    ''' Like the serial-number variant but keyed by DeviceID, so only that device's link to this one
    ''' contract is removed.
    ''' </summary>
    Public Function Delete_Asset_ServiceContractDevice_From_ServiceContract_By_DeviceId(DeviceId As String, ServiceContractId As String) As ActionResult Implements ISyslogServerManager.Delete_Asset_ServiceContractDevice_From_ServiceContract_By_DeviceId
        Dim myaction As New ActionResult
        Try
            Return mdDefaults.ServerDBlog.Delete_Asset_ServiceContract_Device_ByDeviceID(DeviceId, ServiceContractId)
        Catch ex As Exception
            myaction.Status = False
            myaction.StatusText = "Error in CustomerManager Delete_Asset_ServiceContractDevice_From_ServiceContract_By_DeviceId"
            Return myaction
        End Try
    End Function
#End Region
#End Region

End Class
