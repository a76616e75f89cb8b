' Exposes the virtual-infrastructure operations of the ISyslogServerManager contract as thin
' pass-through methods on CustomerManager. Stored records that link hypervisor hosts and guest
' devices to device IDs are read and written through ServerDBlog. Live actions go through
' VirtualInfrastructureConnections, keyed by an infrastructure ID plus an instance UUID, host UUID
' or MoRef; these cover power state, guest files, directories, processes, services, snapshots and
' host health. No method here keeps state of its own or needs calls in a set order. Every body is
' a Try/Catch that turns any exception into a default result: Nothing for object and list returns,
' False for Boolean ones. Because the class derives from MarshalByRefObject, these calls can
' arrive through a proxy from another application domain or process, and the Catch keeps
' exceptions from crossing back to that caller.
Imports System.IO
Imports System.Management
Imports PelbeVel
Imports PelbeVel.clsGeneral
Imports FGSchedule
Imports FGServerCommGeneral
Imports SNMPInfo
Imports MySQLClass
Imports Renci.SshNet
Imports System.Management.Automation
Imports NSPIXActions
Imports Newtonsoft.Json
Imports VMware.Vim
Imports FGReport
Imports WMI
Imports System.Collections.Concurrent
Imports NSMSTeams
Imports RestSharp
Imports FGAlerter
Imports NSslackClient

Partial Class CustomerManager
Inherits MarshalByRefObject 
    Implements PelbeVel.ISyslogServerManager

