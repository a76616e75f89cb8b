' Forwards monitoring and management requests from the ISyslogServerManager interface to the
' objects that do the work: the per-device host objects in mdConfig.mHostObject, the agent service
' for devices with AgentEnabled set, the ServerDBlog database layer, the in-memory list of virtual
' infrastructure connections, and the Redfish helpers. Device calls either index the host table
' with the given device string or first resolve a DeviceID to its DeviceSettings and then use that
' device's IPAddress as the key. Virtual infrastructure changes write to both the database and the
' connection list, in a fixed order per operation. Every method wraps its work in Try/Catch and
' answers Nothing, False or a failed result instead of letting an exception reach the caller.
Imports PelbeVel
Imports PelbeVel.FGEnum
Imports FGServerComm
Imports System.Threading
Imports System.Collections.Concurrent
Imports FGWCFCommunication
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.IO
Imports System.Reflection
Imports System.Security.Permissions
Imports System.Runtime.Remoting
Imports FGServerComm.EMail
Imports MySql.Data.MySqlClient
Imports System.Management.Automation
Imports System.Security
Imports NSSWRemoteFileGenerel.SWRemoteFile
Imports PelbeVel.FGExtra
Imports System.Net
Imports NSPIXActions

Partial Friend Class CustomerManager
    Inherits MarshalByRefObject
    Implements PelbeVel.ISyslogServerManager


    ''' <summary>
    ''' Goes straight to the host object's WMIgetWindowsMemoryInformation without checking
    ''' AgentEnabled. A device string with no host object makes the member call throw, and the Catch
    ''' turns that into Nothing.
    ''' </summary>
    Public Function SNMPgetWindowsMemoryInformation(Device As String) As MemoryData Implements ISyslogServerManager.SNMPgetWindowsMemoryInformation
        Try
            Return mdConfig.mHostObject(Device).WMIgetWindowsMemoryInformation
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Direct pass-through to the host object's Linux SNMP memory read. Any lookup or read failure
    ''' yields Nothing.
    ''' </summary>
    Public Function SNMPgetLinuxMemoryInformation(Device As String) As MemoryData Implements ISyslogServerManager.SNMPgetLinuxMemoryInformation
        Try
            Return mdConfig.mHostObject(Device).SNMPgetLinuxMemoryInformation
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Generic SNMP memory read through the host object. It has the same failure behaviour as the
    ''' OS-specific variants above.
    ''' </summary>
    Public Function SNMPgetMemoryInformation(Device As String) As MemoryData Implements ISyslogServerManager.SNMPgetMemoryInformation
        Try

            Return mdConfig.mHostObject(Device).SNMPgetMemoryInformation
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Unlike the memory calls, this takes a DeviceID. It resolves the ID to DeviceSettings and
    ''' indexes the host table by that device's IPAddress.
    ''' </summary>
    Public Function SNMPgetUnixProcessList(DeviceID As String) As List(Of PelbeVel.ProcessInfo) Implements ISyslogServerManager.SNMPgetUnixProcessList
        Try
            Dim _device As PelbeVel.DeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
            ' For an unknown DeviceID, execution skips the If and reaches End Function, so the
            ' function returns Nothing.
            If Not IsNothing(_device) Then
                Return mdConfig.mHostObject(_device.IPAddress).SNMPgetUnixProcessList
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Routes by the AgentEnabled flag in the settings held by the host object itself. Agent
    ''' devices go through AgentService with their DeviceID and IPAddress; all others are read
    ''' locally through WMI on the host object.
    ''' </summary>
    Public Function WMIGetStorageInformation(Device As String, StorageDevice As String) As StorageData Implements ISyslogServerManager.WMIGetStorageInformation
        Try
            Dim _Device As PelbeVel.DeviceSettings = mdConfig.mHostObject(Device).GetDeviceSettings
            If Not IsNothing(_Device) Then
                If _Device.AgentEnabled = True Then
                    Return AgentService.AgentServiceWMIGetStorageInformation(_Device.DeviceID, _Device.IPAddress, StorageDevice)
                Else
                    Return mdConfig.mHostObject(Device).WMIgetStorageInformation(StorageDevice)
                End If

            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Follows the same agent-or-local routing as WMIGetStorageInformation but runs an arbitrary
    ''' WMI query string. The Catch is empty, so a failure falls through to End Function and returns
    ''' Nothing.
    ''' </summary>
    Public Function WMIQuery(Device As String, QueryString As String) As Data.DataSet Implements ISyslogServerManager.WMIQuery
        Try
            Dim _Device As PelbeVel.DeviceSettings = mdConfig.mHostObject(Device).GetDeviceSettings
            If Not IsNothing(_Device) Then
                If _Device.AgentEnabled = True Then
                    Return AgentService.AgentServiceWMIQuery(_Device.DeviceID, _Device.IPAddress, QueryString)
                Else
                    Return mdConfig.mHostObject(Device).WMIQuery(QueryString)
                End If

            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Variant keyed by DeviceID rather than by host-table key, with the same agent routing. In the
    ''' non-agent branch it scans the host table for a matching host object instead of indexing it
    ''' directly.
    ''' </summary>
    Public Function WMIQueryByDeviceID(DeviceID As String, QueryString As String) As Data.DataSet Implements ISyslogServerManager.WMIQueryByDeviceID
        Try
            ' A Nothing or empty DeviceID returns Nothing at once, before any settings lookup.
            If Not String.IsNullOrEmpty(DeviceID) Then
                Dim _Device As PelbeVel.DeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
                If Not IsNothing(_Device) Then
                    If _Device.AgentEnabled = True Then
                        Return AgentService.AgentServiceWMIQuery(_Device.DeviceID, _Device.IPAddress, QueryString)
                    Else
                        ' Enumerating the table yields DictionaryEntry items. Each entry's
                        ' IPAddress (read late-bound from entry.Value) is used to index the table
                        ' again, and the entry is cast to SyslogHost to compare DeviceID. The
                        ' first host with a matching DeviceID answers the query; if none matches,
                        ' the loop ends and the function returns Nothing.
                        For Each HostObject In mdConfig.mHostObject
                            Dim entry As DictionaryEntry = HostObject
                            If DirectCast(mdConfig.mHostObject.Item(entry.Value.ipaddress), SyslogHost).DeviceID = DeviceID Then
                                Return DirectCast(mdConfig.mHostObject.Item(entry.Value.ipaddress), SyslogHost).WMIQuery(QueryString)

                            End If
                        Next
                    End If

                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' The agent path also passes the device's HostName and its WMI credential along with the
    ''' snap-in list and authentication string. The local path hands only the query, snap-ins and
    ''' authentication to the host object.
    ''' </summary>
    Public Function PowerShellQuery(Device As String, QueryString As String, Snapins As ArrayList, Authentication As String) As PelbeVel.DataSetData Implements ISyslogServerManager.PowerShellQuery
        Try
            Dim _Device As PelbeVel.DeviceSettings = mdConfig.mHostObject(Device).GetDeviceSettings
            If Not IsNothing(_Device) Then
                If _Device.AgentEnabled = True Then
                    Return AgentService.AgentServicePowerShellQuery(_Device.DeviceID, _Device.IPAddress, _Device.HostName, _Device.CredentialWMI, QueryString, Snapins, Authentication)
                Else
                    Return mdConfig.mHostObject(Device).PowerShellQuery(QueryString, Snapins, Authentication)
                End If

            End If
        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' Only non-agent devices get an answer. When AgentEnabled is True the branch is empty, so
    ''' execution reaches End Function and returns Nothing.
    ''' </summary>
    Public Function WMIGetFileExistInformation(Device As String, Path As String) As PelbeVel.SNMP_Data Implements ISyslogServerManager.WMIGetFileExistInformation
        Try
            Dim _Device As PelbeVel.DeviceSettings = mdConfig.mHostObject(Device).GetDeviceSettings
            If Not IsNothing(_Device) Then
                If _Device.AgentEnabled = True Then

                Else
                    Return mdConfig.mHostObject(Device).WMIgetFileExistInformation(Path)
                End If

            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The interface parameter order differs from the helper's: LDAP.LDAPQuery receives Hostname,
    ''' Cred, Timeout, then BaseDN before Query. Keep this mapping when changing either signature.
    ''' With no optional arguments, Query and BaseDN are empty strings, PropertiesToLoad is Nothing
    ''' and Limit is 500.
    ''' </summary>
    Public Function Ldap_Query(Hostname As String, Timeout As Integer, Cred As DeviceCredential, Optional Query As String = "", Optional BaseDN As String = "", Optional PropertiesToLoad As List(Of String) = Nothing, Optional Limit As Integer = 500) As LDAPResults Implements ISyslogServerManager.Ldap_Query
        Try
            Return LDAP.LDAPQuery(Hostname, Cred, Timeout, BaseDN, Query, PropertiesToLoad, Limit)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' SNMP counterpart of WMIGetStorageInformation. It has no agent routing and always asks the
    ''' host object directly.
    ''' </summary>
    Public Function SNMPGetStorageInformation(Device As String, StorageDevice As String) As StorageData Implements ISyslogServerManager.SNMPGetStorageInformation
        Try

            Return mdConfig.mHostObject(Device).SNMPgetStorageInformation(StorageDevice)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Hands the monitor configuration to the host object and returns the configuration that object
    ''' gives back. Nothing is returned on any failure.
    ''' </summary>
    Public Function WMITestgetDataFromClassAndInstanceReturnMonitor(Device As String, Monitor As PelbeVel.SNMPMonitorConfiguration) As PelbeVel.SNMPMonitorConfiguration Implements ISyslogServerManager.WMITestgetDataFromClassAndInstanceReturnMonitor
        Try

            Return mdConfig.mHostObject(Device).WMITestgetDataFromClassAndInstanceReturnMonitor(Monitor)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' As with the file-exist check, an agent-enabled device falls through the empty branch and
    ''' gets Nothing. Only local devices reach the host object's VMware storage read.
    ''' </summary>
    Public Function VMwareGetStorageInformation(Device As String, StorageDevice As String) As StorageData Implements ISyslogServerManager.VMwareGetStorageInformation
        Try
            Dim _Device As PelbeVel.DeviceSettings = mdConfig.mHostObject(Device).GetDeviceSettings
            If Not IsNothing(_Device) Then
                If _Device.AgentEnabled = True Then

                Else
                    Return mdConfig.mHostObject(Device).VMwaregetStorageInformation(StorageDevice)
                End If

            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A Nothing credential skips the test entirely and returns Nothing. The host object is never
    ''' touched in that case.
    ''' </summary>
    Public Function VMwareTestCredentials(Device As String, Credentials As PelbeVel.DeviceCredential) As PelbeVel.SNMP_Data Implements ISyslogServerManager.VMwareTestCredentials
        Try
            If Not IsNothing(Credentials) Then
                Return mdConfig.mHostObject(Device).VMwareTest(Credentials)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Reads the stored infrastructure configurations from the database. This can differ from the
    ''' live connection list returned by the next method.
    ''' </summary>
    Public Function vm_getAllvmInfrastructureConfigurations() As System.Collections.Generic.List(Of PelbeVel.vmInfrastructureConfiguration) Implements ISyslogServerManager.vm_getAllvmInfrastructureConfigurations
        Try
            Return mdDefaults.ServerDBlog.vmgetAllInfrastructureConfigurations
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reports the in-memory connection list rather than database rows.
    ''' </summary>
    Public Function vm_getvmInfrastructureConfigurationInfoList() As System.Collections.Generic.List(Of PelbeVel.vmInfrastructureConnectionInfo) Implements ISyslogServerManager.vm_getvmInfrastructureConfigurationInfoList
        Try
            Return mdDefaults.VirtualInfrastructureConnections.getVirtualInfrastructureConnections
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Stores the configuration first. Only after a successful insert is a connection built around
    ''' it and added to the live list. True means both steps succeeded. A False can therefore follow
    ''' a database write that this method does not undo.
    ''' </summary>
    Public Function vm_AddvmInfrastructureConfiguration(vmConfiguration As PelbeVel.vmInfrastructureConfiguration) As Boolean Implements ISyslogServerManager.vm_AddvmInfrastructureConfiguration
        Try
            If mdDefaults.ServerDBlog.vmAddInfrastructureConfiguration(vmConfiguration) = True Then
                Dim vm_con As New vmInfrastructureConnection
                vm_con.Infrastructure = vmConfiguration
                If mdDefaults.VirtualInfrastructureConnections.AddConnection(vm_con) = True Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the live connection before the database row. If RemoveConnection returns False, the
    ''' database is left as it is and the function falls through to End Function, returning False.
    ''' </summary>
    Public Function vm_DeletevmInfrastructureConfiguration(vmInfrastructureID As String) As Boolean Implements ISyslogServerManager.vm_DeletevmInfrastructureConfiguration
        Try
            If mdDefaults.VirtualInfrastructureConnections.RemoveConnection(vmInfrastructureID) = True Then
                Return mdDefaults.ServerDBlog.vmDeleteInfrastructureConfiguration(vmInfrastructureID)
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the database first and refreshes the live connection only when that write succeeded.
    ''' The result is the connection update's outcome.
    ''' </summary>
    Public Function vm_UpdatevmInfrastructureConfiguration(vmConfiguration As PelbeVel.vmInfrastructureConfiguration) As Boolean Implements ISyslogServerManager.vm_UpdatevmInfrastructureConfiguration
        Try
            If mdDefaults.ServerDBlog.vmUpdateInfrastructureConfiguration(vmConfiguration) = True Then
                Return mdDefaults.VirtualInfrastructureConnections.UpdateConnection(vmConfiguration)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Always answers a VMActionResult rather than Nothing. The caller can read Status and
    ''' StatusText to learn why a connect failed.
    ''' </summary>
    Public Function vm_ConnectVirtualInfrastructureConnectionToVirtualInfrastructure(vmInfrastructureID As String) As PelbeVel.VMActionResult Implements ISyslogServerManager.vm_ConnectVirtualInfrastructureConnectionToVirtualInfrastructure
        Dim result As New PelbeVel.VMActionResult
        Try
            ' Example: an empty ID returns Status False with StatusText "Missing
            ' vmInfrastructureID" before the connection list is consulted.
            If String.IsNullOrEmpty(vmInfrastructureID) Then
                result.Status = False
                result.StatusText = "Missing vmInfrastructureID"
                Return result
            End If
            result = mdDefaults.VirtualInfrastructureConnections.connectVirtualInfrastructureConnection(vmInfrastructureID)
            If Not IsNothing(result) Then
                Return result
            Else
                result = New PelbeVel.VMActionResult
                result.Status = False
                result.StatusText = "Failed to Connect to Virtual Infrastructure with ID " & vmInfrastructureID
                Return result
            End If

        Catch ex As Exception
            ' The guard covers an exception after result was reassigned from the connection list.
            ' The Catch then still has an object on which to set the error text.
            If IsNothing(result) Then
                result = New PelbeVel.VMActionResult
            End If
            result.Status = False
            result.StatusText = "Error in ConnectVirtualInfrastructureConnectionToVirtualInfrastructure : " & ex.Message.ToString
            Return result
        End Try

    End Function

    ''' <summary>
    ''' An empty VMState is passed on unchanged. Any filtering by state happens in the connection
    ''' list, not here.
    ''' </summary>
    Public Function vm_DiscoverVMsFromVirtualInfrastructureConnection(VirtualInfrastructureID As String, Optional VMState As String = "") As System.Collections.Generic.List(Of PelbeVel.vmGuest) Implements ISyslogServerManager.vm_DiscoverVMsFromVirtualInfrastructureConnection

        Try
            Return mdDefaults.VirtualInfrastructureConnections.vmInfrastructure_DiscoverVMsFromConnection(VirtualInfrastructureID, VMState)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function vm_DiscoverHostsFromVirtualInfrastructureConnection(VirtualInfrastructureID As String) As System.Collections.Generic.List(Of PelbeVel.vmHost) Implements ISyslogServerManager.vm_DiscoverHostsFromVirtualInfrastructureConnection
        Try

            Return mdDefaults.VirtualInfrastructureConnections.vmInfrastructure_DiscoverHostsFromConnection(VirtualInfrastructureID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Checks that the ID is present in the live connection list before discovering. This lets a
    ''' missing connection be reported distinctly from a missing ID. Only the discovery call itself
    ''' can return a result not built here.
    ''' </summary>
    Public Function vm_DiscoverVirtualResourcesFromVirtualInfrastructureConnection(VirtualInfrastructureID As String) As PelbeVel.VMActionResult Implements ISyslogServerManager.vm_DiscoverVirtualResourcesFromVirtualInfrastructureConnection
        Dim result As New PelbeVel.VMActionResult
        Try
            If String.IsNullOrEmpty(VirtualInfrastructureID) Then
                result.Status = False
                result.StatusText = "Failed Discover VirtualResourcesFromConnection VirtualInfrastructureID is missing"
                Return result
            End If
            If mdDefaults.VirtualInfrastructureConnections.checkIfInfrastructureIDExist(VirtualInfrastructureID) = True Then
                Return mdDefaults.VirtualInfrastructureConnections.vmInfrastructure_DiscoverVirtualResourcesFromConnection(VirtualInfrastructureID)
            End If
            result.Status = False
            result.StatusText = "Failed Discover VirtualResourcesFromConnection VirtualInfrastructure connection is missing"
            Return result
        Catch ex As Exception
            result.Status = False
            result.StatusText = "Failed Discover VirtualResourcesFromConnection " & ex.Message.ToString
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Answers False both when the ID is absent and when the check throws.
    ''' </summary>
    Public Function vm_checkIfInfrastructureIDExistInConnectionsList(vmInfrastructureID As String) As Boolean Implements ISyslogServerManager.vm_checkIfInfrastructureIDExistInConnectionsList
        Try
            Return mdDefaults.VirtualInfrastructureConnections.checkIfInfrastructureIDExist(vmInfrastructureID)

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returning Nothing from a Boolean function yields False. The same holds for the other Boolean
    ''' database wrappers below.
    ''' </summary>
    Public Function vm_AddInfrastructureHost(VirtualInfrastructureHost As vmInfrastructureHost) As Boolean Implements ISyslogServerManager.vm_AddInfrastructureHost
        Try
            Return mdDefaults.ServerDBlog.vmAddInfrastructureHost(VirtualInfrastructureHost)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function vm_DeleteInfrastructureHostByDeviceID(DeviceID As String) As Boolean Implements ISyslogServerManager.vm_DeleteInfrastructureHostByDeviceID
        Try
            Return mdDefaults.ServerDBlog.vmDeleteInfrastructureHost(DeviceID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function vm_AddInfrastructureDevice(VirtualInfrastructureDevice As vmInfrastructureDevice) As Boolean Implements ISyslogServerManager.vm_AddInfrastructureDevice
        Try
            Return mdDefaults.ServerDBlog.vmAddInfrastructureDevice(VirtualInfrastructureDevice)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function vm_DeleteInfrastructureDeviceByDeviceID(DeviceID As String) As Boolean Implements ISyslogServerManager.vm_DeleteInfrastructureDeviceByDeviceID
        Try
            Return mdDefaults.ServerDBlog.vmDeleteInfrastructureDevice(DeviceID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The lookups below pass the key straight to ServerDBlog. Any exception becomes Nothing, so a
    ''' missing row and a failed query look the same to the caller.
    ''' </summary>
    Public Function vm_getInfrastructureDeviceByInstanceUUID(InstanceUUID As String) As PelbeVel.vmInfrastructureDevice Implements ISyslogServerManager.vm_getInfrastructureDeviceByInstanceUUID
        Try
            Return mdDefaults.ServerDBlog.vmgetInfrastructureDeviceByInstanceUUID(InstanceUUID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function vm_getInfrastructureDeviceByDeviceID(DeviceID As String) As PelbeVel.vmInfrastructureDevice Implements ISyslogServerManager.vm_getInfrastructureDeviceByDeviceID
        Try
            Return mdDefaults.ServerDBlog.vmgetInfrastructureDeviceByDeviceID(DeviceID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function vm_getInfrastructureDevicesByVirtualInfrastructureID(vmInfrastructureID As String) As System.Collections.Generic.List(Of PelbeVel.vmInfrastructureDevice) Implements ISyslogServerManager.vm_getInfrastructureDevicesByVirtualInfrastructureID
        Try
            Return mdDefaults.ServerDBlog.vmgetInfrastructureDevicesByVirtualInfrastructureID(vmInfrastructureID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function vm_getInfrastructureHostsByVirtualInfrastructureID(vmInfrastructureID As String) As System.Collections.Generic.List(Of PelbeVel.vmInfrastructureHost) Implements ISyslogServerManager.vm_getInfrastructureHostsByVirtualInfrastructureID
        Try
            Return mdDefaults.ServerDBlog.vmgetInfrastructureHostsByVirtualInfrastructureID(vmInfrastructureID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#Region " Redfish functions "
    ''' <summary>
    ''' Reads one Redfish URI from the device with its Redfish credential; the credential's
    ''' AuthProtocol picks HTTP or HTTPS as in HWInventory_DMTF_Redfish. An unknown DeviceID, a
    ''' missing credential or any failure returns Nothing.
    ''' </summary>
    Public Function Redfish_GetRedfishJsonData(DeviceID As String, RedfishUri As String) As RedfishApiStandardClasses.RedFishData Implements ISyslogServerManager.Redfish_GetRedfishJsonData
        Try
            Dim _Device As PelbeVel.DeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
            If Not IsNothing(_Device) AndAlso Not IsNothing(_Device.CredentialRedfish) Then
                Dim Cred As PelbeVel.DeviceCredential = _Device.CredentialRedfish
                Dim RestApi As RedFishApiStandard.RedfishApiClass = Nothing
                ' An AuthProtocol other than the two matched values leaves RestApi as Nothing. The
                ' following call then throws, and the Catch returns Nothing.
                Select Case Cred.AuthProtocol
                    Case "HTTP"
                        ' The endpoint is built as IPAddress, a colon, then the credential's Port.
                        ' The credential's Timeout is passed along with the username and password.
                        RestApi = New RedFishApiStandard.RedfishApiClass(_Device.IPAddress & ":" & Cred.Port, Cred.Username, Cred.Password,
                                        RedFishApiStandard.RedfishApiClass.HTTPProtocol.http, Cred.Timeout, False)
                    Case "HTTPS"
                        RestApi = New RedFishApiStandard.RedfishApiClass(_Device.IPAddress & ":" & Cred.Port, Cred.Username, Cred.Password,
                                        RedFishApiStandard.RedfishApiClass.HTTPProtocol.https, Cred.Timeout, False)
                End Select
                Return RestApi.getRedfishJsonData(RedfishUri)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The three functions below resolve the DeviceID to the device's address and Redfish
    ''' credential and hand on to HWInventory_DMTF_Redfish, which answers a failed result rather
    ''' than Nothing. An unknown DeviceID returns Nothing.
    ''' </summary>
    Public Function Redfish_DiscoverRootService(DeviceID As String) As RedfishApiStandardClasses.RedfishRootserviceResult Implements ISyslogServerManager.Redfish_DiscoverRootService
        Try
            Dim _Device As PelbeVel.DeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
            If Not IsNothing(_Device) Then
                ' Unlike Redfish_GetRedfishJsonData, this does not check that CredentialRedfish is
                ' set. A Nothing credential is handed on for the helper to deal with.
                Return HWInventory_DMTF_Redfish.Redfish_GetRootService(_Device.IPAddress, _Device.CredentialRedfish)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Takes a RootService supplied by the caller, such as one obtained through the root-service
    ''' discovery above. It is passed through unchanged with the device's address and credential.
    ''' </summary>
    Public Function Redfish_GetChassisList(DeviceID As String, Root As RedfishApiStandardClasses.RootService) As RedfishApiStandardClasses.RedfishChassisListResult Implements ISyslogServerManager.Redfish_GetChassisList
        Try
            Dim _Device As PelbeVel.DeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
            If Not IsNothing(_Device) Then
                Return HWInventory_DMTF_Redfish.Redfish_GetChassisAsList(_Device.IPAddress, _Device.CredentialRedfish, Root)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one chassis by its URI using the device's address and Redfish credential. As with the
    ''' other two, an exception becomes Nothing here.
    ''' </summary>
    Public Function Redfish_GetChassisByChassisURI(DeviceID As String, ChassisURI As String) As RedfishApiStandardClasses.RedfishChassisResult Implements ISyslogServerManager.Redfish_GetChassisByChassisURI
        Try
            Dim _Device As PelbeVel.DeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
            If Not IsNothing(_Device) Then
                Return HWInventory_DMTF_Redfish.Redfish_GetChassisByChassisURI(_Device.IPAddress, _Device.CredentialRedfish, ChassisURI)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region

End Class
