' Exposes the ISyslogServerManager operations for service-contract devices, AD audit connections,
' tags and their assignment to devices, network interfaces and monitors, plus MAC-vendor and
' enterprise-OID lookups, as part of CustomerManager, a MarshalByRefObject whose instances can be
' used by reference across application-domain boundaries. Nearly every method forwards to
' ServerDBlog and turns an exception into either a failed ActionResult or Nothing, so callers must
' check for both. The tag methods put rules over the data layer: they first call a ServerDBlog
' check whose ActionResult carries "TRUE" or "FALSE" in StatusText, and write only when that
' answer allows it. The two lookups at the end use dbLite_Services instead and refuse empty or
' non-positive input before querying.
Imports System.Threading
Imports PelbeVel

Partial Friend Class CustomerManager
    Inherits MarshalByRefObject
    Implements ISyslogServerManager

    ''' <summary>
    ''' Returns ServerDBlog's ActionResult unchanged on success; the local ar is used only when that
    ''' call throws, and then carries a fixed message without the exception detail.
    ''' </summary>
    Public Function Update_Asset_ServiceContractDevice_From_ServiceContract_By_SerialNumber(ByVal AssetDevice As Asset_ServiceContract_Device) As ActionResult Implements ISyslogServerManager.Update_Asset_ServiceContractDevice_From_ServiceContract_By_SerialNumber
        Dim ar As New ActionResult
        Try
            Return ServerDBlog.Update_Asset_ServiceContract_Device_In_ServiceContract(AssetDevice)
        Catch ex As Exception
            ar.Status = False
            ar.StatusText = "Error in CustomerManager Delete_Asset_ServiceContractDevice_From_ServiceContract_By_DeviceId"
            Return ar
        End Try
    End Function

    ''' <summary>
    ''' The existence answer comes entirely from ServerDBlog; an exception gives Status False with
    ''' no exception text, unlike the AD audit methods below, which append ex.Message.
    ''' </summary>
    Public Function CheckIfExist_Asset_ServiceContractDevice_ByDeviceId(ByVal DeviceId As String) As ActionResult Implements ISyslogServerManager.CheckIfExist_Asset_ServiceContractDevice_ByDeviceId
        Dim ar As New ActionResult
        Try
            Return ServerDBlog.CheckIfExist_Asset_ServiceContract_Device_ByDeviceID(DeviceId)
        Catch ex As Exception
            ar.Status = False
            ar.StatusText = "Error in CustomerManager Update_Asset_ServiceContractDevice_From_ServiceContract_By_SerialNumber"
            Return ar
        End Try
    End Function

    ''' <summary>
    ''' Both values are forwarded in the same order, contract ID first and serial number second.
    ''' </summary>
    Public Function CheckIfExist_Asset_ServiceContractDevice_In_ServicecontractByID_BySerialNumber(ByVal ServiceContractID As String, ByVal SerialNumber As String) As ActionResult Implements ISyslogServerManager.CheckIfExist_Asset_ServiceContractDevice_In_ServicecontractByID_BySerialNumber
        Dim ar As New ActionResult
        Try
            Return ServerDBlog.CheckIfExist_Asset_ServiceContractDevice_In_ServicecontractByID_BySerialNumber(ServiceContractID, SerialNumber)
        Catch ex As Exception
            ar.Status = False
            ar.StatusText = "Error in CustomerManager CheckIfExist_Asset_ServiceContractDevice_BySerialNumber"
            Return ar
        End Try
    End Function

    ''' <summary>
    ''' Gives Nothing rather than an empty list on an exception, so callers that loop over the
    ''' result must test for Nothing first.
    ''' </summary>
    Public Function Get_Asset_serviceContract_Devices_By_serviceContractId(ByVal ServiceContractId As String) As List(Of Asset_ServiceContract_Device) Implements ISyslogServerManager.Get_Asset_serviceContract_Devices_By_serviceContractId
        Try
            Return ServerDBlog.Get_Asset_ServiceContracts_Devices_ByServiceContractID(ServiceContractId)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function CheckIfExist_Asset_serviceContractDevice_By_SerialNumber(ByVal SerialNumber As String) As ActionResult Implements ISyslogServerManager.CheckIfExist_Asset_serviceContractDevice_By_SerialNumber
        Dim ar As New ActionResult
        Try
            Return ServerDBlog.CheckIfExist_Asset_ServiceContract_Device_BySerialNumber(SerialNumber)
        Catch ex As Exception
            ar.Status = False
            ar.StatusText = "Error in CustomerManager CheckIfExist_Asset_serviceContractDevice_In_ServiceContract_By_SerialNumber"
            Return ar
        End Try
    End Function

    ''' <summary>
    ''' Add, update and delete for AD audit connections append ex.Message to StatusText, so a remote
    ''' caller sees the underlying cause of the failure.
    ''' </summary>
    Public Function Add_AD_Audit_Connection(ByVal connection As AD_Audit_Connection) As ActionResult Implements ISyslogServerManager.Add_AD_Audit_Connection
        Dim ar As New ActionResult
        Try

            Return ServerDBlog.add_AD_Audit_Connection(connection)

        Catch ex As Exception
            ar.Status = False
            ar.StatusText = "Error in CustomerManager Add_AD_Audit_Connection " & ex.Message.ToString
            Return ar
        End Try

    End Function
    ''' <summary>
    ''' Nothing here also stands for an exception, so a Nothing result alone does not prove that no
    ''' connection has this ID.
    ''' </summary>
    Public Function Get_AD_Audit_Connection(ByVal ID As String) As AD_Audit_Connection Implements ISyslogServerManager.Get_AD_Audit_Connection
        Try
            Return ServerDBlog.get_AD_Audit_Connection(ID)

        Catch ex As Exception
            Return Nothing

        End Try
    End Function
    Public Function Get_AD_Audit_Connections() As List(Of AD_Audit_Connection) Implements ISyslogServerManager.Get_AD_Audit_Connections
        Try
            ' On an exception the caller gets Nothing, not an empty list.
            Return ServerDBlog.get_AD_Audit_Connections()

        Catch ex As Exception
            Return Nothing

        End Try
    End Function
    ''' <summary>
    ''' The ID string is passed on without any check here; any validation of it is left to
    ''' ServerDBlog.
    ''' </summary>
    Public Function Delete_AD_Audit_Connection(ByVal ID As String) As ActionResult Implements ISyslogServerManager.Delete_AD_Audit_Connection
        Dim ar As New ActionResult
        Try
            Return ServerDBlog.Delete_AD_Audit_Connection(ID)
        Catch ex As Exception
            ar.Status = False
            ar.StatusText = "Error in CustomerManager Delete_AD_Audit_Connection " & ex.Message.ToString
            Return ar
        End Try
    End Function
    Public Function Update_AD_Audit_Connection(ByVal Connection As AD_Audit_Connection) As ActionResult Implements ISyslogServerManager.Update_AD_Audit_Connection
        Dim ar As New ActionResult
        Try
            Return ServerDBlog.Update_AD_Audit_Connection(Connection)

        Catch ex As Exception
            ar.Status = False
            ar.StatusText = "Error in CustomerManager Update_AD_Audit_Connection " & ex.Message.ToString
            Return ar

        End Try
    End Function

    ''' <summary>
    ''' Adds a tag only after confirming the name is free: the check must come back with Status True
    ''' and StatusText "FALSE" before ServerDBlog.Tags_Add_Tag is called. For example, adding "Core"
    ''' while "Core" exists gives Status True with "TRUE", and the method returns the "already
    ''' exist" failure without writing anything.
    ''' </summary>
    Public Function Tags_Add_Tag(ByVal TagName As String, ByVal TagDescription As String) As ActionResult Implements ISyslogServerManager.Tags_Add_Tag
        Dim ar As New ActionResult
        Try
            If Not String.IsNullOrEmpty(TagName) Then
                Dim tagNameCheck = ServerDBlog.Tags_CheckIfExist_TagName(TagName)
                ' A Nothing result from the check counts as a failed lookup, never as "name is
                ' free".
                If Not IsNothing(tagNameCheck) Then
                    If tagNameCheck.Status Then
                        ' StatusText is compared exactly with "TRUE" and "FALSE"; any other text
                        ' with Status True matches neither branch and falls through to the generic
                        ' failure at the end of the Try.
                        If tagNameCheck.StatusText = "TRUE" Then
                            ar.Status = False
                            ar.StatusText = "Tag Name " & TagName & " already exist. Please choose another."
                            Return ar
                        ElseIf tagNameCheck.StatusText = "FALSE" Then
                            ' The name is passed exactly as given; unlike Tags_Edit_Tag, no case
                            ' folding happens here, so case handling is whatever
                            ' Tags_CheckIfExist_TagName does.
                            Return ServerDBlog.Tags_Add_Tag(TagName, TagDescription)
                        End If
                    Else
                        ' Status False means the check itself failed, so its StatusText is
                        ' appended to pass the cause on to the caller.
                        ar.Status = False
                        ar.StatusText = "Failed to check for Tag Name " & TagName & " : " & tagNameCheck.StatusText
                        Return ar
                    End If
                Else
                    ar.Status = False
                    ar.StatusText = "Failed to check for Tag Name " & TagName
                    Return ar
                End If
            End If
            ' Reached for a null or empty TagName, and also when the check succeeded with text
            ' other than "TRUE" or "FALSE".
            ar.Status = False
            ar.StatusText = "Failed to Add Tag Name, no Tag Name submitted."
            Return ar


        Catch ex As Exception
            ar.Status = False
            ar.StatusText = "Error in Add_Tag " & ex.Message.ToString
            Return ar

        End Try
    End Function

    ''' <summary>
    ''' Deletes the tag row first and then its device assignments; the second step runs only if the
    ''' first reported success. If the tag deletion fails, its own ActionResult is returned. If the
    ''' assignment cleanup fails or returns Nothing, the tag row is already gone and the caller gets
    ''' the generic "FALSE" failure.
    ''' </summary>
    Public Function Tags_Delete_ByTagId(ByVal TagId As String) As ActionResult Implements ISyslogServerManager.Tags_Delete_ByTagId
        Dim ar As New ActionResult
        Try
            Dim tagDeletion = ServerDBlog.Tags_Delete_Tag(TagId)
            If Not IsNothing(tagDeletion) Then
                If tagDeletion.Status Then
                    Dim assignmentsDeletion = ServerDBlog.Tags_Delete_Tag_From_Tags_DeviceId(TagId)
                    If Not IsNothing(assignmentsDeletion) Then
                        If assignmentsDeletion.Status Then
                            ' Success follows the data layer's convention: Status True with
                            ' StatusText "TRUE".
                            ar.Status = True
                            ar.StatusText = "TRUE"
                            Return ar
                        End If
                    End If

                Else
                    Return tagDeletion
                End If
            End If
            ' Reached when Tags_Delete_Tag returns Nothing, or when the assignment cleanup returns
            ' Nothing or Status False.
            ar.Status = False
            ar.StatusText = "FALSE"
            Return ar

        Catch ex As Exception
            ar.Status = False
            ar.StatusText = "Error in Tags_Delete_Tag " & ex.Message.ToString
            Return ar

        End Try
    End Function

    ''' <summary>
    ''' Updates a tag after three checks in order: the TagID must exist, the stored tag must be
    ''' readable, and a changed name must be free. Names are compared after ToUpper, so renaming
    ''' "core" to "Core" counts as unchanged and skips the name check. Renaming "core" to "edge"
    ''' goes ahead only if Tags_CheckIfExist_TagName answers "FALSE".
    ''' </summary>
    Public Function Tags_Edit_Tag(ByVal Tag As TagData) As PelbeVel.ActionResult Implements ISyslogServerManager.Tags_Edit_Tag
        Dim ar As New ActionResult
        Try
            If Not IsNothing(Tag) Then
                Dim tagIdCheck = ServerDBlog.Tags_CheckIfExist_TagId(Tag.TagID)
                If Not IsNothing(tagIdCheck) Then
                    If tagIdCheck.Status Then
                        If tagIdCheck.StatusText = "TRUE" Then
                            ' The stored tag is fetched so the new name can be compared with the
                            ' current one; without this step, keeping the same name would be
                            ' rejected as a duplicate of the tag itself.
                            Dim CurrentTag = ServerDBlog.Tags_Get_ByTagID(Tag.TagID)
                            If Not IsNothing(CurrentTag) Then
                                ' A Nothing TagName on either side throws here, and the Catch
                                ' block reports it.
                                If Not CurrentTag.TagName.ToUpper = Tag.TagName.ToUpper Then
                                    Dim tagNameCheck = ServerDBlog.Tags_CheckIfExist_TagName(Tag.TagName)
                                    ' If the name check returns Nothing or Status False, no branch
                                    ' returns, and control falls to the generic failure after the
                                    ' outer If.
                                    If Not IsNothing(tagNameCheck) Then
                                        If tagNameCheck.Status Then
                                            ' Any answer other than "FALSE", including unexpected
                                            ' text, is treated as the name being taken.
                                            If tagNameCheck.StatusText = "FALSE" Then
                                                Return ServerDBlog.Tags_Update_ByTag(Tag)
                                            Else
                                                ar.Status = False
                                                ar.StatusText = "Tagname " & Tag.TagName & " is already submitted."
                                                Return ar
                                            End If
                                        End If
                                    End If

                                Else
                                    Return ServerDBlog.Tags_Update_ByTag(Tag)
                                End If
                            Else
                                ar.Status = False
                                ar.StatusText = "Failed to check the updated Tag."
                                Return ar
                            End If
                        ElseIf tagIdCheck.StatusText = "FALSE" Then
                            ar.Status = False
                            ar.StatusText = "Tag does not exist."
                            Return ar
                        End If
                    ElseIf tagIdCheck.Status = False Then
                        ar.Status = False
                        ar.StatusText = "Tag does not exist."
                        Return ar
                    End If
                Else
                    ar.Status = False
                    ar.StatusText = "Failed to Update Tag " & Tag.TagName
                    Return ar
                End If
            Else
                ar.Status = False
                ar.StatusText = "Failed to Update Tag, no Tag submitted"
                Return ar
            End If
            ' Reached when the name check gave Nothing or Status False, or the ID check gave text
            ' other than "TRUE" or "FALSE"; Tag cannot be Nothing here because that case returned
            ' earlier.
            ar.Status = False
            ar.StatusText = "Failed to Update Tag " & Tag.TagName
            Return ar
        Catch ex As Exception
            ar.Status = False
            ar.StatusText = "Error in Tags_Edit_Tag " & ex.Message.ToString
            Return ar
        End Try
    End Function

    ''' <summary>
    ''' Passes the check result through unchanged, so callers get the same "TRUE"/"FALSE" StatusText
    ''' convention the tag methods above rely on.
    ''' </summary>
    Public Function Tags_CheckIfExist_ByTagName(ByVal TagName As String) As PelbeVel.ActionResult Implements ISyslogServerManager.Tags_CheckIfExist_ByTagName
        Dim ar As New ActionResult
        Try
            Return ServerDBlog.Tags_CheckIfExist_TagName(TagName)
        Catch ex As Exception
            ar.Status = False
            ar.StatusText = "Error in Tags_CheckIfExist_ByTagName " & ex.Message.ToString
            Return ar
        End Try
    End Function

    Public Function Tags_CheckIfExist_ByTagID(ByVal TagID As String) As PelbeVel.ActionResult Implements ISyslogServerManager.Tags_CheckIfExist_ByTagID
        Dim ar As New ActionResult
        Try
            Return ServerDBlog.Tags_CheckIfExist_TagId(TagID)
        Catch ex As Exception
            ar.Status = False
            ar.StatusText = "Error in Tags_CheckIfExist_ByTagId " & ex.Message.ToString
            Return ar
        End Try
    End Function

    ''' <summary>
    ''' The tag getters return Nothing on an exception, so Nothing does not by itself mean that no
    ''' tag matched.
    ''' </summary>
    Public Function Tags_Get_Tag_ByTagName(ByVal TagName As String) As TagData Implements ISyslogServerManager.Tags_Get_Tag_ByTagName
        Try
            Return ServerDBlog.Tags_Get_ByTagName(TagName)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function Tags_Get_Tag_ByTagID(ByVal TagID As String) As TagData Implements ISyslogServerManager.Tags_Get_Tag_ByTagID
        Try
            Return ServerDBlog.Tags_Get_ByTagID(TagID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function Tags_Get_All_Tags() As List(Of TagData) Implements ISyslogServerManager.Tags_Get_All_Tags
        Try
            Return ServerDBlog.Tags_Get_All_Tags()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function Tags_Get_Assigned_Tags_ByDeviceId(ByVal DeviceId As String) As List(Of TagData) Implements ISyslogServerManager.Tags_Get_Assigned_Tags_ByDeviceId
        Try
            Return ServerDBlog.Tags_Get_All_Tags_Assigned_ToDeviceID(DeviceId)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' TagName is forwarded as given; any pattern matching that "Like" implies is done inside
    ''' ServerDBlog.
    ''' </summary>
    Public Function Tags_Get_Tags_ByTagNameLike(ByVal TagName As String) As List(Of TagData) Implements ISyslogServerManager.Tags_Get_Tags_ByTagNameLike
        Try
            Return ServerDBlog.Tags_Get_Tags_ByTagNameLike(TagName)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns device IDs as strings, not device objects; callers need a separate lookup for the
    ''' devices.
    ''' </summary>
    Public Function Tags_Get_Assigned_DeviceID_ByTagId(ByVal TagID As String) As List(Of String) Implements ISyslogServerManager.Tags_Get_Assigned_DeviceID_ByTagId
        Try
            Return ServerDBlog.Tags_Get_Assigned_DeviceID_ByTagId(TagID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function Tags_Get_Assigned_DeviceID_ByTagNameLike(ByVal TagName As String) As List(Of String) Implements ISyslogServerManager.Tags_Get_Assigned_DeviceID_ByTagNameLike
        Try
            Return ServerDBlog.Tags_Get_Assigned_DeviceID_ByTagNameLike(TagName)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Assigns only when the pre-check reports Status True with "FALSE", so a tag is not assigned
    ''' twice to the same device; a second call with the same TagID and DeviceID returns "Tag
    ''' already assigned to device".
    ''' </summary>
    Public Function Tags_Assign_Tag_ToDevice(ByVal TagID As String, DeviceID As String) As ActionResult Implements ISyslogServerManager.Tags_Assign_Tag_ToDevice
        Dim ar As New ActionResult
        Try
            Dim assignmentCheck = ServerDBlog.Tags_CheckIf_TagIsAssigned_ToDevice(TagID, DeviceID)
            If Not IsNothing(assignmentCheck) Then
                If assignmentCheck.Status Then
                    If assignmentCheck.StatusText = "FALSE" Then
                        Return ServerDBlog.Tags_Assign_Tag_ToDevice(TagID, DeviceID)
                    ElseIf assignmentCheck.StatusText = "TRUE" Then
                        ar.Status = False
                        ar.StatusText = "Tag already assigned to device"
                        Return ar
                    End If
                End If
            End If
            ' Covers a pre-check that returned Nothing, one that failed, and one with unexpected
            ' StatusText; the caller is not told which of these happened.
            ar.Status = False
            ar.StatusText = "Failed to assign Tag to device"
            Return ar
        Catch ex As Exception
            ar.Status = False
            ar.StatusText = "Error in Tags_Assign_Tag_ToDevice " & ex.Message.ToString
            Return ar
        End Try
    End Function

    ''' <summary>
    ''' Unassigning has no pre-check here; the data layer's result is returned as is, even for a
    ''' pairing that was never assigned.
    ''' </summary>
    Public Function Tags_UnAssign_Tag_FromDevice(ByVal TagID As String, DeviceID As String) As ActionResult Implements ISyslogServerManager.Tags_UnAssign_Tag_FromDevice
        Dim ar As New ActionResult
        Try
            Return ServerDBlog.Tags_UnAssign_Tag_FromDevice(TagID, DeviceID)
        Catch ex As Exception
            ar.Status = False
            ar.StatusText = "Error in Tags_UnAssign_Tag_FromDevice " & ex.Message.ToString
            Return ar
        End Try
    End Function

    ''' <summary>
    ''' Same check-then-assign pattern as for devices, with the existence check keyed on TagID,
    ''' DeviceID and NetworkInterfaceID together.
    ''' </summary>
    Public Function Tags_Assign_Tag_ToNetworkInterface(ByVal TagID As String, DeviceID As String, NetworkInterfaceID As Integer) As ActionResult Implements ISyslogServerManager.Tags_Assign_Tag_ToNetworkInterface
        Dim ar As New ActionResult
        Try
            Dim assignmentCheck = ServerDBlog.Tags_CheckIf_TagIsAssigned_ToNetworkInterface(TagID, DeviceID, NetworkInterfaceID)
            If Not IsNothing(assignmentCheck) Then
                If assignmentCheck.Status Then
                    If assignmentCheck.StatusText = "FALSE" Then
                        Return ServerDBlog.Tags_Assign_Tag_ToNetworkInterface(TagID, DeviceID, NetworkInterfaceID)
                    ElseIf assignmentCheck.StatusText = "TRUE" Then
                        ar.Status = False
                        ar.StatusText = "Tag already assigned to NetworkInterface"
                        Return ar
                    End If
                End If
            End If
            ar.Status = False
            ar.StatusText = "Failed to assign Tag to NetworkInterface"
            Return ar
        Catch ex As Exception
            ar.Status = False
            ar.StatusText = "Error in Tags_Assign_Tag_ToNetworkInterface " & ex.Message.ToString
            Return ar
        End Try
    End Function

    Public Function Tags_UnAssign_Tag_FromNetworkInterface(ByVal TagID As String, DeviceID As String, NetworkInterfaceID As Integer) As ActionResult Implements ISyslogServerManager.Tags_UnAssign_Tag_FromNetworkInterface
        Dim ar As New ActionResult
        Try
            Return ServerDBlog.Tags_UnAssign_Tag_FromNetworkInterface(TagID, DeviceID, NetworkInterfaceID)
        Catch ex As Exception
            ar.Status = False
            ar.StatusText = "Error in Tags_UnAssign_Tag_FromNetworkInterface " & ex.Message.ToString
            Return ar
        End Try
    End Function

    Public Function Tags_Get_Assigned_Tags_ByNetworkInterface(ByVal DeviceId As String, NetworkInterfaceID As Integer) As List(Of TagData) Implements ISyslogServerManager.Tags_Get_Assigned_Tags_ByNetworkInterface
        Try
            Return ServerDBlog.Tags_Get_All_Tags_Assigned_ToNetworkInterface(DeviceId, NetworkInterfaceID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns interface status records of type SNMP_Interface_status, not bare interface IDs.
    ''' </summary>
    Public Function Tags_Get_NetworkInterfaces_Assigned_ByTagID(ByVal TagID As String) As List(Of SNMP_Interface_status) Implements ISyslogServerManager.Tags_Get_NetworkInterfaces_Assigned_ByTagID
        Try
            Return ServerDBlog.Tags_Get_Assigned_NetworkInterfaces_ByTagId(TagID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function Tags_Get_Monitors_Assigned_ByTagId(ByVal TagID As String) As List(Of SNMPMonitorConfiguration) Implements ISyslogServerManager.Tags_Get_Monitors_Assigned_ByTagId
        Try
            Return ServerDBlog.Tags_Get_Assigned_Monitors_ByTagId(TagID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same check-then-assign pattern again, keyed on TagID and the integer MonitorID.
    ''' </summary>
    Public Function Tags_Assign_Tag_ToMonitor(ByVal TagID As String, MonitorID As Integer) As ActionResult Implements ISyslogServerManager.Tags_Assign_Tag_ToMonitor
        Dim ar As New ActionResult
        Try
            Dim assignmentCheck = ServerDBlog.Tags_CheckIf_TagIsAssigned_ToMonitor(TagID, MonitorID)
            If Not IsNothing(assignmentCheck) Then
                If assignmentCheck.Status Then
                    If assignmentCheck.StatusText = "FALSE" Then
                        Return ServerDBlog.Tags_Assign_Tag_ToMonitor(TagID, MonitorID)
                    ElseIf assignmentCheck.StatusText = "TRUE" Then
                        ar.Status = False
                        ar.StatusText = "Tag already assigned to Monitor"
                        Return ar
                    End If
                End If
            End If
            ar.Status = False
            ar.StatusText = "Failed to assign Tag to Monitor"
            Return ar
        Catch ex As Exception
            ar.Status = False
            ar.StatusText = "Error in Tags_Assign_Tag_ToMonitor " & ex.Message.ToString
            Return ar
        End Try
    End Function

    ''' <summary>
    ''' No pre-check, as with the other unassign methods; ServerDBlog's result is passed straight
    ''' back.
    ''' </summary>
    Public Function Tags_UnAssign_Tag_FromMonitor(ByVal TagID As String, Monitorid As Integer) As ActionResult Implements ISyslogServerManager.Tags_UnAssign_Tag_FromMonitor
        Dim ar As New ActionResult
        Try
            Return ServerDBlog.Tags_UnAssign_Tag_FromMonitor(TagID, Monitorid)
        Catch ex As Exception
            ar.Status = False
            ar.StatusText = "Error in Tags_UnAssign_Tag_FromMonitor " & ex.Message.ToString
            Return ar
        End Try
    End Function

    Public Function Tags_Get_Assigned_Tags_ByMonitor(ByVal MonitorID As Integer) As List(Of TagData) Implements ISyslogServerManager.Tags_Get_Assigned_Tags_ByMonitor
        Try
            Return ServerDBlog.Tags_Get_All_Tags_Assigned_ToMonitorID(MonitorID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses dbLite_Services instead of ServerDBlog. A null or empty prefix returns Nothing without
    ''' querying, the same value an exception produces, so Nothing does not show which of the two
    ''' happened.
    ''' </summary>
    Public Function MAC_findMacVendorByMACPrefix(ByVal MacPrefix As String) As List(Of MACVendors) Implements ISyslogServerManager.MAC_findMacVendorByMACPrefix
        Try
            If Not String.IsNullOrEmpty(MacPrefix) Then
                Return dbLite_Services.findMacVendorByMacPrefix(MacPrefix)
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only positive OIDs are looked up; 0 or any negative value returns Nothing without a query.
    ''' </summary>
    Public Function OID_FindEnterprisesByOID(ByVal OID As Long) As List(Of Enterprises) Implements ISyslogServerManager.OID_FindEnterprisesByOID
        Try
            If OID > 0 Then
                Return dbLite_Services.findEnterprisesByOID(OID)
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
