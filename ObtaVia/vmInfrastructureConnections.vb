''' <summary>
''' Keeps an in-memory list of virtual infrastructure connections, keyed by infrastructure ID, and
''' routes requests for one infrastructure to the agent of the matching entry. Entries are added,
''' replaced and removed here, and each add or update calls InitialiseConnection on the entry. The
''' discovery methods run the agent's list queries on a task and wait for the result, then stamp the
''' requested infrastructure ID onto each returned item. The resource methods take those lists and
''' insert or update them in the server database through mdDefaults.ServerDBlog. Database checks and
''' live existence checks share one convention: Status True means the check ran, and StatusText
''' "TRUE" or "FALSE" carries the answer. The remaining methods forward a single guest or host
''' operation to the matching agent, and they return Nothing, False, 0 or a Status False result when
''' the ID or UUID is missing or an exception is caught.
''' </summary>
Public Class vmInfrastructureConnections
    ''' <summary>
    ''' Holds every registered connection. Each lookup below scans this list in order and acts on
    ''' the first entry whose Infrastructure.vmInfrastructureID matches. AddConnection compares IDs
    ''' exactly, so "LabA" and "laba" can both be registered. The case-insensitive lookups then
    ''' always reach the one added first.
    ''' </summary>
    Public vmInfrastructureConnectionList As List(Of vmInfrastructureConnection)


    Public Sub New()
        ' Starting with an empty list lets Count and the scans work on a fresh instance without a
        ' Nothing check.
        vmInfrastructureConnectionList = New List(Of vmInfrastructureConnection)
    End Sub
    ''' <summary>
    ''' Number of registered entries, counted whether or not their ConnectionState is True.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return vmInfrastructureConnectionList.Count()
        End Get
    End Property

    ''' <summary>
    ''' Reports the ConnectionState of the first entry whose ID equals the argument exactly, with no
    ''' ToLower as the discovery methods use. An unknown ID and an exception caught during the scan
    ''' both give False. A False result therefore cannot tell a disconnected entry from a missing
    ''' one.
    ''' </summary>
    Public Function getVirtualInfrastructureState(vmInfrastructureID As String) As Boolean
        Try
            For Each vmi In vmInfrastructureConnectionList
                If vmi.Infrastructure.vmInfrastructureID = vmInfrastructureID Then
                    Return vmi.ConnectionState
                End If
            Next

        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Re-runs InitialiseConnection on an entry that is already registered and passes its
    ''' VMActionResult straight back. A null or empty ID and an unknown ID each return Status False
    ''' with their own text. An exception is folded into Status False with its message.
    ''' </summary>
    Public Function connectVirtualInfrastructureConnection(ByVal vmInfrastructureID As String) As PelbeVel.VMActionResult
        Dim vmResult As New PelbeVel.VMActionResult
        Try
            If String.IsNullOrEmpty(vmInfrastructureID) Then
                vmResult.Status = False
                vmResult.StatusText = "Missing vmInfrastructureID"
                Return vmResult
            End If
            ' Uses the exact-match lookup, so an ID that differs from the registered one only in
            ' case is reported as not found here.
            Dim vmIConnection As vmInfrastructureConnection = getVirtualInfrastructureConnectionByID(vmInfrastructureID)
            If Not IsNothing(vmIConnection) Then
                Return vmIConnection.InitialiseConnection()
            End If
            vmResult.Status = False
            vmResult.StatusText = "Could not get Virtual Infrastructure Connection by ID"
        Catch ex As Exception
            vmResult.Status = False
            vmResult.StatusText = "Error in connectVirtualInfrastructureConnection : " & ex.Message.ToString
        End Try

        Return vmResult
    End Function

    ''' <summary>
    ''' Builds a list with one info object per entry, taking the configuration, ConnectionState and
    ''' ID from each. With no entries the list is empty. If an exception stops the loop midway, the
    ''' Catch returns the entries built so far.
    ''' </summary>
    Public Function getVirtualInfrastructureConnections() As List(Of PelbeVel.vmInfrastructureConnectionInfo)
        Dim vmConnectionsList As New List(Of PelbeVel.vmInfrastructureConnectionInfo)
        Try

            For Each vmConnection In vmInfrastructureConnectionList
                Dim vmConnectiondata As New PelbeVel.vmInfrastructureConnectionInfo
                vmConnectiondata.Configuration = vmConnection.Infrastructure
                vmConnectiondata.ConnectionState = vmConnection.ConnectionState
                vmConnectiondata.vmInfrastructureID = vmConnection.Infrastructure.vmInfrastructureID
                vmConnectionsList.Add(vmConnectiondata)
            Next
            Return vmConnectionsList
        Catch ex As Exception
            Return vmConnectionsList
        Finally
            ' Finally runs after the Return value has already been taken, so setting the local to
            ' Nothing here does not change the list the caller receives.
            If Not IsNothing(vmConnectionsList) Then
                vmConnectionsList = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Registers a connection unless another entry already holds the same ID under exact
    ''' comparison, then calls InitialiseConnection. The result of InitialiseConnection is not
    ''' checked, so True means only that the entry was added; a duplicate returns False. A Nothing
    ''' argument reaches End Function without a Return and yields the Boolean default False.
    ''' </summary>
    Public Function AddConnection(ByVal vmConnection As vmInfrastructureConnection) As Boolean
        Try
            If Not IsNothing(vmConnection) Then
                If Not checkIfInfrastructureIDExist(vmConnection.Infrastructure.vmInfrastructureID) Then
                    ' The entry is added before InitialiseConnection runs. If that call throws,
                    ' the Catch returns False while the entry stays in the list.
                    vmInfrastructureConnectionList.Add(vmConnection)
                    vmConnection.InitialiseConnection()
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the first entry with exactly this ID, disconnecting its agent first when
    ''' ConnectionState is True. A null or empty ID, an unknown ID or an exception each return
    ''' False.
    ''' </summary>
    Public Function RemoveConnection(ByVal vmInfrastructureID As String) As Boolean
        Try
            If Not String.IsNullOrEmpty(vmInfrastructureID) Then
                ' The loop runs over a ToList copy because removing from
                ' vmInfrastructureConnectionList while enumerating that same list makes the
                ' enumerator throw on its next step.
                For Each vmConnection In vmInfrastructureConnectionList.ToList()
                    If vmConnection.Infrastructure.vmInfrastructureID = vmInfrastructureID Then
                        If vmConnection.ConnectionState Then
                            ' Disconnect runs before removal, while the agent is still reachable
                            ' through the entry. If Disconnect throws, the Catch returns False and
                            ' the entry is not removed.
                            vmConnection.vmAgent.Disconnect()
                        End If
                        If vmInfrastructureConnectionList.Remove(vmConnection) Then
                            Return True
                        Else
                            Return False
                        End If

                    End If
                Next

            End If
        Catch ex As Exception
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Replaces the configuration of the first entry whose ID equals
    ''' Configuration.vmInfrastructureID, then reconnects it with InitialiseConnection. The ID is
    ''' the lookup key, so an update cannot rename an entry. A Configuration with an unknown ID
    ''' returns False and adds nothing. A Nothing Configuration also returns False.
    ''' </summary>
    Public Function UpdateConnection(ByVal Configuration As PelbeVel.vmInfrastructureConfiguration) As Boolean
        Try
            If Not IsNothing(Configuration) Then
                For Each vmConnection In vmInfrastructureConnectionList
                    If vmConnection.Infrastructure.vmInfrastructureID = Configuration.vmInfrastructureID Then
                        vmConnection.Infrastructure = Configuration
                        ' The result of InitialiseConnection is ignored, so True says only that
                        ' the configuration was replaced, not that the new connection came up.
                        vmConnection.InitialiseConnection()
                        Return True
                    End If
                Next
            End If

        Catch ex As Exception
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Exact-match lookup used by connectVirtualInfrastructureConnection. It returns Nothing for a
    ''' null or empty ID, an unknown ID or an exception, so callers test the result for Nothing
    ''' before using it.
    ''' </summary>
    Public Function getVirtualInfrastructureConnectionByID(vmInfrastructureID As String) As vmInfrastructureConnection
        Try
            If Not String.IsNullOrEmpty(vmInfrastructureID) Then
                For Each vmConnection In vmInfrastructureConnectionList
                    If vmConnection.Infrastructure.vmInfrastructureID = vmInfrastructureID Then
                        Return vmConnection
                    End If

                Next

            End If
        Catch ex As Exception
            Return Nothing

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Duplicate check used by AddConnection. The comparison is exact, so "LabA" and "laba" count
    ''' as different IDs here, even though the discovery and guest methods treat them as the same.
    ''' An exception is reported as False, which lets AddConnection go on to add the entry.
    ''' </summary>
    Public Function checkIfInfrastructureIDExist(vmInfrastructureID As String) As Boolean
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID = vmInfrastructureID Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gets the guest list from the agent of the first entry whose ID matches case-insensitively,
    ''' passing VMState through (empty by default), and stamps the requested ID onto each guest that
    ''' is not Nothing. No matching entry, a Nothing list from the agent, or an exception each give
    ''' Nothing. The resource methods treat a Nothing result as a failed discovery.
    ''' </summary>
    Public Function vmInfrastructure_DiscoverVMsFromConnection(vmInfrastructureID As String, Optional VMState As String = "") As List(Of PelbeVel.vmGuest)
        Dim sVMState As String = VMState
        Dim vmGuests As New List(Of PelbeVel.vmGuest)
        Try

            For Each vmConnection In vmInfrastructureConnectionList
                ' Both sides are lowered, so an entry stored as "LabA" matches a request for
                ' "laba". A Nothing vmInfrastructureID argument throws on ToLower, and the Catch
                ' logs it and returns Nothing.
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    mdDefaults.ServerDBlog.SendErrorMessage("vmInfrastructure_DiscoverVMsFromConnection", "Found ID : " & vmInfrastructureID)
                    ' The agent call runs on a thread-pool task and Wait blocks until it finishes,
                    ' so the method stays synchronous for its callers. An exception from the agent
                    ' comes out of Wait wrapped in an AggregateException and is logged by the
                    ' Catch.
                    Dim bTask = Task.Run(Sub()
                                             vmGuests = vmConnection.vmAgent.getVMsByState(sVMState)
                                         End Sub)
                    bTask.Wait()
                    If Not IsNothing(vmGuests) Then
                        mdDefaults.ServerDBlog.SendErrorMessage("vmInfrastructure_DiscoverVMsFromConnection", "Found " & vmGuests.Count & " Virtual Devices")
                        For Each guest In vmGuests
                            If Not IsNothing(guest) Then
                                ' The requested ID, in the caller's casing, overwrites whatever ID
                                ' the agent set. The resource methods lower it again when they
                                ' build device records.
                                guest.vmInfrastructureID = vmInfrastructureID
                            End If
                        Next
                        Return vmGuests
                    Else
                        mdDefaults.ServerDBlog.SendErrorMessage("vmInfrastructure_DiscoverVMsFromConnection", "Did not find any Virtual Devices")
                        Return Nothing
                    End If

                End If
            Next
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("vmInfrastructure_DiscoverVMsFromConnection", "ID : " & vmInfrastructureID & " " & ex.Message.ToString)
            Return Nothing
        Finally
            ' Finally runs after the Return value has been captured, so releasing the local here
            ' does not change the list the caller receives.
            If Not IsNothing(vmGuests) Then
                vmGuests = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Syncs the stored guest device records with the live guest list. Each discovered guest is
    ''' inserted or updated by instance UUID, together with its NICs. Stored records whose guest no
    ''' longer exists are then marked for deletion. Add and update counts are appended to
    ''' DataString. Status is False when discovery returned Nothing or an exception stopped the
    ''' pass; otherwise it is True, even when some inserts, checks or updates were skipped.
    ''' </summary>
    Public Function vmInfrastructure_DiscoverVirtualDeviceResourcesConnection(vmInfrastructureID As String) As PelbeVel.VMActionResult

        Dim vmGuests As List(Of PelbeVel.vmGuest)
        Dim vmInfrastructureGuestDevices As List(Of PelbeVel.vmInfrastructureDevice)
        Dim intDeviceAddCount As Integer = 0
        Dim intDeviceUpdateCount As Integer = 0
        ' Counts guests whose database update returned False. This count is not written to
        ' DataString.
        Dim intDeviceDeviceRemoveCount As Integer = 0
        Dim vmResult As New PelbeVel.VMActionResult
        ' Becomes True only when guest discovery returns Nothing. The Catch returns on its own
        ' path without reading it.
        Dim bError As Boolean
        Try

            ' Called without VMState, so the agent receives an empty state filter.
            vmGuests = vmInfrastructure_DiscoverVMsFromConnection(vmInfrastructureID)
            If Not IsNothing(vmGuests) Then
                ' This count covers every guest returned, including any that the checks below
                ' later skip.
                vmResult.DataString.Add("Found " & vmGuests.Count & " Virtual Guests")
                For Each guest As PelbeVel.vmGuest In vmGuests
                    Dim vmInfrastructureDevice As New PelbeVel.vmInfrastructureDevice
                    ' A guest with a Nothing UUID or infrastructure ID throws in ToLower here.
                    ' The exception ends the whole pass in the Catch, which returns Status
                    ' False with the message.
                    vmInfrastructureDevice.vmInstanceUUID = guest.vmInstanceUUID.ToLower
                    ' The device record holds the lowered infrastructure ID, so a guest stamped
                    ' "LabA" is stored under "laba". The NIC records below get vmInfrastructureID
                    ' in the caller's casing.
                    vmInfrastructureDevice.vmInfrastructureID = guest.vmInfrastructureID.ToLower()
                    vmInfrastructureDevice.Name = guest.Name
                    ' A guest that reports no Hostname falls back to its Name, so the stored
                    ' Hostname is filled whenever Name is.
                    If IsNothing(guest.Hostname) Then
                        vmInfrastructureDevice.Hostname = guest.Name
                    Else
                        vmInfrastructureDevice.Hostname = guest.Hostname
                    End If

                    ' The remaining fields are copied from the guest as discovered, with
                    ' vmSnapshot stored as GuestSnapshots and GuestToolState stored as
                    ' GuestToolsState.
                    vmInfrastructureDevice.IPAddresses = guest.IPAddresses
                    vmInfrastructureDevice.PowerState = guest.PowerState
                    vmInfrastructureDevice.GuestState = guest.GuestState
                    vmInfrastructureDevice.GuestToolsState = guest.GuestToolState
                    vmInfrastructureDevice.GuestToolsVersion = guest.GuestToolsVersion
                    vmInfrastructureDevice.GuestSnapshots = guest.vmSnapshot
                    vmInfrastructureDevice.ConfiguredOS = guest.ConfiguredGuestOS
                    vmInfrastructureDevice.RunningOS = guest.RunningGuestOS
                    vmInfrastructureDevice.vmPath = guest.vmPath
                    vmInfrastructureDevice.GuestHWVersion = guest.GuestHWVersion
                    vmInfrastructureDevice.NumCPU = guest.NumCPU
                    vmInfrastructureDevice.MemoryMB = guest.MemoryMB

                    ' The existence check uses the guest's UUID as reported, not the lowered copy
                    ' that the record carries. Status True with StatusText "FALSE" leads to an
                    ' insert, and "TRUE" leads to an update. Status False, a Nothing result or any
                    ' other text leaves the guest untouched and uncounted.
                    Dim vmRes = mdDefaults.ServerDBlog.vmcheckIfExistInfrastructureDeviceByInstanceUUID(guest.vmInstanceUUID)
                    If Not IsNothing(vmRes) Then
                        If vmRes.Status Then
                            If vmRes.StatusText = "FALSE" Then
                                'Add 
                                mdDefaults.ServerDBlog.vmAddInfrastructureDevice(vmInfrastructureDevice)
                                ' NICs are handled after the device insert, and the guest is
                                ' counted as added whatever the insert returned.
                                If Not IsNothing(guest.Nics) Then
                                    For Each vmNic In guest.Nics
                                        ' Each NIC is stamped with the requested infrastructure ID
                                        ' and the guest's UUID before the check, so the insert or
                                        ' update writes it under that pair. NICs are matched by
                                        ' name within one guest, so two NICs with the same name
                                        ' end up in one record: the first is inserted and the
                                        ' second updates it.
                                        vmNic.vmInfrastructureID = vmInfrastructureID
                                        vmNic.vmInstanceUUID = guest.vmInstanceUUID
                                        ' Uses the same tri-state convention as the device check:
                                        ' "FALSE" inserts the NIC, "TRUE" updates it, and any
                                        ' other outcome skips it silently.
                                        Dim vmNicRes = mdDefaults.ServerDBlog.vmcheckIfExistInfrastructureDeviceGuestNicByNicName(vmInfrastructureID, vmNic.Name, guest.vmInstanceUUID)
                                        If Not IsNothing(vmNicRes) Then
                                            If vmNicRes.Status Then
                                                If vmNicRes.StatusText = "FALSE" Then
                                                    mdDefaults.ServerDBlog.vmAddInfrastructureDeviceGuestNic(vmNic)
                                                ElseIf vmNicRes.StatusText = "TRUE" Then
                                                    mdDefaults.ServerDBlog.vmUpdateInfrastructureDeviceGuestNic(vmNic)
                                                End If
                                            End If
                                        End If
                                    Next
                                End If

                                ' Counted once per guest, no matter how many NICs were written.
                                intDeviceAddCount += 1
                            ElseIf vmRes.StatusText = "TRUE" Then
                                'Update
                                If mdDefaults.ServerDBlog.vmUpdatevmInfrastructureDeviceByInstanceUUIDAndInfrastructureID(vmInfrastructureDevice) Then
                                    ' Only an update that returns True is counted and has its NICs
                                    ' synced. A False update skips the NICs and is counted as not
                                    ' updated.
                                    intDeviceUpdateCount += 1
                                    If Not IsNothing(guest.Nics) Then
                                        For Each vmNic In guest.Nics
                                            vmNic.vmInfrastructureID = vmInfrastructureID
                                            vmNic.vmInstanceUUID = guest.vmInstanceUUID
                                            Dim vmNicRes = mdDefaults.ServerDBlog.vmcheckIfExistInfrastructureDeviceGuestNicByNicName(vmInfrastructureID, vmNic.Name, guest.vmInstanceUUID)
                                            If Not IsNothing(vmNicRes) Then
                                                If vmNicRes.Status Then
                                                    If vmNicRes.StatusText = "FALSE" Then
                                                        mdDefaults.ServerDBlog.vmAddInfrastructureDeviceGuestNic(vmNic)
                                                    ElseIf vmNicRes.StatusText = "TRUE" Then
                                                        mdDefaults.ServerDBlog.vmUpdateInfrastructureDeviceGuestNic(vmNic)
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                Else
                                    ' A failed device update ends up in this counter.
                                    intDeviceDeviceRemoveCount += 1
                                End If
                            End If
                        End If
                    End If
                Next

                If Not IsNothing(vmGuests) Then
                    ' The stored records are read after the inserts and updates above, so guests
                    ' that were just added are in this list. Each one is checked live again, with
                    ' one agent query per stored record.
                    vmInfrastructureGuestDevices = mdDefaults.ServerDBlog.vmgetInfrastructureDevicesByVirtualInfrastructureID(vmInfrastructureID)
                    If Not IsNothing(vmInfrastructureGuestDevices) Then
                        ' With zero discovered guests the pass is skipped, so an empty live result
                        ' never leads to stored records being marked.
                        If vmGuests.Count > 0 Then
                            For Each vmif In vmInfrastructureGuestDevices
                                ' A record without an infrastructure ID or instance UUID is
                                ' skipped, and the records after it are still checked.
                                If String.IsNullOrEmpty(vmif.vmInfrastructureID) Then Continue For
                                If String.IsNullOrEmpty(vmif.vmInstanceUUID) Then Continue For 'No UUID look for DNS Name
                                ' Only Status True with "FALSE" means the guest is gone. A check
                                ' that could not be made, such as no matching connection or a
                                ' lookup error, leaves the record unmarked.
                                Dim vmExistRes = vmInfrastructure_checkIfExistvmGuestByInstanceUUID(vmif.vmInfrastructureID, vmif.vmInstanceUUID)
                                If Not IsNothing(vmExistRes) AndAlso vmExistRes.Status AndAlso vmExistRes.StatusText = "FALSE" Then
                                    mdDefaults.ServerDBlog.SendErrorMessage("vmInfrastructure_Discover_VirtualResourcesFromConnection", "delete device in db. " & vmif.Hostname)
                                    ' Marking keeps the record in the database.
                                    ' vmInfrastructure_DeleteDeviceMarkedForDelete removes it
                                    ' later, and vmInfrastructure_RemoveMarkForDelete clears the
                                    ' mark.
                                    mdDefaults.ServerDBlog.vmMarkForDeleteInfrastructureDeviceByvmInstanceUUID(vmif.vmInfrastructureID, vmif.vmInstanceUUID)
                                End If
                            Next
                        End If
                    End If
                End If
                ' These counts are added only when discovery succeeded; the failure branch adds
                ' one failure line instead.
                vmResult.DataString.Add("Added " & intDeviceAddCount & " Virtual Guests")
                vmResult.DataString.Add("Updated " & intDeviceUpdateCount & " Virtual Guests")
            Else
                vmResult.DataString.Add("Failed to discover Virtual Guests")
                bError = True
            End If
        Catch ex As Exception
            vmResult.Status = False
            vmResult.StatusText = "Error in vmInfrastructure_DiscoverVirtualDeviceResourcesConnection " & vmInfrastructureID & " " & ex.Message.ToString
            ' An exception returns here directly. The DataString lines added so far stay in the
            ' result, but the summary based on bError below is never written.
            Return vmResult
        End Try
        If bError Then
            vmResult.Status = False
            vmResult.StatusText = "Failed to Discover Virtual Guests From Connection " & vmInfrastructureID
        Else
            vmResult.Status = True
            vmResult.StatusText = "Succesfully finished Discover Virtual Guests From Connection " & vmInfrastructureID
        End If
        Return vmResult
    End Function

    ''' <summary>
    ''' Inserts or updates the live datastores in the database, keyed by infrastructure ID and
    ''' datastore vmID, and appends the add and update counts to DataString. Stored datastores that
    ''' no longer exist are left alone. Discovery for an ID with no matching entry returns an empty
    ''' list, so that case ends with Status True and zero counts rather than a failure.
    ''' </summary>
    Public Function vmInfrastructure_DiscoverVirtualDatastoreResourcesConnection(vmInfrastructureID As String) As PelbeVel.VMActionResult
        Dim vmDataStores As List(Of PelbeVel.vmDatastore)
        Dim intDeviceAddCount As Integer = 0
        Dim intDeviceUpdateCount As Integer = 0
        Dim vmResult As New PelbeVel.VMActionResult
        Dim bError As Boolean
        Try
            vmDataStores = vmInfrastructure_DiscoverDatastoresFromConnection(vmInfrastructureID)
            If Not IsNothing(vmDataStores) Then
                For Each datastore As PelbeVel.vmDatastore In vmDataStores
                    ' The key pair comes from the discovered item: vmInfrastructureID is the
                    ' requested ID stamped by vmInfrastructure_DiscoverDatastoresFromConnection,
                    ' and vmID identifies the datastore within it. "FALSE" inserts and "TRUE"
                    ' updates. Status False or a Nothing result skips the datastore without
                    ' counting it.
                    Dim vmIF = mdDefaults.ServerDBlog.vmcheckIfExistInfrastructureDatastoreByvmMoref(datastore.vmInfrastructureID, datastore.vmID)
                    If Not IsNothing(vmIF) Then
                        If vmIF.Status Then
                            If vmIF.StatusText = "FALSE" Then
                                'Add 
                                mdDefaults.ServerDBlog.vmAddInfrastructureDatastore(datastore)
                                ' Counted without checking what the insert returned; the update
                                ' below is counted the same way.
                                intDeviceAddCount += 1
                            ElseIf vmIF.StatusText = "TRUE" Then
                                'Update

                                mdDefaults.ServerDBlog.vmUpdateInfrastructureDatastore(datastore)
                                intDeviceUpdateCount += 1
                            End If
                        Else
                        End If
                    End If
                Next
                vmResult.DataString.Add("Added " & intDeviceAddCount & " Virtual Datastores")
                vmResult.DataString.Add("Updated " & intDeviceUpdateCount & " Virtual Datastores")
            Else
                vmResult.DataString.Add("Failed to discover Virtual Datastores")
                bError = True
            End If
        Catch ex As Exception
            vmResult.Status = False
            vmResult.StatusText = "Error in vmInfrastructure_DiscoverVirtualDatastoreResourcesConnection " & vmInfrastructureID & " " & ex.Message.ToString
            Return vmResult
        End Try
        If bError Then
            vmResult.Status = False
            vmResult.StatusText = "Failed to Discover Virtual Datastores From Connection " & vmInfrastructureID
        Else
            vmResult.Status = True
            vmResult.StatusText = "Succesfully finished Discover Virtual Datastores From Connection " & vmInfrastructureID
        End If
        Return vmResult
    End Function

    ''' <summary>
    ''' Inserts or updates live hosts as vmInfrastructureHost records keyed by host UUID. Unlike
    ''' datastore and network discovery, host discovery for an ID with no matching entry yields
    ''' Nothing. That case therefore ends with Status False and a failure line in DataString.
    ''' </summary>
    Public Function vmInfrastructure_DiscoverVirtualHostResourcesConnection(vmInfrastructureID As String) As PelbeVel.VMActionResult
        Dim vmHosts As List(Of PelbeVel.vmHost)
        Dim intDeviceAddCount As Integer = 0
        Dim intDeviceUpdateCount As Integer = 0
        ' Counts hosts whose update returned False. This count is not reported in DataString.
        Dim intDeviceNotUpdateCount As Integer = 0
        Dim vmResult As New PelbeVel.VMActionResult
        Dim bError As Boolean
        Try
            vmHosts = vmInfrastructure_DiscoverHostsFromConnection(vmInfrastructureID)
            If Not IsNothing(vmHosts) Then
                For Each host As PelbeVel.vmHost In vmHosts
                    Dim vmDevice As New PelbeVel.vmInfrastructureHost
                    vmDevice.Hostname = host.Name
                    vmDevice.HostState = host.vmHostState
                    vmDevice.PowerState = host.vmHostRuntimeState
                    ' Host discovery stamped this field with the requested ID, so the record
                    ' carries the caller's casing, unlike guest device records, which are lowered.
                    vmDevice.vmInfrastructureID = host.vmInfrastructureID
                    vmDevice.vmInstanceUUID = host.vmUUID
                    vmDevice.IPAddress = host.IPAddress
                    vmDevice.CPUCount = host.CPUCount
                    vmDevice.CPUCores = host.CPUCores
                    vmDevice.CPUMhz = host.CPUMhz
                    vmDevice.ProductName = host.ProductName
                    vmDevice.ProductVersion = host.ProductVersion
                    vmDevice.ProductBuild = host.ProductBuild
                    ' Joins the three product fields with a comma and a space. For example,
                    ' ProductName "A", ProductVersion "1.2" and ProductBuild "345" give "A, 1.2,
                    ' 345". A Nothing field becomes an empty segment, because & treats Nothing as
                    ' an empty string.
                    vmDevice.HostVersion = host.ProductName & ", " & host.ProductVersion & ", " & host.ProductBuild

                    ' Existence is checked by host UUID alone, without the infrastructure ID.
                    ' Status True with "FALSE" inserts, with "TRUE" updates, and any other outcome
                    ' skips the host.
                    Dim vmRes = mdDefaults.ServerDBlog.vmcheckIfExistInfrastructureHostByInstanceUUID(host.vmUUID)
                    If Not IsNothing(vmRes) Then
                        If vmRes.Status Then
                            If vmRes.StatusText = "FALSE" Then
                                'Add 
                                mdDefaults.ServerDBlog.vmAddInfrastructureHost(vmDevice)
                                intDeviceAddCount += 1
                            ElseIf vmRes.StatusText = "TRUE" Then
                                'Update
                                If mdDefaults.ServerDBlog.vmUpdatevmInfrastructureHostByInstanceUUIDAndInfrastructureID(vmDevice) Then
                                    intDeviceUpdateCount += 1
                                Else
                                    intDeviceNotUpdateCount += 1
                                End If
                            End If
                        Else
                        End If
                    End If
                Next

                vmResult.DataString.Add("Added " & intDeviceAddCount & " Virtual Hosts")
                vmResult.DataString.Add("Updated " & intDeviceUpdateCount & " Virtual Hosts")
            Else
                vmResult.DataString.Add("Failed to discover Virtual Hosts")
                bError = True
            End If
        Catch ex As Exception
            vmResult.Status = False
            vmResult.StatusText = "Error in vmInfrastructure_DiscoverVirtualHostResourcesConnection " & vmInfrastructureID & " " & ex.Message.ToString
            Return vmResult
        End Try
        If bError Then
            vmResult.Status = False
            vmResult.StatusText = "Failed to Discover Virtual Hosts From Connection " & vmInfrastructureID
        Else
            vmResult.Status = True
            vmResult.StatusText = "Succesfully finished Discover Virtual Hosts From Connection " & vmInfrastructureID
        End If
        Return vmResult
    End Function

    ''' <summary>
    ''' Inserts or updates live networks keyed by infrastructure ID and vmMoref. It adds nothing to
    ''' DataString, and its StatusText speaks of resources in general. Status False comes only from
    ''' discovery returning Nothing or from a caught exception. An ID with no matching entry yields
    ''' an empty list and therefore Status True.
    ''' </summary>
    Public Function vmInfrastructure_DiscoverVirtualNetworkResourcesConnection(vmInfrastructureID As String) As PelbeVel.VMActionResult
        Dim vmNetworks As List(Of PelbeVel.vmNetwork)
        Dim intDeviceAddCount As Integer = 0
        Dim intDeviceUpdateCount As Integer = 0
        Dim vmResult As New PelbeVel.VMActionResult
        Dim bError As Boolean
        Try
            vmNetworks = vmInfrastructure_DiscoverNetworksFromConnection(vmInfrastructureID)
            If Not IsNothing(vmNetworks) Then
                For Each network As PelbeVel.vmNetwork In vmNetworks
                    ' Status True with "FALSE" inserts and with "TRUE" updates. Any other outcome
                    ' skips the network. The counters are kept but not reported.
                    Dim vmRes = mdDefaults.ServerDBlog.vmcheckIfExistInfrastructureNetworkByvmMoref(network.vmInfrastructureID, network.vmMoref)
                    If Not IsNothing(vmRes) Then
                        If vmRes.Status Then
                            If vmRes.StatusText = "FALSE" Then
                                'Add 
                                mdDefaults.ServerDBlog.vmAddInfrastructureNetwork(network)
                                intDeviceAddCount += 1
                            ElseIf vmRes.StatusText = "TRUE" Then
                                'Update
                                mdDefaults.ServerDBlog.vmUpdateInfrastructureNetwork(network)
                                intDeviceUpdateCount += 1
                            End If
                        Else
                        End If
                    End If
                Next
            Else
                bError = True
            End If
            If bError Then
                vmResult.Status = False
                vmResult.StatusText = "Failed to Discover Virtual Resources From Connection " & vmInfrastructureID
                Return vmResult
            Else
                vmResult.Status = True
                vmResult.StatusText = "Succesfully finished Discover Virtual Resources From Connection " & vmInfrastructureID
                Return vmResult
            End If
        Catch ex As Exception
            vmResult.Status = False
            vmResult.StatusText = "Error in vmInfrastructure_DiscoverVirtualNetworkResourcesConnection " & vmInfrastructureID & " " & ex.Message.ToString
            Return vmResult
        End Try

    End Function

    ''' <summary>
    ''' Runs all four discoveries first, then processes guests, hosts, datastores and networks in
    ''' turn, each with the same insert-or-update rules as the single-resource methods. The
    ''' stored-guest pass here only logs records whose guest is gone and that are not yet marked; it
    ''' writes nothing to the database. bError is set when guest, host or datastore discovery
    ''' returns Nothing, while a Nothing network list is skipped without setting it.
    ''' </summary>
    Public Function vmInfrastructure_DiscoverVirtualResourcesFromConnection(vmInfrastructureID As String) As PelbeVel.VMActionResult
        Dim vmGuests As List(Of PelbeVel.vmGuest)
        Dim vmInfrastructureDBGuestDevices As List(Of PelbeVel.vmInfrastructureDevice)
        Dim vmHosts As List(Of PelbeVel.vmHost)
        Dim vmDataStores As List(Of PelbeVel.vmDatastore)
        Dim vmNetworks As List(Of PelbeVel.vmNetwork)
        Dim vmResult As New PelbeVel.VMActionResult
        Dim bError As Boolean
        Dim iDeviceAddCount As Integer = 0
        Dim iDeviceUpdateCount As Integer = 0
        Dim iDeviceNotUpdateCount As Integer = 0
        Dim iHostAddCount As Integer = 0
        Dim iHostUpdateCount As Integer = 0
        Dim iHostNotUpdateCount As Integer = 0
        Dim iDataStoreAddCount As Integer = 0
        Dim iDataStoreUpdateCount As Integer = 0
        Dim iNetworkAddCount As Integer = 0
        Dim iNetworkUpdateCount As Integer = 0
        Try
            ' The four agent queries run one after another, each blocking on its own task, so
            ' processing starts only after all of them have returned. Each discovery method
            ' catches its own exceptions and returns Nothing, so a failing query does not reach
            ' this Catch.
            vmGuests = vmInfrastructure_DiscoverVMsFromConnection(vmInfrastructureID)
            vmHosts = vmInfrastructure_DiscoverHostsFromConnection(vmInfrastructureID)
            vmDataStores = vmInfrastructure_DiscoverDatastoresFromConnection(vmInfrastructureID)
            vmNetworks = vmInfrastructure_DiscoverNetworksFromConnection(vmInfrastructureID)
            If Not IsNothing(vmGuests) Then
                vmResult.DataString.Add("Found " & vmGuests.Count & " Virtual Guests")
                For Each guest As PelbeVel.vmGuest In vmGuests
                    ' A Nothing entry in the guest list is skipped here.
                    ' vmInfrastructure_DiscoverVirtualDeviceResourcesConnection, by contrast,
                    ' throws on one and ends its whole pass.
                    If Not IsNothing(guest) Then
                        Dim vmInfrastructureDevice As New PelbeVel.vmInfrastructureDevice
                        ' A Nothing vmInstanceUUID or vmInfrastructureID throws on ToLower. The
                        ' Catch then ends the entire run, so hosts, datastores and networks are
                        ' not processed.
                        vmInfrastructureDevice.vmInstanceUUID = guest.vmInstanceUUID.ToLower

                        vmInfrastructureDevice.vmInfrastructureID = guest.vmInfrastructureID.ToLower()

                        vmInfrastructureDevice.Name = guest.Name
                        If IsNothing(guest.Hostname) Then
                            vmInfrastructureDevice.Hostname = guest.Name
                        Else
                            vmInfrastructureDevice.Hostname = guest.Hostname
                        End If

                        vmInfrastructureDevice.IPAddresses = guest.IPAddresses
                        vmInfrastructureDevice.PowerState = guest.PowerState
                        vmInfrastructureDevice.GuestState = guest.GuestState
                        vmInfrastructureDevice.GuestToolsState = guest.GuestToolState
                        vmInfrastructureDevice.GuestToolsVersion = guest.GuestToolsVersion
                        vmInfrastructureDevice.GuestSnapshots = guest.vmSnapshot
                        vmInfrastructureDevice.ConfiguredOS = guest.ConfiguredGuestOS
                        vmInfrastructureDevice.RunningOS = guest.RunningGuestOS
                        vmInfrastructureDevice.vmPath = guest.vmPath
                        vmInfrastructureDevice.GuestHWVersion = guest.GuestHWVersion
                        vmInfrastructureDevice.NumCPU = guest.NumCPU
                        vmInfrastructureDevice.MemoryMB = guest.MemoryMB


                        ' Checked with the guest's UUID as reported, while the record being
                        ' written carries the lowered copy.
                        Dim vmRes = mdDefaults.ServerDBlog.vmcheckIfExistInfrastructureDeviceByInstanceUUID(guest.vmInstanceUUID)
                        If Not IsNothing(vmRes) Then
                            If vmRes.Status Then

                                If vmRes.StatusText = "FALSE" Then
                                    'Add 
                                    mdDefaults.ServerDBlog.vmAddInfrastructureDevice(vmInfrastructureDevice)
                                    If Not IsNothing(guest.Nics) Then
                                        For Each vmNic In guest.Nics
                                            vmNic.vmInfrastructureID = vmInfrastructureID
                                            vmNic.vmInstanceUUID = guest.vmInstanceUUID
                                            Dim vmNicRes = mdDefaults.ServerDBlog.vmcheckIfExistInfrastructureDeviceGuestNicByNicName(vmInfrastructureID, vmNic.Name, guest.vmInstanceUUID)
                                            If Not IsNothing(vmNicRes) Then
                                                If vmNicRes.Status Then
                                                    If vmNicRes.StatusText = "FALSE" Then
                                                        mdDefaults.ServerDBlog.vmAddInfrastructureDeviceGuestNic(vmNic)
                                                    ElseIf vmNicRes.StatusText = "TRUE" Then
                                                        mdDefaults.ServerDBlog.vmUpdateInfrastructureDeviceGuestNic(vmNic)
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                    ' Counted once per guest, whatever the insert and the NIC
                                    ' writes returned.
                                    iDeviceAddCount += 1
                                ElseIf vmRes.StatusText = "TRUE" Then
                                    'Update
                                    If mdDefaults.ServerDBlog.vmUpdatevmInfrastructureDeviceByInstanceUUIDAndInfrastructureID(vmInfrastructureDevice) Then
                                        iDeviceUpdateCount += 1
                                        If Not IsNothing(guest.Nics) Then
                                            For Each vmNic In guest.Nics
                                                vmNic.vmInfrastructureID = vmInfrastructureID
                                                vmNic.vmInstanceUUID = guest.vmInstanceUUID
                                                Dim vmNicRes = mdDefaults.ServerDBlog.vmcheckIfExistInfrastructureDeviceGuestNicByNicName(vmInfrastructureID, vmNic.Name, guest.vmInstanceUUID)
                                                If Not IsNothing(vmNicRes) Then
                                                    If vmNicRes.Status Then
                                                        If vmNicRes.StatusText = "FALSE" Then
                                                            mdDefaults.ServerDBlog.vmAddInfrastructureDeviceGuestNic(vmNic)
                                                        ElseIf vmNicRes.StatusText = "TRUE" Then
                                                            mdDefaults.ServerDBlog.vmUpdateInfrastructureDeviceGuestNic(vmNic)
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Else
                                        ' Counted here but not reported in DataString.
                                        iDeviceNotUpdateCount += 1
                                    End If
                                End If
                            Else
                            End If
                        Else
                        End If
                    Else
                    End If
                Next
                vmResult.DataString.Add("Added " & iDeviceAddCount & " Virtual Guests")
                vmResult.DataString.Add("Updated " & iDeviceUpdateCount & " Virtual Guests")

            Else
                vmResult.DataString.Add("Failed to discover Virtual Guests")
                bError = True
            End If
            'End ongoing Virtual Guest Devices


            'Delete Removed Guests. Mark them for deletion?
            If Not IsNothing(vmGuests) Then

                ' Reads the stored guests for this infrastructure after the upserts, then asks the
                ' live infrastructure about each one. The answer is only logged.
                vmInfrastructureDBGuestDevices = mdDefaults.ServerDBlog.vmgetInfrastructureDevicesByVirtualInfrastructureID(vmInfrastructureID)
                If Not IsNothing(vmInfrastructureDBGuestDevices) Then
                    ' Skipped when no guests were discovered, so an empty live list produces no
                    ' log lines.
                    If vmGuests.Count > 0 Then
                        For Each vmif In vmInfrastructureDBGuestDevices
                            ' Unlike the device-only method, this pass does not first filter out
                            ' records with an empty UUID or ID.
                            ' vmInfrastructure_checkIfExistvmGuestByInstanceUUID answers those
                            ' with Status False, so they are passed over.
                            Dim VMRes = vmInfrastructure_checkIfExistvmGuestByInstanceUUID(vmif.vmInfrastructureID, vmif.vmInstanceUUID)
                            If Not IsNothing(VMRes) Then
                                If VMRes.Status Then
                                    If VMRes.StatusText = "FALSE" Then
                                        ' Records that already carry MarkedForDelete are not
                                        ' logged again.
                                        If Not vmif.MarkedForDelete Then
                                            mdDefaults.ServerDBlog.SendErrorMessage("vmInfrastructure_Discover_VirtualResourcesFromConnection", "delete device in db. " & vmif.Hostname)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If

            End If

            'Ongoing Virtual Hosts. Should check if we have Hosts in the database and remove all the hosts without vCenter Infrastructre.

            If Not IsNothing(vmHosts) Then
                ' Builds each host record as the host-only method does, including the comma-joined
                ' HostVersion, and inserts or updates it by host UUID.
                For Each host As PelbeVel.vmHost In vmHosts
                    Dim vmDevice As New PelbeVel.vmInfrastructureHost
                    vmDevice.Hostname = host.Name
                    vmDevice.HostState = host.vmHostState
                    vmDevice.PowerState = host.vmHostRuntimeState
                    vmDevice.vmInfrastructureID = host.vmInfrastructureID
                    vmDevice.vmInstanceUUID = host.vmUUID
                    vmDevice.IPAddress = host.IPAddress
                    vmDevice.CPUCount = host.CPUCount
                    vmDevice.CPUCores = host.CPUCores
                    vmDevice.CPUMhz = host.CPUMhz
                    vmDevice.ProductName = host.ProductName
                    vmDevice.ProductVersion = host.ProductVersion
                    vmDevice.ProductBuild = host.ProductBuild
                    vmDevice.HostVersion = host.ProductName & ", " & host.ProductVersion & ", " & host.ProductBuild

                    Dim vmRes = mdDefaults.ServerDBlog.vmcheckIfExistInfrastructureHostByInstanceUUID(host.vmUUID)
                    If Not IsNothing(vmRes) Then
                        If vmRes.Status Then
                            If vmRes.StatusText = "FALSE" Then
                                'Add 
                                mdDefaults.ServerDBlog.vmAddInfrastructureHost(vmDevice)
                                iHostAddCount += 1
                            ElseIf vmRes.StatusText = "TRUE" Then
                                'Update
                                If mdDefaults.ServerDBlog.vmUpdatevmInfrastructureHostByInstanceUUIDAndInfrastructureID(vmDevice) Then
                                    iHostUpdateCount += 1
                                Else
                                    iHostNotUpdateCount += 1
                                End If
                            End If
                        Else
                        End If
                    Else
                    End If
                Next
                vmResult.DataString.Add("Added " & iHostAddCount & " Virtual Hosts")
                vmResult.DataString.Add("Updated " & iHostUpdateCount & " Virtual Hosts")
            Else
                vmResult.DataString.Add("Failed to discover Virtual Hosts")
                bError = True
            End If

            'Ongoing Virtual Datastores
            If Not IsNothing(vmDataStores) Then
                ' Uses the same datastore key and rules as the datastore-only method. The add and
                ' update counts are kept here but not written to DataString.
                For Each datastore As PelbeVel.vmDatastore In vmDataStores
                    Dim vmIF = mdDefaults.ServerDBlog.vmcheckIfExistInfrastructureDatastoreByvmMoref(datastore.vmInfrastructureID, datastore.vmID)
                    If Not IsNothing(vmIF) Then
                        If vmIF.Status Then
                            If vmIF.StatusText = "FALSE" Then
                                'Add 
                                mdDefaults.ServerDBlog.vmAddInfrastructureDatastore(datastore)
                                iDataStoreAddCount += 1
                            ElseIf vmIF.StatusText = "TRUE" Then
                                'Update
                                mdDefaults.ServerDBlog.vmUpdateInfrastructureDatastore(datastore)
                                iDataStoreUpdateCount += 1
                            End If
                        Else
                        End If
                    Else
                    End If
                Next

            Else
                vmResult.DataString.Add("Failed to discover Virtual Datastores")
                bError = True
            End If

            'Ongoing Virtual Networks
            If Not IsNothing(vmNetworks) Then
                ' A Nothing network list adds no DataString line and does not set bError, so it
                ' cannot turn the overall Status False.
                For Each network As PelbeVel.vmNetwork In vmNetworks
                    Dim vmRes = mdDefaults.ServerDBlog.vmcheckIfExistInfrastructureNetworkByvmMoref(network.vmInfrastructureID, network.vmMoref)
                    If Not IsNothing(vmRes) Then
                        If vmRes.Status Then
                            If vmRes.StatusText = "FALSE" Then
                                'Add 
                                mdDefaults.ServerDBlog.vmAddInfrastructureNetwork(network)
                                iNetworkAddCount += 1
                            ElseIf vmRes.StatusText = "TRUE" Then
                                'Update
                                mdDefaults.ServerDBlog.vmUpdateInfrastructureNetwork(network)
                                iNetworkUpdateCount += 1
                            End If
                        Else
                        End If
                    Else
                    End If
                Next
            End If

            'End ongoing Virtual Networks
            If bError Then
                ' Status reflects only whether guest, host and datastore discovery produced lists.
                ' Items skipped inside those lists do not turn it False.
                vmResult.Status = False
                vmResult.StatusText = "Failed to Discover Virtual Resources From Connection " & vmInfrastructureID
                Return vmResult
            Else
                vmResult.Status = True
                vmResult.StatusText = "Succesfully finished Discover Virtual Resources From Connection " & vmInfrastructureID
                Return vmResult
            End If

        Catch ex As Exception
            vmResult.Status = False
            vmResult.StatusText = "Error in vmInfrastructure_DiscoverVirtualResourcesFromconnection " & vmInfrastructureID & " " & ex.Message.ToString
            Return vmResult
        Finally
            ' The lists are emptied and released after the summary result is built. The method
            ' returns vmResult, not these lists, so clearing them does not change what the caller
            ' receives.
            If Not IsNothing(vmGuests) Then
                vmGuests.Clear()
                vmGuests = Nothing
            End If
            If Not IsNothing(vmHosts) Then
                vmHosts.Clear()
                vmHosts = Nothing
            End If
            If Not IsNothing(vmDataStores) Then
                vmDataStores.Clear()
                vmDataStores = Nothing
            End If
            If Not IsNothing(vmNetworks) Then
                vmNetworks.Clear()
                vmNetworks = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Syncs stored guest snapshots with the live ones in two passes. First, each discovered
    ''' snapshot tree is inserted or updated through checkGuestSnapshotAndAddOrUpdate. Then each
    ''' stored snapshot is checked against the live infrastructure and deleted when it is reported
    ''' missing. Status is True whenever discovery returned a list, even an empty one, and False
    ''' when it returned Nothing or an exception was caught.
    ''' </summary>
    Public Function vmInfrastructure_DiscoverVirtualResourcesFromConnectionGuestSnapshots(vmInfrastructureID As String) As PelbeVel.VMActionResult
        Dim vmSnapshotList As List(Of PelbeVel.vmSnapshotInfo)
        Dim GuestSnapShotList As List(Of PelbeVel.vmSnapshotInfo)
        Dim vmResult As New PelbeVel.VMActionResult
        Try
            vmSnapshotList = vmInfrastructure_DiscoverGuestSnapshotsFromConnection(vmInfrastructureID)
            ' Discovery for an ID with no matching entry returns an empty list, so this branch
            ' runs. The delete pass then gets Nothing from each live check and deletes nothing.
            If Not IsNothing(vmSnapshotList) Then
                For Each snapshot As PelbeVel.vmSnapshotInfo In vmSnapshotList
                    checkGuestSnapshotAndAddOrUpdate(vmInfrastructureID, snapshot)

                Next
                ' Stored snapshots are read after the upserts, so snapshots just written are
                ' checked again in the delete pass.
                GuestSnapShotList = mdDefaults.ServerDBlog.vmgetInfrastructureSnapshotsByVirtualInfrastructureID(vmInfrastructureID)
                If Not IsNothing(GuestSnapShotList) Then
                    For Each storedSnapshot In GuestSnapShotList
                        ' Each stored snapshot is checked against the live guest, and only Status
                        ' True with "FALSE" deletes it. A Nothing result keeps the record; the
                        ' check returns Nothing when no connection matches or the agent gives
                        ' nothing.
                        Dim vmIFSnapShotList = vmInfrastructure_checkIfExistGuestSnapshotFromConnection(vmInfrastructureID, storedSnapshot.vmUUID, storedSnapshot.SnapshotMoref)
                        If Not IsNothing(vmIFSnapShotList) Then
                            If vmIFSnapShotList.Status Then
                                If vmIFSnapShotList.StatusText = "FALSE" Then
                                    mdDefaults.ServerDBlog.vmDeleteInfrastructureSnapshot(vmInfrastructureID, storedSnapshot.vmUUID, storedSnapshot.SnapshotMoref)
                                End If
                            End If
                        End If
                    Next

                End If
                vmResult.Status = True
                vmResult.StatusText = "Succesfully finished Discover Guest Snapshots From Connection " & vmInfrastructureID
            Else
                vmResult.Status = False
                vmResult.StatusText = "Failed to Discover Guest Snapshots From Connection " & vmInfrastructureID
            End If
        Catch ex As Exception
            vmResult.Status = False
            vmResult.StatusText = "Error in vmInfrastructure_DiscoverVirtualResourcesFromConnectionGuestSnapshots " & vmInfrastructureID & " " & ex.Message.ToString
        Finally
            If Not IsNothing(vmSnapshotList) Then
                vmSnapshotList.Clear()
                vmSnapshotList = Nothing

            End If
        End Try
        Return vmResult
    End Function

    ''' <summary>
    ''' Inserts or updates one snapshot keyed by infrastructure ID, snapshot moref and VM UUID, then
    ''' recurses into its ChildSnapshots. A chain root, child, grandchild is therefore written
    ''' top-down. Children are visited only when the parent's check returned Status True, so a
    ''' Nothing or Status False result leaves the whole subtree unwritten. Exceptions are swallowed,
    ''' so one failing subtree does not stop the caller's loop.
    ''' </summary>
    Private Sub checkGuestSnapshotAndAddOrUpdate(vmInfrastructureID As String, Snapshot As PelbeVel.vmSnapshotInfo)
        Try
            Dim vmIFSnapShot = mdDefaults.ServerDBlog.vmcheckIfExistInfrastructureSnapshotByvmMorefAndvmUUID(vmInfrastructureID, Snapshot.SnapshotMoref, Snapshot.vmUUID)
            If Not IsNothing(vmIFSnapShot) Then
                If vmIFSnapShot.Status Then
                    If vmIFSnapShot.StatusText = "FALSE" Then
                        'Add 
                        mdDefaults.ServerDBlog.vmAddInfrastructureSnapshot(vmInfrastructureID, Snapshot)
                    ElseIf vmIFSnapShot.StatusText = "TRUE" Then
                        'Update
                        mdDefaults.ServerDBlog.vmUpdateInfrastructureSnapshot(vmInfrastructureID, Snapshot)
                    End If
                    ' A Nothing child list and an empty one both end the recursion at this
                    ' snapshot.
                    If Not IsNothing(Snapshot.ChildSnapshots) Then
                        If Snapshot.ChildSnapshots.Count > 0 Then
                            For Each childSnapshot In Snapshot.ChildSnapshots
                                checkGuestSnapshotAndAddOrUpdate(vmInfrastructureID, childSnapshot)
                            Next
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns the hosts from the first case-insensitively matching entry whose agent gives a list,
    ''' each stamped with the requested ID. When the agent returns Nothing, the scan moves on to
    ''' later entries. If no entry yields a list, the function ends without a Return and gives
    ''' Nothing. An exception is logged and also gives Nothing.
    ''' </summary>
    Public Function vmInfrastructure_DiscoverHostsFromConnection(vmInfrastructureID As String) As List(Of PelbeVel.vmHost)
        Dim vmHosts As New List(Of PelbeVel.vmHost)
        Try

            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    mdDefaults.ServerDBlog.SendErrorMessage("vmInfrastructure_DiscoverHostsFromConnection", "Found ID : " & vmInfrastructureID)
                    Dim bTask = Task.Run(Sub()
                                             vmHosts = vmConnection.vmAgent.getAllHosts()
                                         End Sub)
                    bTask.Wait()
                    If Not IsNothing(vmHosts) Then
                        For Each vmHost In vmHosts
                            vmHost.vmInfrastructureID = vmInfrastructureID
                        Next
                        Return vmHosts
                    End If
                End If
            Next
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("vmInfrastructure_DiscoverHostsFromConnection", "ID : " & vmInfrastructureID & " " & ex.Message.ToString)
            Return Nothing
        Finally
            If Not IsNothing(vmHosts) Then
                vmHosts = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns the physical NIC list that the agent reports for one host UUID, from the first
    ''' matching entry that gives a list. With no such entry the function ends without a Return and
    ''' yields Nothing. An exception thrown by the agent returns the initial empty list, because the
    ''' assignment inside the task never completes. Unlike the other discovery methods, nothing is
    ''' logged on failure.
    ''' </summary>
    Public Function vmInfrastructure_DiscoverHostNicsFromConnection(vmInfrastructureID As String, HostUUID As String) As List(Of PelbeVel.SNMP_IfIndexOperationalStatus)
        Dim vmHostNics As New List(Of PelbeVel.SNMP_IfIndexOperationalStatus)
        Try

            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    mdDefaults.ServerDBlog.SendErrorMessage("vmInfrastructure_DiscoverHostNicsFromConnection", "Found ID : " & vmInfrastructureID)
                    Dim bTask = Task.Run(Sub()
                                             vmHostNics = vmConnection.vmAgent.getPhysicalNicsFromHostByHostUUID(HostUUID)
                                         End Sub)
                    bTask.Wait()
                    If Not IsNothing(vmHostNics) Then
                        Return vmHostNics
                    End If
                End If
            Next
        Catch ex As Exception
            Return vmHostNics
        End Try

    End Function

    ''' <summary>
    ''' Works like host discovery, with one difference: a scan that finds no matching entry returns
    ''' the initial empty list instead of Nothing, so callers see zero datastores rather than a
    ''' failure. A Nothing list from the agent moves the scan on to later entries, and an exception
    ''' is logged and gives Nothing.
    ''' </summary>
    Public Function vmInfrastructure_DiscoverDatastoresFromConnection(vmInfrastructureID As String) As List(Of PelbeVel.vmDatastore)
        Dim vmDatastores As New List(Of PelbeVel.vmDatastore)
        Try

            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    mdDefaults.ServerDBlog.SendErrorMessage("vmInfrastructure_DiscoverDatastoresFromConnection", "Found ID : " & vmInfrastructureID)
                    Dim bTask = Task.Run(Sub()
                                             vmDatastores = vmConnection.vmAgent.getDataStores()
                                         End Sub)
                    bTask.Wait()
                    If Not IsNothing(vmDatastores) Then
                        For Each vmDS In vmDatastores
                            vmDS.vmInfrastructureID = vmInfrastructureID
                        Next
                        Return vmDatastores
                    End If

                End If
            Next
            Return vmDatastores
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("vmInfrastructure_DiscoverDatastoresFromConnection", "ID : " & vmInfrastructureID & " " & ex.Message.ToString)
            Return Nothing
        Finally
            If Not IsNothing(vmDatastores) Then
                vmDatastores = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Works like datastore discovery: an empty list when no entry matches, Nothing on an
    ''' exception, and each network stamped with the requested ID so the network methods can key it.
    ''' </summary>
    Public Function vmInfrastructure_DiscoverNetworksFromConnection(vmInfrastructureID As String) As List(Of PelbeVel.vmNetwork)
        Dim vmDatanetworks As New List(Of PelbeVel.vmNetwork)

        Try

            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    mdDefaults.ServerDBlog.SendErrorMessage("vmInfrastructure_DiscoverNetworksFromConnection", "Found ID : " & vmInfrastructureID)
                    Dim bTask = Task.Run(Sub()
                                             vmDatanetworks = vmConnection.vmAgent.getAllNetworks()
                                         End Sub)
                    bTask.Wait()
                    If Not IsNothing(vmDatanetworks) Then
                        For Each vmDN In vmDatanetworks
                            vmDN.vmInfrastructureID = vmInfrastructureID
                        Next
                        Return vmDatanetworks
                    End If

                End If
            Next
            Return vmDatanetworks
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("vmInfrastructure_DiscoverNetworksFromConnection", "ID : " & vmInfrastructureID & " " & ex.Message.ToString)
            Return Nothing
        Finally
            If Not IsNothing(vmDatanetworks) Then
                vmDatanetworks = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Works like datastore discovery: an empty list when no entry matches, Nothing on an
    ''' exception, and each snapshot stamped with the requested ID before the sync method writes it.
    ''' </summary>
    Public Function vmInfrastructure_DiscoverGuestSnapshotsFromConnection(vmInfrastructureID As String) As List(Of PelbeVel.vmSnapshotInfo)
        Dim GuestSnapShotList As New List(Of PelbeVel.vmSnapshotInfo)
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    mdDefaults.ServerDBlog.SendErrorMessage("vmInfrastructure_DiscoverGuestSnapshotsFromConnection", "Found ID : " & vmInfrastructureID)
                    Dim bTask = Task.Run(Sub()
                                             GuestSnapShotList = vmConnection.vmAgent.getAllSnapshots()
                                         End Sub)
                    bTask.Wait()
                    If Not IsNothing(GuestSnapShotList) Then
                        For Each vmDN In GuestSnapShotList
                            vmDN.vmInfrastructureID = vmInfrastructureID
                        Next
                        Return GuestSnapShotList
                    End If

                End If
            Next
            Return GuestSnapShotList
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("vmInfrastructure_DiscoverNetworksFromConnection", "ID : " & vmInfrastructureID & " " & ex.Message.ToString)
            Return Nothing
        Finally
            If Not IsNothing(GuestSnapShotList) Then
                GuestSnapShotList = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Passes through the agent's VMActionResult from the first case-insensitively matching entry.
    ''' Unlike the other lookups, it stops at that entry: a Nothing result returns Nothing instead
    ''' of trying later entries. No match and exceptions also give Nothing, which the snapshot sync
    ''' treats as a reason to keep the record. The entry's ConnectionState is not consulted.
    ''' </summary>
    Public Function vmInfrastructure_checkIfExistGuestSnapshotFromConnection(vmInfrastructureID As String, vmUUID As String, vmSnapshotMoref As String) As PelbeVel.VMActionResult
        ' Declared without a value. It is read only after Wait, by which point the task has
        ' assigned it; if the agent throws, Wait throws first.
        Dim vmActionResultT As PelbeVel.VMActionResult
        Try

            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    mdDefaults.ServerDBlog.SendErrorMessage("vmInfrastructure_getGuestSnapshotFromConection", "Found ID : " & vmInfrastructureID)
                    Dim bTask = Task.Run(Sub()
                                             vmActionResultT = vmConnection.vmAgent.checkIfSnapshotExistInGuestByVMUUID(vmUUID, vmSnapshotMoref)
                                         End Sub)
                    bTask.Wait()
                    If Not IsNothing(vmActionResultT) Then
                        Return vmActionResultT
                    End If
                    Return Nothing
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Forwards a download from the guest to the agent of the first matching entry and returns its
    ''' result unchanged. An empty InstanceUUID gives Status False. If no entry matches, the
    ''' function ends without a Return and gives Nothing rather than a VMActionResult, so callers
    ''' must test for Nothing as well as Status.
    ''' </summary>
    Public Function vmInfrastructure_DownloadFilesFromGuestByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String, DownloadFiles As List(Of String), DownloadPath As String, Credential As PelbeVel.DeviceCredential) As PelbeVel.VMActionResult
        Dim vmResult As New PelbeVel.VMActionResult
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.DownloadFilesFromGuestByInstanceUUID(InstanceUUID, DownloadFiles, DownloadPath, Credential)
                    Else
                        vmResult.Status = False
                        vmResult.StatusText = "No InstanceUUID Found"
                        Return vmResult
                    End If

                End If
            Next
        Catch ex As Exception
            vmResult.Status = False
            vmResult.StatusText = "Error in vmInfrastructure_DownloadFilesFromGuestByInstanceUUID : " & ex.Message.ToString
            Return vmResult
        End Try
    End Function

    ''' <summary>
    ''' Routed the same way as the download: the agent's result is returned unchanged, an empty
    ''' InstanceUUID gives Status False, an exception gives Status False with its message, and no
    ''' matching entry gives Nothing.
    ''' </summary>
    Public Function vmInfrastructure_UploadFilesToGuestByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String, Files As List(Of String), PathInGuest As String, Credential As PelbeVel.DeviceCredential) As PelbeVel.VMActionResult
        Dim vmResult As New PelbeVel.VMActionResult
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.UploadFilesToGuestByInstanceUUID(InstanceUUID, Files, PathInGuest, Credential)
                    Else
                        vmResult.Status = False
                        vmResult.StatusText = "No InstanceUUID Found"
                        Return vmResult
                    End If

                End If
            Next
        Catch ex As Exception
            vmResult.Status = False
            vmResult.StatusText = "Error in vmInfrastructure_UploadFilesToGuestByInstanceUUID : " & ex.Message.ToString
            Return vmResult
        End Try
    End Function

    ''' <summary>
    ''' Returns the agent's file list for FilePath in the guest, passing the agent's return through,
    ''' Nothing included. An empty InstanceUUID, or an exception thrown before the assignment
    ''' completes, gives the initial empty list. No matching entry gives Nothing, because the
    ''' function ends without a Return.
    ''' </summary>
    Public Function vmInfrastructure_getFileListInGuestByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String, Credential As PelbeVel.DeviceCredential, FilePath As String) As List(Of String)
        Dim vmResult As New List(Of String)
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        vmResult = vmConnection.vmAgent.getFileListInGuestByInstanceUUID(InstanceUUID, Credential, FilePath)
                        Return vmResult
                    Else
                        Return vmResult
                    End If

                End If
            Next
        Catch ex As Exception
            Return vmResult
        Finally
            ' Runs after the Return value is taken, so the list already handed back is unaffected.
            If Not IsNothing(vmResult) Then
                vmResult = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Asks the agent of the first matching entry to power the guest on, passing an empty string as
    ''' the second argument, and returns its Boolean. An empty InstanceUUID returns False at once
    ''' without trying later entries. No matching entry returns False, and an exception is logged
    ''' and returns False.
    ''' </summary>
    Public Function vmInfrastructure_PowerOnvmGuest(vmInfrastructureID As String, InstanceUUID As String) As Boolean
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.PowerOnGuestByInstanceUUID(InstanceUUID, "")
                    Else
                        Return False
                    End If

                End If
            Next
            Return False

        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("vmInfrastructure_PowerOnvmGuest", "ID : " & vmInfrastructureID & " " & ex.Message.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same routing and failure rules as vmInfrastructure_PowerOnvmGuest, calling
    ''' PowerOffGuestByInstanceUUID with the UUID only.
    ''' </summary>
    Public Function vmInfrastructure_PowerOffvmGuest(vmInfrastructureID As String, InstanceUUID As String) As Boolean
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.PowerOffGuestByInstanceUUID(InstanceUUID)
                    Else
                        Return False
                    End If

                End If
            Next
            Return False

        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("vmInfrastructure_PowerOffvmGuest", "ID : " & vmInfrastructureID & " " & ex.Message.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same routing and failure rules as the power-on method, with
    ''' RestartGuestByInstanceUUID. False covers a missing UUID, no match, an exception and a
    ''' refusal by the agent alike.
    ''' </summary>
    Public Function vmInfrastructure_RestartvmGuest(vmInfrastructureID As String, InstanceUUID As String) As Boolean
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.RestartGuestByInstanceUUID(InstanceUUID)
                    Else
                        Return False
                    End If

                End If
            Next
            Return False

        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("vmInfrastructure_RestartvmGuest", "ID : " & vmInfrastructureID & " " & ex.Message.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same routing and failure rules as the power-on method, with
    ''' ShutdownGuestByInstannceUUID as the agent call.
    ''' </summary>
    Public Function vmInfrastructure_ShutdownvmGuest(vmInfrastructureID As String, InstanceUUID As String) As Boolean
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.ShutdownGuestByInstannceUUID(InstanceUUID)
                    Else
                        Return False
                    End If

                End If
            Next
            Return False

        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("vmInfrastructure_ShutdownvmGuest", "ID : " & vmInfrastructureID & " " & ex.Message.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same routing as the other power methods, but an exception returns False without a
    ''' log entry.
    ''' </summary>
    Public Function vmInfrastructure_SuspendvmGuest(vmInfrastructureID As String, InstanceUUID As String) As Boolean
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.SuspendGuestByInstanceUUID(InstanceUUID)
                    Else
                        Return False
                    End If

                End If
            Next
            Return False

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps live guests to DiscoveredDevice objects. Select Case maps "poweredOn" to Active True,
    ''' and "poweredOff" and "suspended" to False; any other value leaves Active at its default. The
    ''' first IP address and the first MAC address are used, with 0 and an empty string when the
    ''' lists are empty. If a guest throws, the Catch returns the devices built so far.
    ''' </summary>
    Private Function vmGuestsToDiscoveredDevices(vmInfrastructureID As String, vms As List(Of PelbeVel.vmGuest)) As List(Of PelbeVel.DiscoveredDevice)
        Dim DeviceList As New List(Of PelbeVel.DiscoveredDevice)
        Try
            For Each vm In vms
                Dim discoveredDevice As New PelbeVel.DiscoveredDevice
                Select Case vm.PowerState
                    Case "poweredOn"
                        discoveredDevice.Active = True
                    Case "poweredOff"
                        discoveredDevice.Active = False
                    Case "suspended"
                        discoveredDevice.Active = False

                End Select
                discoveredDevice.GuestState = vm.GuestState
                discoveredDevice.GuestToolState = vm.GuestToolState
                discoveredDevice.DNSName = vm.Name
                ' A Nothing IPAddresses or MACAddresses list throws on Count, which stops the loop
                ' and returns the devices built before this guest.
                If vm.IPAddresses.Count > 0 Then
                    ' Only the first address is passed to mdDefaults.INET_ATON, so a guest with
                    ' several addresses is represented by that first one.
                    discoveredDevice.IPAddress = mdDefaults.INET_ATON(vm.IPAddresses(0))
                Else
                    discoveredDevice.IPAddress = 0
                End If
                If vm.MACAddresses.Count > 0 Then
                    discoveredDevice.MacAddress = vm.MACAddresses(0)
                Else
                    discoveredDevice.MacAddress = ""
                End If
                discoveredDevice.InstanceUUID = vm.vmInstanceUUID
                discoveredDevice.VirtualInfrastructureID = vmInfrastructureID
                discoveredDevice.WMIOperatingSystem = vm.RunningGuestOS
                DeviceList.Add(discoveredDevice)
            Next

            Return DeviceList
        Catch ex As Exception
            Return DeviceList
        Finally
            If Not IsNothing(DeviceList) Then
                DeviceList = Nothing
            End If
        End Try
    End Function


    ''' <summary>
    ''' Passes through the agent's info state for one guest from the first matching entry. An empty
    ''' InstanceUUID, no match or an exception each give Nothing.
    ''' </summary>
    Public Function vmInfrastructure_getvmGuestInfoStateByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String) As PelbeVel.vmGuestInfoState
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.getvmGuestInfostateByInstanceUUID(InstanceUUID)
                    Else
                        Return Nothing
                    End If

                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Passes through the agent's live guest object. An empty InstanceUUID, no match or an
    ''' exception each give Nothing, and callers cannot tell these apart from a guest the agent did
    ''' not find.
    ''' </summary>
    Public Function vmInfrastructure_getvmGuestByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String) As PelbeVel.vmGuest
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.getvmGuestByInstanceUUID(InstanceUUID)
                    Else
                        Return Nothing
                    End If

                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Answers whether a guest still exists on the live infrastructure, using the tri-state
    ''' convention. A connected entry answers with Status True and "TRUE" or "FALSE". Missing
    ''' arguments, no connected matching entry or an exception give Status False. For example, when
    ''' a guest has been deleted on the infrastructure, the agent returns Nothing, which gives
    ''' Status True and "FALSE", and the device sync then marks the stored record.
    ''' </summary>
    Public Function vmInfrastructure_checkIfExistvmGuestByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String) As PelbeVel.VMActionResult
        Dim vmResult As New PelbeVel.VMActionResult
        Try
            ' InstanceUUID is checked before the ID, so a call missing both reports the missing
            ' InstanceUUID.
            If String.IsNullOrEmpty(InstanceUUID) Then
                vmResult.Status = False
                vmResult.StatusText = "Missing InstanceUUID"
                Return vmResult
            End If
            If String.IsNullOrEmpty(vmInfrastructureID) Then
                vmResult.Status = False
                vmResult.StatusText = "Missing vmInfrastrunctureID"
                Return vmResult
            End If
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    ' Entries whose ConnectionState is False are skipped, so a disconnected
                    ' infrastructure reports Status False rather than "FALSE". As a result, stored
                    ' records are not marked while it is offline.
                    If vmConnection.ConnectionState Then
                        Dim vmInfrastructureGuest = vmConnection.vmAgent.getvmGuestByInstanceUUID(InstanceUUID)
                        ' Any guest object that is not Nothing counts as existing; its contents
                        ' are not inspected.
                        If IsNothing(vmInfrastructureGuest) Then
                            vmResult.Status = True
                            vmResult.StatusText = "FALSE"
                            Return vmResult
                        Else
                            vmResult.Status = True
                            vmResult.StatusText = "TRUE"
                            Return vmResult
                        End If
                    End If
                End If
            Next
            vmResult.Status = False
            vmResult.StatusText = "Failed to Connect to Virtual Infrastruncture " & vmInfrastructureID
            Return vmResult

        Catch ex As Exception
            vmResult.Status = False
            vmResult.StatusText = "Failed in vmInfrastructure_checkIfExistvmGuestByInstanceUUID " & ex.Message.ToString
            Return vmResult
        End Try
    End Function

    ''' <summary>
    ''' Returns the agent's current-snapshot list for the guest. An empty InstanceUUID, no match or
    ''' an exception each give Nothing.
    ''' </summary>
    Public Function vmInfrastructure_getCurrentSnapshotInfoByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String) As List(Of PelbeVel.vmSnapshotInfo)
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.getCurrentSnapshotByVMUUID(InstanceUUID)
                    Else
                        Return Nothing
                    End If

                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the host that the agent finds for the UUID from the first matching entry, or Nothing
    ''' on an empty UUID, no match or an exception.
    ''' </summary>
    Public Function vmInfrastructure_getvmHostByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String) As PelbeVel.vmHost
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.getVMHostByUUID(InstanceUUID)
                    Else
                        Return Nothing
                    End If

                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the agent's StorageData for one datastore ID. An empty DatastoreID, no match or an
    ''' exception each give Nothing.
    ''' </summary>
    Public Function vmInfrastructure_getvmDatastoreByDatastoreID(vmInfrastructureID As String, DatastoreID As String) As PelbeVel.StorageData
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(DatastoreID) Then
                        Return vmConnection.vmAgent.getDatastoreData(DatastoreID)
                    Else
                        Return Nothing
                    End If

                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks a host up by managed object reference rather than UUID, with the same Nothing results
    ''' on an empty MoRef, no match or an exception.
    ''' </summary>
    Public Function vmInfrastructure_getvmHostByMoRef(ByVal vmInfrastructureID As String, ByVal MoRef As String) As PelbeVel.vmHost
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(MoRef) Then
                        Return vmConnection.vmAgent.getVMHostByMoRef(MoRef)
                    Else
                        Return Nothing
                    End If

                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Forwards a process start in the guest, with the given credential, path, arguments and
    ''' working directory, and returns the agent's result. An empty InstanceUUID gives Status False.
    ''' A Nothing Credential skips the entry and the scan continues; if the scan ends without a
    ''' Return, the function gives Nothing.
    ''' </summary>
    Public Function vmInfrastructure_RunProcessInGuestByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String, Credential As PelbeVel.DeviceCredential, Path As String, Arguments As String, WorkingDirectory As String) As PelbeVel.VMActionResult
        Dim vmResult As New PelbeVel.VMActionResult
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        If Not IsNothing(Credential) Then
                            Return vmConnection.vmAgent.RunProcessInGuestByInstanceUUID(InstanceUUID, Credential, Path, Arguments, WorkingDirectory)
                        End If
                    Else
                        vmResult.Status = False
                        vmResult.StatusText = "No InstanceUUID found, Run Proccess In guest Aborted"
                        Return vmResult
                    End If
                End If
            Next
        Catch ex As Exception
            vmResult.Status = False
            vmResult.StatusText = ex.Message.ToString
            Return vmResult
        End Try
    End Function

    Public Function vmInfrastructure_StopProcessInGuestByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String, Credential As PelbeVel.DeviceCredential, Path As String, Arguments As String, WorkingDirectory As String) As PelbeVel.VMActionResult
        Dim vmResult As New PelbeVel.VMActionResult
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Dim deviceCredential = mdDefaults.ServerDBlog.GetDeviceCredential(vmConnection.Infrastructure.vmCredentialID)
                        If Not IsNothing(deviceCredential) Then
                        End If
                    Else
                        vmResult.Status = False
                        vmResult.StatusText = "No InstanceUUID found"
                        Return vmResult
                    End If
                End If
            Next
        Catch ex As Exception
            vmResult.Status = False
            vmResult.StatusText = ex.Message.ToString
            Return vmResult
        End Try
    End Function

    ''' <summary>
    ''' Passes the service start request and the credential to the agent of the first matching entry
    ''' and returns its result. An empty InstanceUUID gives Status False, an exception gives Status
    ''' False with only the exception message, and no match gives Nothing.
    ''' </summary>
    Public Function vmInfrastructure_StartWindowsServiceInvmGuest(vmInfrastructureID As String, InstanceUUID As String, WindowsService As String, Credential As PelbeVel.DeviceCredential) As PelbeVel.VMActionResult
        Dim vmResult As New PelbeVel.VMActionResult
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.StartWindowsServiceInGuestByInstanceUUID(InstanceUUID, Credential, WindowsService)
                    Else
                        vmResult.Status = False
                        vmResult.StatusText = "No InstanceUUID found"
                        Return vmResult
                    End If
                End If
            Next
        Catch ex As Exception
            vmResult.Status = False
            vmResult.StatusText = ex.Message.ToString
            Return vmResult
        End Try
    End Function

    ''' <summary>
    ''' Mirrors the start method with StopWindowsServiceInGuestByInstanceUUID, and has the same
    ''' results for a missing UUID, an exception and no match.
    ''' </summary>
    Public Function vmInfrastructure_StopWindowsServiceInvmGuest(vmInfrastructureID As String, InstanceUUID As String, WindowsService As String, Credential As PelbeVel.DeviceCredential) As PelbeVel.VMActionResult
        Dim vmResult As New PelbeVel.VMActionResult
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower = vmInfrastructureID.ToLower Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.StopWindowsServiceInGuestByInstanceUUID(InstanceUUID, Credential, WindowsService)
                    Else
                        vmResult.Status = False
                        vmResult.StatusText = "No InstanceUUID found"
                        Return vmResult
                    End If
                End If
            Next
        Catch ex As Exception
            vmResult.Status = False
            vmResult.StatusText = ex.Message.ToString
            Return vmResult
        End Try
    End Function

    ''' <summary>
    ''' Returns the agent's answer on whether Path exists in the guest. An empty InstanceUUID gives
    ''' Status False. A Nothing Credential skips the entry, and a scan ending without a Return gives
    ''' Nothing.
    ''' </summary>
    Public Function vmInfrastructure_CheckIfDirectoryExistInvmGuest(vmInfrastructureID As String, InstanceUUID As String, Path As String, Credential As PelbeVel.DeviceCredential) As PelbeVel.VMActionResult
        Dim vmResult As New PelbeVel.VMActionResult
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        If Not IsNothing(Credential) Then
                            Return vmConnection.vmAgent.CheckDirectoryExistInGuestByInstanceUUID(InstanceUUID, Credential, Path)
                        End If
                    Else
                        vmResult.Status = False
                        vmResult.StatusText = "No InstanceUUID found"
                        Return vmResult
                    End If
                End If
            Next
        Catch ex As Exception
            vmResult.Status = False
            vmResult.StatusText = ex.Message.ToString
            Return vmResult
        End Try
    End Function

    ''' <summary>
    ''' Forwards directory creation, including the CreateParentDirectories flag, and returns the
    ''' agent's result. The credential is passed on without a Nothing check, and no matching entry
    ''' gives Nothing.
    ''' </summary>
    Public Function vmInfrastructure_CreateDirectoryInvmGuest(vmInfrastructureID As String, InstanceUUID As String, DirectoryPath As String, CreateParentDirectories As Boolean, Credential As PelbeVel.DeviceCredential) As PelbeVel.VMActionResult
        Dim vmResult As New PelbeVel.VMActionResult
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.CreateDirectoryInGuestByInstanceUUID(InstanceUUID, Credential, DirectoryPath, CreateParentDirectories)
                    Else
                        vmResult.Status = False
                        vmResult.StatusText = "No InstanceUUID found"
                        Return vmResult
                    End If

                End If
            Next
        Catch ex As Exception
            vmResult.Status = False
            vmResult.StatusText = ex.Message.ToString
            Return vmResult
        End Try
    End Function

    ''' <summary>
    ''' Forwards directory deletion, including the DeleteRecursive flag. Unlike its neighbours, a
    ''' scan with no matching entry returns the fresh vmResult without setting Status or StatusText.
    ''' </summary>
    Public Function vmInfrastructure_DeleteDirectoryInvmGuest(vmInfrastructureID As String, InstanceUUID As String, DirectoryPath As String, DeleteRecursive As Boolean, Credential As PelbeVel.DeviceCredential) As PelbeVel.VMActionResult
        Dim vmResult As New PelbeVel.VMActionResult
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.DeleteDirectoryInGuestByInstanceUUID(InstanceUUID, Credential, DirectoryPath, DeleteRecursive)
                    Else
                        vmResult.Status = False
                        vmResult.StatusText = "No InstanceUUID found"
                        Return vmResult
                    End If

                End If
            Next
            Return vmResult

        Catch ex As Exception
            vmResult.Status = False
            vmResult.StatusText = ex.Message.ToString
            Return vmResult
        End Try
    End Function

    ''' <summary>
    ''' Returns the agent's answer on whether FilePath exists in the guest. An empty InstanceUUID
    ''' gives Status False, an exception gives the bare message, and no match gives Nothing.
    ''' </summary>
    Public Function vmInfrastructure_CheckIfFileExistInvmGuest(vmInfrastructureID As String, InstanceUUID As String, FilePath As String, Credential As PelbeVel.DeviceCredential) As PelbeVel.VMActionResult
        Dim vmResult As New PelbeVel.VMActionResult
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.CheckFileExistInGuestByInstanceUUID(InstanceUUID, Credential, FilePath)
                    Else
                        vmResult.Status = False
                        vmResult.StatusText = "No InstanceUUID found"
                        Return vmResult
                    End If

                End If
            Next
        Catch ex As Exception
            vmResult.Status = False
            vmResult.StatusText = ex.Message.ToString
            Return vmResult
        End Try
    End Function

    ''' <summary>
    ''' Forwards deletion of one file in the guest, with the same results for a missing UUID, an
    ''' exception and no match as the file check.
    ''' </summary>
    Public Function vmInfrastructure_DeleteFileInvmGuest(vmInfrastructureID As String, InstanceUUID As String, FilePath As String, Credential As PelbeVel.DeviceCredential) As PelbeVel.VMActionResult
        Dim vmResult As New PelbeVel.VMActionResult
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.DeleteFileInGuestByInstanceUUID(InstanceUUID, Credential, FilePath)
                    Else
                        vmResult.Status = False
                        vmResult.StatusText = "No InstanceUUID found"
                        Return vmResult
                    End If

                End If
            Next
        Catch ex As Exception
            vmResult.Status = False
            vmResult.StatusText = ex.Message.ToString
            Return vmResult
        End Try
    End Function

    ''' <summary>
    ''' Uploads every file found directly in a server folder to PathInguest in the guest, through
    ''' the agent of the first matching entry. A missing folder, an empty folder and an empty
    ''' InstanceUUID each give Status False with their own text. Success or failure of the agent
    ''' upload sets Status, and no matching entry gives Nothing.
    ''' </summary>
    Public Function vmInfrastructure_UploadFilesToVirtualMachineFromServerByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String, ServerPath As String, PathInguest As String, Credential As PelbeVel.DeviceCredential) As PelbeVel.VMActionResult
        Dim vmResult As New PelbeVel.VMActionResult
        Dim vmFiles As New List(Of String)
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        ' Directory.GetFiles without a pattern returns the full paths of files
                        ' directly in ServerPath, not those in subfolders. For example, a folder
                        ' holding three files and one subfolder yields three paths.
                        If IO.Directory.Exists(ServerPath) Then
                            vmFiles.AddRange(IO.Directory.GetFiles(ServerPath))
                            If Not IsNothing(vmFiles) Then
                                ' An empty folder is rejected before the agent is called, so no
                                ' upload is attempted with an empty list.
                                If vmFiles.Count = 0 Then
                                    vmResult.Status = False
                                    vmResult.StatusText = "Could not find any files to upload to Virtual Machine. Path : [" & ServerPath & "]"
                                    Return vmResult
                                End If
                            End If
                            ' All listed files go to PathInguest in a single agent call. The
                            ' agent's Status decides the result.
                            Dim upLoadRes = vmConnection.vmAgent.UploadFilesToGuestByInstanceUUID(InstanceUUID, vmFiles, PathInguest, Credential)
                            If upLoadRes.Status Then
                                vmResult.Status = True
                                vmResult.StatusText = "Upload files to Virtual Machine success"
                            Else
                                vmResult.Status = False
                                ' The agent's own StatusText is appended so the caller sees
                                ' the reason for the failure. Any exception in this method
                                ' ends in the Catch, which returns Status False with the message.
                                vmResult.StatusText = "Failed to upload files to Virtual Machine " & upLoadRes.StatusText
                            End If
                        Else
                            vmResult.Status = False
                            vmResult.StatusText = "Path with files to upload, does not exist on the server. Path : [" & ServerPath & "]"
                        End If
                        ' Only the first matching entry is tried, and the result is returned
                        ' whether the upload succeeded or not.
                        Return vmResult
                    Else
                        vmResult.Status = False
                        vmResult.StatusText = "No InstanceUUID found"
                        Return vmResult
                    End If

                End If
            Next
        Catch ex As Exception
            vmResult.Status = False
            vmResult.StatusText = "Error in vmInfrastructure_UploadFilesToVirtualMachineFromServerByInstanceUUID : " & ex.Message.ToString
            Return vmResult
        End Try
    End Function


    ''' <summary>
    ''' Returns the agent's list of running processes in the guest. An empty InstanceUUID, no match
    ''' or an exception each give Nothing.
    ''' </summary>
    Public Function vmInfrastructure_getAllRunningProcessesInvmGuestByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String, Credential As PelbeVel.DeviceCredential) As List(Of PelbeVel.vmProcessInfo)
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower = vmInfrastructureID.ToLower Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.getAllRunningProcessesInGuestByInstanceUUID(InstanceUUID, Credential)
                    Else
                        Return Nothing
                    End If

                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Passes through the agent's VMActionResult for a process looked up by name. An empty
    ''' InstanceUUID, no match or an exception give Nothing rather than a Status False result.
    ''' </summary>
    Public Function vmInfrastructure_checkIfExistRunningProcessInvmGuestByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String, Credential As PelbeVel.DeviceCredential, ProcessName As String) As PelbeVel.VMActionResult
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.checkIfExistRunningProcessInGuestByInstanceUUID(InstanceUUID, Credential, ProcessName)
                    Else
                        Return Nothing
                    End If

                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same as the name-based check, but matches the process by numeric ID, which is passed to the
    ''' agent as a Long.
    ''' </summary>
    Public Function vmInfrastructure_checkIfExistRunningProcessIDInvmGuestByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String, Credential As PelbeVel.DeviceCredential, ProcessID As Long) As PelbeVel.VMActionResult
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower() Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.CheckIfExistRunningProcessIDInGuestByInstanceUUID(InstanceUUID, Credential, ProcessID)
                    Else
                        Return Nothing
                    End If

                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Passes through the agent's guest family result. An empty InstanceUUID, no match or an
    ''' exception each give Nothing.
    ''' </summary>
    Public Function vmInfrastructure_getvmGuestFamilyByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String) As PelbeVel.VMActionResult
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower = vmInfrastructureID.ToLower Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.getvmguestFamilyByInstanceUUID(InstanceUUID)
                    Else
                        Return Nothing
                    End If

                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the agent's CPU performance data for the host UUID, or Nothing on an empty UUID, no
    ''' match or an exception.
    ''' </summary>
    Public Function vmInfrastructure_getvmHostCPUPerfByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String) As PelbeVel.CPUData
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower() = vmInfrastructureID.ToLower Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.getHostCPUPerf(InstanceUUID)
                    Else
                        Return Nothing
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the agent's memory performance data for the host UUID, with the same Nothing cases
    ''' as the CPU query.
    ''' </summary>
    Public Function vmInfrastructure_getvmHostMemoryPerfByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String) As PelbeVel.MemoryData
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower = vmInfrastructureID.ToLower Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.getHostMemPerf(InstanceUUID)
                    Else
                        Return Nothing
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Passes through the agent's hardware health sensor status as a VMActionResult, or Nothing on
    ''' an empty UUID, no match or an exception.
    ''' </summary>
    Public Function vmInfrastructure_getvmHostHardwareHealthByHostUUID(vmInfrastructureID As String, InstanceUUID As String) As PelbeVel.VMActionResult
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower = vmInfrastructureID.ToLower Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.getHostHardwareHealthSensorStatus(InstanceUUID)
                    Else
                        Return Nothing
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the agent's uptime for the host. An empty UUID, no match and an exception all return
    ''' 0, so callers cannot tell these from an uptime of zero.
    ''' </summary>
    Public Function vmInfrastructure_getvmHostSysUptimeByHostUUID(vmInfrastructureID As String, InstanceUUID As String) As Long
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower = vmInfrastructureID.ToLower Then
                    If Not String.IsNullOrEmpty(InstanceUUID) Then
                        Return vmConnection.vmAgent.getHostSysUptimeByHostUUID(InstanceUUID)
                    Else
                        Return 0
                    End If
                End If
            Next
            Return 0
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the agent's list of hardware health sensors for the host, or Nothing on an empty
    ''' HostUUID, no match or an exception.
    ''' </summary>
    Public Function vmInfrastructure_getvmHostHardwareHealthSensorsByHostUUID(vmInfrastructureID As String, HostUUID As String) As List(Of PelbeVel.vmHostHardwareHealthSensor)
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower = vmInfrastructureID.ToLower Then
                    If Not String.IsNullOrEmpty(HostUUID) Then
                        Return vmConnection.vmAgent.getHostHardwareHealthSensors(HostUUID)
                    Else
                        Return Nothing
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns the agent's availability data for the host. When the agent gives Nothing, when
    ''' HostUUID is empty, or on an exception, it builds a failure SNMP_Data instead, with Status
    ''' False, ResponseTime 0 and DataLoss 100. Only when no entry matches does it return Nothing.
    ''' </summary>
    Public Function vmInfrastructure_getvmHostAvailabilityState(vmInfrastructureID As String, HostUUID As String) As PelbeVel.SNMP_Data

        Try
            For Each vmConnection In vmInfrastructureConnectionList
                If vmConnection.Infrastructure.vmInfrastructureID.ToLower = vmInfrastructureID.ToLower Then
                    If Not String.IsNullOrEmpty(HostUUID) Then
                        Dim vmAvailabilitystatus = vmConnection.vmAgent.getHostAvailabilityStatusByHostUUID(HostUUID)
                        If Not IsNothing(vmAvailabilitystatus) Then
                            Return vmAvailabilitystatus
                        Else
                            vmAvailabilitystatus = New PelbeVel.SNMP_Data
                            vmAvailabilitystatus.Status = False
                            vmAvailabilitystatus.StatusText = "vmHost Availbility Monitor Failed"
                            vmAvailabilitystatus.ResponseTime = 0
                            vmAvailabilitystatus.DataLoss = 100
                            Return vmAvailabilitystatus
                        End If
                    Else
                        Dim vmAvailabilitystatus = New PelbeVel.SNMP_Data
                        vmAvailabilitystatus.Status = False
                        vmAvailabilitystatus.StatusText = "vmHost Availbility, Could find vmHost : " & HostUUID
                        vmAvailabilitystatus.ResponseTime = 0
                        vmAvailabilitystatus.DataLoss = 100
                        Return vmAvailabilitystatus
                    End If
                End If
            Next

        Catch ex As Exception
            Dim vmAvailabilitystatus = New PelbeVel.SNMP_Data
            vmAvailabilitystatus.Status = False
            vmAvailabilitystatus.StatusText = "Error in getvmHostAvailabilityState " & ex.Message.ToString
            vmAvailabilitystatus.ResponseTime = 0
            vmAvailabilitystatus.DataLoss = 100
            Return vmAvailabilitystatus
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Clears the delete mark set by the device sync so the record is kept. It works only on the
    ''' database and needs no connection to the infrastructure. InstanceUUID is checked before the
    ''' ID, and the Boolean from the database call decides Status.
    ''' </summary>
    Public Function vmInfrastructure_RemoveMarkForDelete(vmInfrastructureID As String, InstanceUUID As String) As PelbeVel.VMActionResult
        Dim vmResult As New PelbeVel.VMActionResult
        Try
            If String.IsNullOrEmpty(InstanceUUID) Then
                vmResult.Status = False
                vmResult.StatusText = "Missing InstanceUUID"
                Return vmResult
            End If
            If String.IsNullOrEmpty(vmInfrastructureID) Then
                vmResult.Status = False
                vmResult.StatusText = "Missing vmInfrastrunctureID"
                Return vmResult
            End If
            If mdDefaults.ServerDBlog.vmRemoveMarkForDeleteInfrastructureDeviceByvmInstanceUUID(vmInfrastructureID, InstanceUUID) Then
                vmResult.Status = True
                vmResult.StatusText = "Removed Mark For Delete for InstanceUUID " & InstanceUUID
            Else
                vmResult.Status = False
                vmResult.StatusText = "Failed to remove Mark for Delete for InstanceUUID " & InstanceUUID
            End If
            Return vmResult
        Catch ex As Exception
            vmResult.Status = False
            vmResult.StatusText = ex.Message.ToString
            Return vmResult
        End Try
    End Function

    ''' <summary>
    ''' Deletes the stored device for the ID and UUID pair through the database layer. This method
    ''' does not read MarkedForDelete itself; the Boolean from the database call decides Status, and
    ''' an exception gives Status False with the bare message.
    ''' </summary>
    Public Function vmInfrastructure_DeleteDeviceMarkedForDelete(vmInfrastructureID As String, InstanceUUID As String) As PelbeVel.VMActionResult
        Dim vmResult As New PelbeVel.VMActionResult
        Try
            If String.IsNullOrEmpty(InstanceUUID) Then
                vmResult.Status = False
                vmResult.StatusText = "Missing InstanceUUID"
                Return vmResult
            End If
            If String.IsNullOrEmpty(vmInfrastructureID) Then
                vmResult.Status = False
                vmResult.StatusText = "Missing vmInfrastrunctureID"
                Return vmResult
            End If
            If mdDefaults.ServerDBlog.vmDeleteInfrastructureDeviceByvmInstanceUUID(vmInfrastructureID, InstanceUUID) Then
                vmResult.Status = True
                vmResult.StatusText = "Deleted Device Marked for Delete for InstanceUUID " & InstanceUUID
            Else
                vmResult.Status = False
                vmResult.StatusText = "Failed to Delete Device Marked for Delete for InstanceUUID " & InstanceUUID
            End If
            Return vmResult
        Catch ex As Exception
            vmResult.Status = False
            vmResult.StatusText = ex.Message.ToString
            Return vmResult
        End Try
    End Function

End Class