#Region "VM Infrastructure"
    ''' <summary>
    ''' Looks up the stored host record for a device ID in the database layer. Nothing comes back
    ''' both when ServerDBlog returns Nothing and when it throws, so callers cannot tell a missing
    ''' record from a failed query.
    ''' </summary>
    Public Function vm_getInfrastructureHostByDeviceID(DeviceID As String) As PelbeVel.vmInfrastructureHost Implements ISyslogServerManager.vm_getInfrastructureHostByDeviceID
        Try
            Return ServerDBlog.vmgetInfrastructureHostByDeviceID(DeviceID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the stored datastore list for one infrastructure. On an exception the result is
    ''' Nothing, not an empty list, so a caller doing For Each over it must check for Nothing first
    ''' or it will hit a NullReferenceException.
    ''' </summary>
    Public Function vm_getInfrastructureDatastoresByVirtualInfrastructureID(vmInfrastructureID As String) As List(Of PelbeVel.vmInfrastructureDatastore) Implements ISyslogServerManager.vm_getInfrastructureDatastoresByVirtualInfrastructureID
        Try
            Return ServerDBlog.vmgetInfrastructureDatastoresByVirtualInfrastructureID(vmInfrastructureID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function vm_getInfrastructureDatastoreByVirtualInfrastructureIDAndMoref(vmInfrastructureID As String, DatastoreMoref As String) As PelbeVel.vmInfrastructureDatastore Implements ISyslogServerManager.vm_getInfrastructureDatastoreByVirtualInfrastructureIDAndMoref
        Try
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Unlike the datastore list above, networks come from the live connection layer rather than
    ''' ServerDBlog, so the result depends on the hypervisor being reachable when the call is made;
    ''' any failure yields Nothing.
    ''' </summary>
    Public Function vm_getInfrastructureNetworksByVirtualInfrastructureID(vmInfrastructureID As String) As List(Of PelbeVel.vmNetwork) Implements ISyslogServerManager.vm_getInfrastructureNetworksByVirtualInfrastructureID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_DiscoverNetworksFromConnection(vmInfrastructureID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Collects guest snapshot information for a whole infrastructure through its connection; the
    ''' per-guest variant further down takes an instance UUID as well. A thrown exception gives
    ''' Nothing instead of a partial list.
    ''' </summary>
    Public Function vm_getInfrastructureGuestSnapshotsByVirtualInfrastructureID(vmInfrastructureID As String) As List(Of PelbeVel.vmSnapshotInfo) Implements ISyslogServerManager.vm_getInfrastructureGuestSnapshotsByVirtualInfrastructureID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_DiscoverGuestSnapshotsFromConnection(vmInfrastructureID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the mapping row found by DeviceID with the given instance UUID, infrastructure ID
    ''' and credential ID. False is returned both when ServerDBlog reports no update and when it
    ''' throws.
    ''' </summary>
    Public Function vm_UpdateInfrastructureDevice(ByVal DeviceID As String, InstanceUUID As String, vmInfrastructureID As String, CredentialID As String) As Boolean Implements ISyslogServerManager.vm_UpdateInfrastructureDevice
        Try
            Return ServerDBlog.vmUpdatevmInfrastructureDeviceByDeviceID(DeviceID, InstanceUUID, vmInfrastructureID, CredentialID)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The row to update is found by the instance UUID and infrastructure ID carried inside
    ''' vDevice, so those two fields must already be set on the object; the database result is
    ''' passed through, with False on any exception.
    ''' </summary>
    Public Function vm_UpdatevmInfrastructureDeviceByInstanceUUIDAndInfrastructureID(vDevice As vmInfrastructureDevice) As Boolean Implements ISyslogServerManager.vm_UpdatevmInfrastructureDeviceByInstanceUUIDAndInfrastructureID
        Try
            Return ServerDBlog.vmUpdatevmInfrastructureDeviceByInstanceUUIDAndInfrastructureID(vDevice)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Host counterpart of the device update above: the key fields are read from vHost itself. An
    ''' exception and an unsuccessful update both give False.
    ''' </summary>
    Public Function vm_UpdatevmInfrastructureHostByInstanceUUIDAndInfrastructureID(vHost As vmInfrastructureHost) As Boolean Implements ISyslogServerManager.vm_UpdatevmInfrastructureHostByInstanceUUIDAndInfrastructureID
        Try
            Return ServerDBlog.vmUpdatevmInfrastructureHostByInstanceUUIDAndInfrastructureID(vHost)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Unlike the device check below, this returns a plain Boolean, so an exception reads the same
    ''' as "not mapped".
    ''' </summary>
    Public Function vm_checkIfInfrastructureHostIsMappedByInstanceUUID(ByVal InstanceUUID As String) As Boolean Implements ISyslogServerManager.vm_checkIfInfrastructureHostIsMappedByInstanceUUID
        Try
            Return ServerDBlog.vmcheckIfInfrastructureHostIsMappedByInstanceUUID(InstanceUUID)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns a VMActionResult built by ServerDBlog. On an exception it is Nothing, so callers
    ''' must test for Nothing before reading any member.
    ''' </summary>
    Public Function vm_checkIfInfrastructureDeviceIsMappedByInstanceUUID(ByVal InstanceUUID As String) As VMActionResult Implements ISyslogServerManager.vm_checkIfInfrastructureDeviceIsMappedByInstanceUUID
        Try
            Return ServerDBlog.vmcheckIfInfrastructureDeviceIsMappedByInstanceUUID(InstanceUUID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Existence check by instance UUID, separate from the mapping check above; the same
    ''' Nothing-on-exception rule applies to the VMActionResult.
    ''' </summary>
    Public Function vm_checkIfExistInfrastructureDeviceByInstanceUUID(ByVal InstanceUUID As String) As VMActionResult Implements ISyslogServerManager.vm_checkIfExistInfrastructureDeviceByInstanceUUID
        Try
            Return ServerDBlog.vmcheckIfExistInfrastructureDeviceByInstanceUUID(InstanceUUID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same existence check as above but keyed by device ID instead of instance UUID; Nothing if
    ''' ServerDBlog throws.
    ''' </summary>
    Public Function vm_checkIfExistInfrastructureDeviceByDeviceID(ByVal DeviceID As String) As VMActionResult Implements ISyslogServerManager.vm_checkIfExistInfrastructureDeviceByDeviceID
        Try
            Return ServerDBlog.vmcheckIfExistInfrastructureDeviceByDeviceID(DeviceID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Host existence by instance UUID, returned as a VMActionResult; compare the Boolean form
    ''' keyed by device ID that follows.
    ''' </summary>
    Public Function vm_checkIfExistInfrastructureHostByInstanceUUID(ByVal InstanceUUID As String) As VMActionResult Implements ISyslogServerManager.vm_checkIfExistInfrastructureHostByInstanceUUID
        Try
            Return ServerDBlog.vmcheckIfExistInfrastructureHostByInstanceUUID(InstanceUUID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Boolean form of the host existence check: False covers both "no host for this device ID" and
    ''' a thrown exception.
    ''' </summary>
    Public Function vm_checkIfExistInfrastructureHostByDeviceID(ByVal DeviceID As String) As Boolean Implements ISyslogServerManager.vm_checkIfExistInfrastructureHostByDeviceID
        Try
            Return ServerDBlog.vmcheckIfExistInfrastructureHostByDeviceID(DeviceID)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Stores the link between the host described by vmHostDevice and a device ID through
    ''' ServerDBlog; False if it throws.
    ''' </summary>
    Public Function vm_MapInfrastructureHostToDeviceID(vmHostDevice As vmInfrastructureHost) As Boolean Implements ISyslogServerManager.vm_MapInfrastructureHostToDeviceID
        Try
            Return ServerDBlog.vmMapInfrastructureHostToDeviceID(vmHostDevice)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Device counterpart of the host mapping call above; the whole vmInfrastructureDevice object
    ''' is handed on and the database layer's Boolean is returned.
    ''' </summary>
    Public Function vm_MapInfrastructureDeviceToDeviceID(vmDevice As vmInfrastructureDevice) As Boolean Implements ISyslogServerManager.vm_MapInfrastructureDeviceToDeviceID
        Try
            Return ServerDBlog.vmMapvmInfrastructureDeviceToDeviceID(vmDevice)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes the device-to-device-ID link for the given device record; the undo of the mapping
    ''' call above, returning False on any exception.
    ''' </summary>
    Public Function vm_RemoveMappingFromInfrastructureDevice(vmdevice As vmInfrastructureDevice) As Boolean Implements ISyslogServerManager.vm_RemoveMappingFromInfrastructureDevice
        Try
            Return ServerDBlog.vmRemoveMappingvmInfrastructureDevice(vmdevice)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Host counterpart of the mapping removal above, with the same False-on-exception rule.
    ''' </summary>
    Public Function vm_RemoveMappingFromInfrastructureHost(vmHost As vmInfrastructureHost) As Boolean Implements ISyslogServerManager.vm_RemoveMappingFromInfrastructureHost
        Try
            Return ServerDBlog.vmRemoveMappingvmInfrastructureHost(vmHost)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies the listed guest files into DownloadPath using the guest credential. The Catch is
    ''' empty, so on an exception the function falls through and returns the default value of
    ''' VMActionResult.
    ''' </summary>
    Public Function vm_DownloadFilesFromGuestByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal DownloadFiles As List(Of String), ByVal DownloadPath As String, ByVal Credential As PelbeVel.DeviceCredential) As VMActionResult Implements ISyslogServerManager.vm_DownloadFilesFromGuestByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_DownloadFilesFromGuestByInstanceUUID(vmInfrastructureID, InstanceUUID, DownloadFiles, DownloadPath, Credential)
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Lists files under FilePath inside the guest. The Catch has no Return, so an exception makes
    ''' the function return Nothing for the list.
    ''' </summary>
    Public Function vm_getFileListInGuestByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal Credential As PelbeVel.DeviceCredential, ByVal FilePath As String) As List(Of String) Implements ISyslogServerManager.vm_getFileListInGuestByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_getFileListInGuestByInstanceUUID(vmInfrastructureID, InstanceUUID, Credential, FilePath)
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Sends local files to PathInGuest inside the guest; as with the download, an exception leaves
    ''' the default VMActionResult as the result.
    ''' </summary>
    Public Function vm_UploadFilesToGuestByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal Files As List(Of String), ByVal PathInGuest As String, ByVal Credential As PelbeVel.DeviceCredential) As VMActionResult Implements ISyslogServerManager.vm_UploadFilesToGuestByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_UploadFilesToGuestByInstanceUUID(vmInfrastructureID, InstanceUUID, Files, PathInGuest, Credential)
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Power actions need only the infrastructure ID and instance UUID, not a guest credential,
    ''' unlike the file and process operations below. False covers both a refused action and an
    ''' exception.
    ''' </summary>
    Public Function vm_PowerOnvmGuestByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String) As Boolean Implements ISyslogServerManager.vm_PowerOnvmGuestByInstanceUUID
        Try

            Return VirtualInfrastructureConnections.vmInfrastructure_PowerOnvmGuest(vmInfrastructureID, InstanceUUID)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Passes the connection layer's Boolean straight back; an exception also yields False.
    ''' </summary>
    Public Function vm_PowerOffvmGuestByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String) As Boolean Implements ISyslogServerManager.vm_PowerOffvmGuestByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_PowerOffvmGuest(vmInfrastructureID, InstanceUUID)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same shape as the power on and power off wrappers: the connection layer's Boolean, or False
    ''' if it throws.
    ''' </summary>
    Public Function vm_SuspendvmGuestByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String) As Boolean Implements ISyslogServerManager.vm_SuspendvmGuestByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_SuspendvmGuest(vmInfrastructureID, InstanceUUID)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Kept separate from power off, since it calls a different connection-layer method. Any
    ''' exception becomes False.
    ''' </summary>
    Public Function vm_ShutdownvmGuestByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String) As Boolean Implements ISyslogServerManager.vm_ShutdownvmGuestByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_ShutdownvmGuest(vmInfrastructureID, InstanceUUID)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Restart goes to its own connection-layer method; an exception gives False like the other
    ''' power actions.
    ''' </summary>
    Public Function vm_RestartvmGuestByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String) As Boolean Implements ISyslogServerManager.vm_RestartvmGuestByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_RestartvmGuest(vmInfrastructureID, InstanceUUID)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the guest's state object from the live connection; Nothing if the lookup throws.
    ''' </summary>
    Public Function vm_getvmGuestInfoStateByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String) As vmGuestInfoState Implements ISyslogServerManager.vm_getvmGuestInfoStateByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_getvmGuestInfoStateByInstanceUUID(vmInfrastructureID, InstanceUUID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Fetches the full guest object for the instance UUID from the connection layer; Nothing on
    ''' any exception.
    ''' </summary>
    Public Function vm_getvmGuestByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String) As vmGuest Implements ISyslogServerManager.vm_getvmGuestByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_getvmGuestByInstanceUUID(vmInfrastructureID, InstanceUUID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Per-guest snapshot query; the public name has no underscore after vm, unlike its neighbours,
    ''' and callers must use it as written. It returns a list, Nothing if the connection layer
    ''' throws.
    ''' </summary>
    Public Function vmgetCurrentSnapshotInfoByInstanceUUID(InfrastructureID As String, InstanceUUID As String) As List(Of vmSnapshotInfo) Implements ISyslogServerManager.vmgetCurrentSnapshotInfoByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_getCurrentSnapshotInfoByInstanceUUID(InfrastructureID, InstanceUUID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Resolves the host that runs the guest with this instance UUID.
    ''' </summary>
    Public Function vm_getvmHostByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String) As vmHost Implements ISyslogServerManager.vm_getvmHostByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_getvmHostByInstanceUUID(vmInfrastructureID, InstanceUUID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same result type as the lookup by guest above, but keyed directly by the host's MoRef;
    ''' Nothing on any exception.
    ''' </summary>
    Public Function vm_getvmHostByMoRef(vmInfrastructureID As String, ByVal MoRef As String) As vmHost Implements ISyslogServerManager.vm_getvmHostByMoRef
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_getvmHostByMoRef(vmInfrastructureID, MoRef)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Guest directory operations need a DeviceCredential for the guest operating system as well as
    ''' the instance UUID. The VMActionResult is Nothing if the call throws.
    ''' </summary>
    Public Function vm_checkIfDirExistInvmGuestByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal Dir As String, ByVal Credential As PelbeVel.DeviceCredential) As VMActionResult Implements ISyslogServerManager.vm_checkIfDirExistInvmGuestByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_CheckIfDirectoryExistInvmGuest(vmInfrastructureID, InstanceUUID, Dir, Credential)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' CreateParentDirectories is passed through unchanged to decide whether missing parent folders
    ''' of DirectoryPath are created too; the connection layer's VMActionResult is returned as is.
    ''' </summary>
    Public Function vm_createDirectoryInvmGuestByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal DirectoryPath As String, ByVal CreateParentDirectories As Boolean, ByVal Credential As PelbeVel.DeviceCredential) As VMActionResult Implements ISyslogServerManager.vm_createDirectoryInvmGuestByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_CreateDirectoryInvmGuest(vmInfrastructureID, InstanceUUID, DirectoryPath, CreateParentDirectories, Credential)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' DeleteRecursive is handed on unchanged to the connection layer; Nothing on any exception.
    ''' </summary>
    Public Function vm_deleteDirectoryInvmGuestByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal DirectoryPath As String, ByVal DeleteRecursive As Boolean, ByVal Credential As PelbeVel.DeviceCredential) As VMActionResult Implements ISyslogServerManager.vm_deleteDirectoryInvmGuestByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_DeleteDirectoryInvmGuest(vmInfrastructureID, InstanceUUID, DirectoryPath, DeleteRecursive, Credential)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The parameter named Dir is passed on as the path of the file to test for, not a directory.
    ''' </summary>
    Public Function vm_checkIfFileExistInvmGuestByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal Dir As String, ByVal Credential As PelbeVel.DeviceCredential) As VMActionResult Implements ISyslogServerManager.vm_checkIfFileExistInvmGuestByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_CheckIfFileExistInvmGuest(vmInfrastructureID, InstanceUUID, Dir, Credential)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Deletes a single file at FilePath in the guest using the given credential; Nothing if the
    ''' call throws.
    ''' </summary>
    Public Function vm_DeleteFileInvmGuestByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal FilePath As String, ByVal Credential As PelbeVel.DeviceCredential) As VMActionResult Implements ISyslogServerManager.vm_DeleteFileInvmGuestByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_DeleteFileInvmGuest(vmInfrastructureID, InstanceUUID, FilePath, Credential)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Unlike the list-based upload above, this takes a single ServerPath on the server side.
    ''' </summary>
    Public Function vm_UploadFilesToVirtualMachineFromServerByInstanceUUID(vmInfrastructureID As String, ByVal vmInstanceUUID As String, ByVal ServerPath As String, ByVal PathInGuest As String, ByVal Credential As PelbeVel.DeviceCredential) As VMActionResult Implements ISyslogServerManager.vm_UploadFilesToVirtualMachineFromServerByInstanceUUID
        Try
            ' Records the instance UUID and both paths through the error-message channel before
            ' every upload attempt, not only when it fails. The credential is not included in the
            ' text.
            ServerDBlog.SendErrorMessage("vmUploadFilesToVirtualMachineFromServerByInstanceUUID", "InstanUUID=" & vmInstanceUUID & " ServerPAth=" & ServerPath & " PathInGuest=" & PathInGuest)
            Return VirtualInfrastructureConnections.vmInfrastructure_UploadFilesToVirtualMachineFromServerByInstanceUUID(vmInfrastructureID, vmInstanceUUID, ServerPath, PathInGuest, Credential)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Starts the named Windows service in the guest through the connection layer; Nothing if that
    ''' throws.
    ''' </summary>
    Public Function vm_StartWindowsServiceInvmGuestByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal WindowsServiceName As String, ByVal Credential As PelbeVel.DeviceCredential) As VMActionResult Implements ISyslogServerManager.vm_StartWindowsServiceInvmGuestByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_StartWindowsServiceInvmGuest(vmInfrastructureID, InstanceUUID, WindowsServiceName, Credential)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Mirror of the start call above, with the same arguments and the same Nothing-on-exception
    ''' rule.
    ''' </summary>
    Public Function vm_StopWindowsServiceInvmGuestByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal WindowsServiceName As String, ByVal Credential As PelbeVel.DeviceCredential) As VMActionResult Implements ISyslogServerManager.vm_StopWindowsServiceInvmGuestByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_StopWindowsServiceInvmGuest(vmInfrastructureID, InstanceUUID, WindowsServiceName, Credential)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Path, Arguments and WorkingDirectory are handed on unchanged along with the guest
    ''' credential; the VMActionResult from the connection layer is returned.
    ''' </summary>
    Public Function vm_RunProcessInGuestByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal Credential As Global.PelbeVel.DeviceCredential, ByVal Path As String, ByVal Arguments As String, ByVal WorkingDirectory As String) As VMActionResult Implements ISyslogServerManager.vm_RunProcessInGuestByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_RunProcessInGuestByInstanceUUID(vmInfrastructureID, InstanceUUID, Credential, Path, Arguments, WorkingDirectory)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Takes the same path, arguments and working directory as the run call above, so a caller can
    ''' pass the values it used to start the process.
    ''' </summary>
    Public Function vm_StopProcessInGuestByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal Credential As Global.PelbeVel.DeviceCredential, ByVal Path As String, ByVal Arguments As String, ByVal WorkingDirectory As String) As VMActionResult Implements ISyslogServerManager.vm_StopProcessInGuestByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_StopProcessInGuestByInstanceUUID(vmInfrastructureID, InstanceUUID, Credential, Path, Arguments, WorkingDirectory)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the running processes in the guest as a list, or Nothing if the connection layer
    ''' throws, so check for Nothing before iterating.
    ''' </summary>
    Public Function vm_getAllRunningProcessesInGuestByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal Credential As PelbeVel.DeviceCredential) As List(Of vmProcessInfo) Implements ISyslogServerManager.vm_getAllRunningProcessesInGuestByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_getAllRunningProcessesInvmGuestByInstanceUUID(vmInfrastructureID, InstanceUUID, Credential)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Checks for a running process by name in the guest; the match itself is done in the
    ''' connection layer.
    ''' </summary>
    Public Function vm_checkIfExistRunningProcessInguestByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal Credential As PelbeVel.DeviceCredential, ByVal ProcessName As String) As VMActionResult Implements ISyslogServerManager.vm_checkIfExistRunningProcessInguestByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_checkIfExistRunningProcessInvmGuestByInstanceUUID(vmInfrastructureID, InstanceUUID, Credential, ProcessName)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' ID-based form of the check above; ProcessID is Int64 and is handed on unchanged.
    ''' </summary>
    Public Function vm_checkIfExistRunningProcessIDInguestByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String, ByVal Credential As PelbeVel.DeviceCredential, ByVal ProcessID As Int64) As VMActionResult Implements ISyslogServerManager.vm_checkIfExistRunningProcessIDInguestByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_checkIfExistRunningProcessIDInvmGuestByInstanceUUID(vmInfrastructureID, InstanceUUID, Credential, ProcessID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the guest family wrapped in a VMActionResult; needs no guest credential, only the
    ''' infrastructure ID and instance UUID.
    ''' </summary>
    Public Function vm_getvmGuestFamilyByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String) As VMActionResult Implements ISyslogServerManager.vm_getvmGuestFamilyByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_getvmGuestFamilyByInstanceUUID(vmInfrastructureID, InstanceUUID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Host health calls are keyed by the host UUID rather than a guest instance UUID. The sensor
    ''' list is Nothing if the connection layer throws.
    ''' </summary>
    Public Function vm_getvmHostHardwareHealthSensorsByHostUUID(vmInfrastructureID As String, ByVal HostUUID As String) As List(Of vmHostHardwareHealthSensor) Implements ISyslogServerManager.vm_getvmHostHardwareHealthSensorsByHostUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_getvmHostHardwareHealthSensorsByHostUUID(vmInfrastructureID, HostUUID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Overall hardware health of the host, obtained from a differently named connection method
    ''' than this public wrapper.
    ''' </summary>
    Public Function vm_getvmHostHardwareHealthStatusByHostUUID(vmInfrastructureID As String, ByVal HostUUID As String) As VMActionResult Implements ISyslogServerManager.vm_getvmHostHardwareHealthStatusByHostUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_getvmHostHardwareHealthByHostUUID(vmInfrastructureID, HostUUID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The Catch is empty, so if the connection layer throws, the function returns the default
    ''' value of VMActionResult.
    ''' </summary>
    Public Function vm_RemoveMarkForDeleteByInstanceUUID(vmInfrastructureID As String, ByVal InstanceUUID As String) As VMActionResult Implements ISyslogServerManager.vm_RemoveMarkForDeleteByInstanceUUID
        Try
            Return VirtualInfrastructureConnections.vmInfrastructure_RemoveMarkForDelete(vmInfrastructureID, InstanceUUID)
        Catch ex As Exception

        End Try
    End Function


#End Region

End Class
