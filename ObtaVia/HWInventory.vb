Imports PelbeVel

Partial Module HWInventory

    ''' <summary>
    ''' Builds one inventory record for a device, choosing queries first by DeviceType and then by
    ''' its sysObjectID. In most branches a device whose Status is not 1 gets no SNMP traffic, but
    ''' it can still get a vendor name from its sysObjectID further down. Any exception returns
    ''' Nothing rather than a partial record.
    ''' </summary>
    Public Function HWInventoryDevice(device As DeviceSettings) As HWInventoryClass
        ' The five working strings start as "", so a field that no branch assigns reaches the
        ' record as an empty string. Most reads below follow one pattern: a Nothing result or a
        ' False Status gives "", and a True Status gives Value converted with CType. A Value that
        ' cannot be converted to String throws, and the Catch at the end then drops the whole
        ' record, not just that field.
        Try
            Dim sDeviceVendor As String = ""
            Dim sDeviceModel As String = ""
            Dim sSerialNumber As String = ""
            Dim sVendor As String = ""
            Dim sSoftwareVersion As String = ""
            ' A new SNMP_Info is created on every call, so no SNMP state carries over between
            ' devices.
            Dim objSNMPLocal As New NSSnmpInfo.SNMP_Info
            ' IOSSWITCH always queries directly with SNMPReadCommunity and version 1. It has no
            ' network-agent path.
            If device.DeviceType = "IOSSWITCH" Then
                ' Only an Up switch is queried. Any other status leaves all four fields empty. The
                ' vendor is then filled from the sysObjectID by the check after the branches, but
                ' only if a sysObjectID is set; otherwise the record is entirely empty.
                If device.Status = DeviceStatus.Up Then 'online
                    ' This placeholder is replaced by the first getSNMP_Data call. Every query in
                    ' this branch goes straight to the device with SNMPReadCommunity, so no agent
                    ' lookup is involved and ResultData always holds the latest direct read.
                    Dim ResultData As PelbeVel.SNMP_Data = New PelbeVel.SNMP_Data
                    'Entity Physical Serial Number
                    sDeviceModel = SNMPGetOctetStringByDeviceSettings(device, "1.3.6.1.4.1.9.5.1.2.16.0")
                    ' This direct read of the same Cisco OID, with version slot 1, sets
                    ' sDeviceModel again. A True Status gives its Value, and a False Status or
                    ' Nothing gives "". ResultData keeps this result until the serial read further
                    ' down replaces it.
                    ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.4.1.9.5.1.2.16.0", 1)
                    If Not IsNothing(ResultData) Then
                        If ResultData.Status = True Then
                            sDeviceModel = CType(ResultData.Value, String)
                        Else
                            sDeviceModel = ""
                        End If
                    Else
                        sDeviceModel = ""
                    End If

                    ' A one-entry list of starting OIDs for the GetNext walk: the Cisco column
                    ' ending 17, typed as a string, with Nothing as its starting value.
                    Dim pSearchOid As New ArrayList
                    Dim pDataValue As New PelbeVel.SNMP_Data_Value("1.3.6.1.4.1.9.5.1.3.1.1.17", PelbeVel.SNMP_DataType.SNMP_Str, Nothing)
                    Dim sDevice As New ArrayList
                    pSearchOid.Add(pDataValue)
                    ' Walks the column with GetNext. 161 is the standard SNMP agent port.
                    sDevice = objSNMPLocal.SNMPGetNextArray(device.IPAddress, device.SNMPReadCommunity, 1, pSearchOid, 5000, 3, 161)

                    ' When the walk returns Nothing, the model is blanked even if the direct read
                    ' above succeeded. Otherwise sDeviceModel is set again from the direct read
                    ' still held in ResultData, so the two reads must both succeed for a model to
                    ' survive.
                    If Not IsNothing(sDevice) Then
                        If sDevice.Count > 0 Then
                            For i As Integer = 0 To sDevice.Count - 1
                            Next
                        End If
                        If Not IsNothing(ResultData) AndAlso ResultData.Status = True Then
                            sDeviceModel = CType(ResultData.Value, String)
                        Else
                            sDeviceModel = ""
                        End If
                    Else
                        sDeviceModel = ""
                    End If

                    'entPhysicalModelName.17
                    ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.4.1.9.5.1.2.19.0", 1)
                    ' The serial comes from the Cisco scalar ending 2.19.0, read directly with
                    ' version slot 1. A failed read leaves it empty, and only the exact
                    ' sysObjectID cases further down try another OID for the serial.
                    If Not IsNothing(ResultData) Then
                        If ResultData.Status = True Then
                            sSerialNumber = CType(ResultData.Value, String)
                        Else
                            sSerialNumber = ""
                        End If
                    Else
                        sSerialNumber = ""
                    End If

                    'entPhysicalSoftwareRev
                    ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.4.1.9.5.1.3.1.1.20.3", 1)
                    ' First of up to three software-version reads. The test after this block
                    ' compares with "", and in Visual Basic that comparison is also True when the
                    ' converted Value is Nothing, so a Nothing value starts the fallback just as
                    ' an empty one does.
                    If Not IsNothing(ResultData) Then
                        If ResultData.Status = True Then
                            sSoftwareVersion = CType(ResultData.Value, String)
                        Else
                            sSoftwareVersion = ""
                        End If
                        ' This fallback chain for the software version runs only when the first
                        ' query returned an object. A Nothing result leaves sSoftwareVersion empty
                        ' without trying the other OIDs. Order: Cisco OID ending 20.3, then the
                        ' one ending 19.1, then ENTITY-MIB entPhysicalFirmwareRev at index 1.
                        If sSoftwareVersion = "" Then
                            ' Second attempt, the Cisco OID ending 19.1. Its result replaces
                            ' ResultData, so the Nothing check that follows guards the third
                            ' attempt in the same way the outer check guarded this one.
                            ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.4.1.9.5.1.3.1.1.19.1", 1)
                            If Not IsNothing(ResultData) Then
                                If ResultData.Status = True Then
                                    sSoftwareVersion = CType(ResultData.Value, String)
                                Else
                                    sSoftwareVersion = ""
                                End If
                                If sSoftwareVersion = "" Then
                                    ' Third attempt, ENTITY-MIB column 9 at index 1. It is reached
                                    ' only when both Cisco reads left the version empty or
                                    ' Nothing. Whatever it returns stands, unless the sysObjectID
                                    ' matches the Case list below.
                                    ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.2.1.47.1.1.1.1.9.1", 1)
                                    If Not IsNothing(ResultData) Then
                                        If ResultData.Status = True Then
                                            sSoftwareVersion = CType(ResultData.Value, String)
                                        Else
                                            sSoftwareVersion = ""
                                        End If
                                    Else
                                        sSoftwareVersion = ""
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' For these exact sysObjectIDs, the three values read above are replaced with
                    ' ENTITY-MIB entries at index 1001 instead of index 1. A failed read here
                    ' blanks the field even if the earlier read succeeded.
                    Select Case device.SNMP_SysObjectID
                        ' Matching is on the whole sysObjectID string. For example
                        ' "1.3.6.1.4.1.9.1.725" matches, while "1.3.6.1.4.1.9.1.7250" or the same
                        ' ID with a leading dot does not, and such a device keeps the values read
                        ' above.
                        Case "1.3.6.1.4.1.9.1.724", "1.3.6.1.4.1.9.1.725", "1.3.6.1.4.1.9.1.726", "1.3.6.1.4.1.9.1.727"
                            ' Catalyst 6509-NEB
                            'entPhysicalDescr
                            ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.2.1.47.1.1.1.1.13.1001", 1)
                            ' The model from ENTITY-MIB column 13 at index 1001 replaces whatever
                            ' the Cisco model read produced, including a successful one.
                            If Not IsNothing(ResultData) Then
                                If ResultData.Status = True Then
                                    sDeviceModel = CType(ResultData.Value, String)
                                Else
                                    sDeviceModel = ""
                                End If
                            Else
                                sDeviceModel = ""
                            End If

                            ' The serial from column 11 at index 1001 replaces the serial read
                            ' from the Cisco scalar above. A failed read here leaves the serial
                            ' empty with no further fallback.
                            ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.2.1.47.1.1.1.1.11.1001", 1)
                            If Not IsNothing(ResultData) Then
                                If ResultData.Status = True Then
                                    sSerialNumber = CType(ResultData.Value, String)
                                Else
                                    sSerialNumber = ""
                                End If
                            Else
                                sSerialNumber = ""
                            End If

                            ' The version from column 9 at index 1001 replaces the result of the
                            ' whole three-step chain above, even when that chain found a value.
                            ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.2.1.47.1.1.1.1.9.1001", 1)
                            If Not IsNothing(ResultData) Then
                                If ResultData.Status = True Then
                                    sSoftwareVersion = CType(ResultData.Value, String)
                                Else
                                    sSoftwareVersion = ""
                                End If
                            Else
                                sSoftwareVersion = ""
                            End If
                    End Select

                    ' Column 12 is entPhysicalMfgName. When it cannot be read, the vendor comes
                    ' from the name derived from the sysObjectID.
                    ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.2.1.47.1.1.1.1.12.1", 1)
                    ' This read runs for every Up switch, including the Catalyst IDs above, and
                    ' always at index 1. A switch that is not Up never reaches it, so its vendor
                    ' is set only by the fallback after the branches.
                    If Not IsNothing(ResultData) Then
                        If ResultData.Status = True Then
                            sDeviceVendor = CType(ResultData.Value, String)
                        Else
                            sDeviceVendor = getEnterpriseOIDName(device.SNMP_SysObjectID)
                        End If
                    Else
                        sDeviceVendor = getEnterpriseOIDName(device.SNMP_SysObjectID)
                    End If
                End If
            ElseIf device.DeviceType = "PIX" Then
                ' The same Up gate as the switch branch applies. A PIX that is not Up gets no
                ' reads, and only the closing fallback can fill its vendor.
                If device.Status = DeviceStatus.Up Then
                    Dim ResultData As PelbeVel.SNMP_Data = New PelbeVel.SNMP_Data

                    ' Routing rule used in every branch that has a network agent. A non-empty
                    ' NetworkAgentID sends the query through that agent with the whole
                    ' CredentialSNMP, and an empty one queries the device directly. When the ID is
                    ' set but NetworkAgentExist returns False, no query is sent and ResultData
                    ' keeps the object it held before this step.
                    If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                        'Main model name
                        If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                            ' ENTITY-MIB columns under 1.3.6.1.2.1.47.1.1.1.1 used in this
                            ' function: 2 description, 9 firmware revision, 10 software revision,
                            ' 11 serial number, 12 manufacturer name, 13 model name. The last
                            ' number is the entPhysicalIndex, which is 1 in most reads here.
                            ResultData = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, "1.3.6.1.2.1.47.1.1.1.1.13.1", device.CredentialSNMP, 10000)
                        End If
                    Else
                        ' The last argument of getSNMP_Data is the slot that takes
                        ' CredentialSNMP.ProtocolVersion here. Where this function passes a
                        ' literal 1 or 2 in that slot, the version is pinned instead of taken from
                        ' the device setting.
                        ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.CredentialSNMP.CommunityRead, "", "1.3.6.1.2.1.47.1.1.1.1.13.1", device.CredentialSNMP.ProtocolVersion)
                    End If
                    ' The model comes from column 13 at index 1. No second OID is tried for the
                    ' model in this branch, so a failed read leaves it empty in the record.
                    If Not IsNothing(ResultData) Then
                        If ResultData.Status = True Then
                            sDeviceModel = CType(ResultData.Value, String)
                        Else
                            sDeviceModel = ""
                        End If
                    Else
                        sDeviceModel = ""
                    End If
                    'Main serial number
                    If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                        ' NetworkAgentExist is called again before each read, so the agent is
                        ' looked up once per OID rather than once per device. Each field is routed
                        ' on its own.
                        If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                            ResultData = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, "1.3.6.1.2.1.47.1.1.1.1.11.1", device.CredentialSNMP, 10000)
                        End If
                    Else
                        ' The direct path here reads with CredentialSNMP.CommunityRead and the
                        ' device's own protocol version, unlike the switch branch above, which
                        ' uses SNMPReadCommunity with version slot 1.
                        ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.CredentialSNMP.CommunityRead, "", "1.3.6.1.2.1.47.1.1.1.1.11.1", device.CredentialSNMP.ProtocolVersion)
                    End If

                    If Not IsNothing(ResultData) Then
                        If ResultData.Status = True Then
                            sSerialNumber = CType(ResultData.Value, String)
                        Else
                            sSerialNumber = ""
                        End If
                    Else
                        sSerialNumber = ""
                    End If

                    'Main part number
                    If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                        If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                            ' Column 10, the software revision, is what this branch stores as the
                            ' software version. No firmware column and no second OID are tried.
                            ResultData = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, "1.3.6.1.2.1.47.1.1.1.1.10.1", device.CredentialSNMP, 10000)
                        End If
                    Else
                        ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.CredentialSNMP.CommunityRead, "", "1.3.6.1.2.1.47.1.1.1.1.10.1", device.CredentialSNMP.ProtocolVersion)
                    End If
                    ' Each field is tried on its own. The version read runs even when the model
                    ' and serial reads both failed, and its outcome does not depend on theirs.
                    If Not IsNothing(ResultData) Then
                        If ResultData.Status = True Then
                            sSoftwareVersion = CType(ResultData.Value, String)
                        Else
                            sSoftwareVersion = ""
                        End If
                    Else
                        sSoftwareVersion = ""
                    End If

                    'Main Description
                    If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                        If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                            ' Column 12, the manufacturer name, becomes the vendor when the read
                            ' succeeds.
                            ResultData = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, "1.3.6.1.2.1.47.1.1.1.1.12.1", device.CredentialSNMP, 10000)
                        End If
                    Else
                        ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.CredentialSNMP.CommunityRead, "", "1.3.6.1.2.1.47.1.1.1.1.12.1", device.CredentialSNMP.ProtocolVersion)
                    End If
                    If Not IsNothing(ResultData) Then
                        If ResultData.Status = True Then
                            sDeviceVendor = CType(ResultData.Value, String)
                        Else
                            ' A reply with False Status falls back to the enterprise name from the
                            ' sysObjectID, the same as a Nothing result. The vendor therefore
                            ' stays empty only if that lookup also gives nothing.
                            sDeviceVendor = getEnterpriseOIDName(device.SNMP_SysObjectID)
                        End If
                    Else
                        sDeviceVendor = getEnterpriseOIDName(device.SNMP_SysObjectID)
                    End If
                End If
            ElseIf device.DeviceType = "SYNOLOGYNAS" Then
                ' Synology devices are recognised by DeviceType alone. Their sysObjectID plays no
                ' part in choosing the OIDs read below, and a device that is not Up gets the fixed
                ' vendor literal neither.
                If device.Status = DeviceStatus.Up Then
                    Dim ResultData As PelbeVel.SNMP_Data = New PelbeVel.SNMP_Data
                    'Model Name
                    If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                        If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                            ' All three Synology reads are scalars under enterprise 6574 ending in
                            ' .0, the SNMP instance suffix for a single-valued object, so no table
                            ' index is involved.
                            ResultData = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, "1.3.6.1.4.1.6574.1.5.1.0", device.CredentialSNMP, 10000)
                        End If
                    Else
                        ' Direct Synology reads use CredentialSNMP.CommunityRead and the device's
                        ' configured protocol version, the same as the PIX branch.
                        ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.CredentialSNMP.CommunityRead, "", "1.3.6.1.4.1.6574.1.5.1.0", device.CredentialSNMP.ProtocolVersion)
                    End If
                    If Not IsNothing(ResultData) Then
                        If ResultData.Status = True Then
                            sDeviceModel = CType(ResultData.Value, String)
                        Else
                            sDeviceModel = ""
                        End If
                    Else
                        sDeviceModel = ""
                    End If
                    'Serial Number
                    If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                        If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                            ' The serial comes from the Synology scalar ending 5.2.0 and is routed
                            ' the same way as the model read above.
                            ResultData = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, "1.3.6.1.4.1.6574.1.5.2.0", device.CredentialSNMP, 10000)
                        End If
                    Else
                        ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.CredentialSNMP.CommunityRead, "", "1.3.6.1.4.1.6574.1.5.2.0", device.CredentialSNMP.ProtocolVersion)
                    End If
                    If Not IsNothing(ResultData) Then
                        If ResultData.Status = True Then
                            sSerialNumber = CType(ResultData.Value, String)
                        Else
                            sSerialNumber = ""
                        End If
                    Else
                        sSerialNumber = ""
                    End If

                    'DSM
                    If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                        If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                            ' The scalar ending 5.3.0 is stored as the software version. A failed
                            ' read leaves it empty.
                            ResultData = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, "1.3.6.1.4.1.6574.1.5.3.0", device.CredentialSNMP, 10000)
                        End If
                    Else
                        ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.CredentialSNMP.CommunityRead, "", "1.3.6.1.4.1.6574.1.5.3.0", device.CredentialSNMP.ProtocolVersion)
                    End If
                    If Not IsNothing(ResultData) Then
                        If ResultData.Status = True Then
                            sSoftwareVersion = CType(ResultData.Value, String)
                        Else
                            sSoftwareVersion = ""
                        End If
                    Else
                        sSoftwareVersion = ""
                    End If

                    ' The vendor is a fixed literal for this type, so getEnterpriseOIDName is not
                    ' consulted even when a sysObjectID is set.
                    sDeviceVendor = "Synology Inc."
                End If
            Else 'other devices
                ' The IsNothing guard keeps Contains from throwing. A device without a sysObjectID
                ' gets no vendor-specific queries in this branch.
                If Not IsNothing(device.SNMP_SysObjectID) Then
                    ' Contains matches a substring, not a whole enterprise number. The HP and
                    ' Cisco tests append a dot so that only the whole number matches, but the
                    ' other tests can still match a longer number. The order of these ElseIf
                    ' tests therefore decides which vendor wins. A narrower prefix must come
                    ' before a broader one that is a substring of it.
                    If (device.SNMP_SysObjectID & ".").Contains("1.3.6.1.4.1.11.") Then 'HP
                        ' The HP test above appends a dot before matching. For example
                        ' "1.3.6.1.4.1.11.2.3" becomes "1.3.6.1.4.1.11.2.3." and contains
                        ' "1.3.6.1.4.1.11.", while "1.3.6.1.4.1.110.1." does not. Only an Up HP
                        ' device is queried; any other status leaves the vendor to the closing
                        ' fallback.
                        If device.Status = DeviceStatus.Up Then
                            Dim ResultData As PelbeVel.SNMP_Data = New PelbeVel.SNMP_Data
                            'Sysmodel name
                            ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.4.1.11.2.36.1.1.2.5.0", 1)
                            ' HP reads go directly to the device with SNMPReadCommunity and
                            ' version slot 1. This branch has no network-agent path, so
                            ' NetworkAgentID is ignored here.
                            If Not IsNothing(ResultData) Then
                                If ResultData.Status = True Then
                                    sDeviceModel = CType(ResultData.Value, String)
                                Else
                                    sDeviceModel = ""
                                End If
                            Else
                                sDeviceModel = ""
                            End If
                            'serial number
                            ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.4.1.11.2.36.1.1.2.9.0", 1)
                            ' Each HP field is read once from its own scalar with no fallback OID,
                            ' so an empty value here stays empty in the record.
                            If Not IsNothing(ResultData) Then
                                If ResultData.Status = True Then
                                    sSerialNumber = CType(ResultData.Value, String)
                                Else
                                    sSerialNumber = ""
                                End If
                            Else
                                sSerialNumber = ""
                            End If
                            'firmware ver
                            ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.4.1.11.2.36.1.1.2.6.0", 1)
                            ' The HP scalar ending 2.6.0 is stored as the software version.
                            If Not IsNothing(ResultData) Then
                                If ResultData.Status = True Then
                                    sSoftwareVersion = CType(ResultData.Value, String)
                                Else
                                    sSoftwareVersion = ""
                                End If
                            Else
                                sSoftwareVersion = ""
                            End If
                            ' Within this branch the vendor never comes from a device read. It is
                            ' always the name derived from the sysObjectID.
                            sDeviceVendor = getEnterpriseOIDName(device.SNMP_SysObjectID)
                        End If
                    ElseIf (device.SNMP_SysObjectID & ".").Contains("1.3.6.1.4.1.9.") Then 'Cisco
                        ' For an Up Cisco device the fields are filled in two passes. First, the
                        ' Select Case sets them for the exact sysObjectIDs it lists; then the
                        ' generic fallbacks read only the fields still empty. For example,
                        ' "1.3.6.1.4.1.9.1.1070" matches no Case, so all three fields come from
                        ' the fallbacks.
                        If device.Status = DeviceStatus.Up Then
                            ' Case strings are compared whole. Only these exact IDs, with no
                            ' leading dot and no suffix, select model-specific OIDs.
                            Select Case device.SNMP_SysObjectID
                                ' Firepower reads use entity indexes 149 and 22 rather than 1, so
                                ' the generic index-1 fallbacks below run only for fields these
                                ' reads leave empty.
                                Case "1.3.6.1.4.1.9.12.3.1.3.1812", "1.3.6.1.4.1.9.12.3.1.3.1824", "1.3.6.1.4.1.9.12.3.1.3.1843", "1.3.6.1.4.1.9.12.3.1.3.798"
                                    ' Cisco Firepower
                                    sDeviceModel = SNMPGetOctetStringByDeviceSettings(device, "1.3.6.1.2.1.47.1.1.1.1.2.149")
                                    ' The serial and software version come from entity index 22
                                    ' and the model from index 149, so in ENTITY-MIB terms they
                                    ' are read from different rows of the physical entity table.
                                    sSerialNumber = SNMPGetOctetStringByDeviceSettings(device, "1.3.6.1.2.1.47.1.1.1.1.11.22")
                                    sSoftwareVersion = SNMPGetOctetStringByDeviceSettings(device, "1.3.6.1.2.1.47.1.1.1.1.9.22")
                                    ' Setting the vendor here means the closing vendor fallback
                                    ' has nothing to do for this device, unless the derived name
                                    ' is empty.
                                    sDeviceVendor = getEnterpriseOIDName(device.SNMP_SysObjectID)
                                ' Each of these ASA sysObjectIDs selects the same set of reads.
                                Case "1.3.6.1.4.1.9.1.1069", "1.3.6.1.4.1.9.1.1279", "1.3.6.1.4.1.9.1.1631"
                                    ' Cisco ASA
                                    sDeviceModel = SNMPGetOctetStringByDeviceSettings(device, "1.3.6.1.4.1.14179.1.1.1.3.0")
                                    ' ASA model, serial and version come from scalars ending in .0
                                    ' under enterprise 14179, rather than from the Cisco tree or
                                    ' ENTITY-MIB.
                                    sSerialNumber = SNMPGetOctetStringByDeviceSettings(device, "1.3.6.1.4.1.14179.1.1.1.4.0")
                                    sSoftwareVersion = SNMPGetOctetStringByDeviceSettings(device, "1.3.6.1.4.1.14179.1.1.1.14.0")
                                    sDeviceVendor = getEnterpriseOIDName(device.SNMP_SysObjectID)
                                    sVendor = SNMPGetOctetStringByDeviceSettings(device, "1.3.6.1.4.1.14179.1.1.1.10.0")
                                Case "1.3.6.1.4.1.9.6.1.83.28.2"
                                    ' Cisco ESA
                                    sDeviceModel = SNMPGetOctetStringByDeviceSettings(device, "1.3.6.1.4.1.9.6.1.101.53.14.1.11.1")
                                    ' ESA values sit in one row, index 1, of a Cisco table: column
                                    ' 11 for the model, 5 for the serial and 2 for the version.
                                    sSerialNumber = SNMPGetOctetStringByDeviceSettings(device, "1.3.6.1.4.1.9.6.1.101.53.14.1.5.1")
                                    sSoftwareVersion = SNMPGetOctetStringByDeviceSettings(device, "1.3.6.1.4.1.9.6.1.101.53.14.1.2.1")
                                    sDeviceVendor = getEnterpriseOIDName(device.SNMP_SysObjectID)
                                    sVendor = SNMPGetOctetStringByDeviceSettings(device, "1.3.6.1.4.1.9.6.1.101.53.14.1.3.1")
                                Case "1.3.6.1.4.1.9.1.1317", "1.3.6.1.4.1.9.1.1226", "1.3.6.1.4.1.9.1.793"
                                    ' Cisco WAAS
                                    sDeviceModel = SNMPGetOctetStringByDeviceSettings(device, "1.3.6.1.4.1.9.5.1.3.1.1.17.1")
                                    ' WAAS reads columns 17, 26 and 19 of the Cisco table
                                    ' 9.5.1.3.1.1 at row 1 for the model, serial and version.
                                    sSerialNumber = SNMPGetOctetStringByDeviceSettings(device, "1.3.6.1.4.1.9.5.1.3.1.1.26.1")
                                    sSoftwareVersion = SNMPGetOctetStringByDeviceSettings(device, "1.3.6.1.4.1.9.5.1.3.1.1.19.1")
                                    sDeviceVendor = getEnterpriseOIDName(device.SNMP_SysObjectID)
                                    sVendor = SNMPGetOctetStringByDeviceSettings(device, "1.3.6.1.4.1.9.5.1.3.1.1.18.1")
                                Case "1.3.6.1.4.1.9.1.2593", "1.3.6.1.4.1.9.1.2494"
                                    ' Cisco WLC
                                    sDeviceModel = SNMPGetOctetStringByDeviceSettings(device, "1.3.6.1.2.1.47.1.1.1.1.13.1")
                                    ' WLC model and serial use ENTITY-MIB columns 13 and 11 at
                                    ' index 1, the same OIDs as the first fallbacks below.
                                    sSerialNumber = SNMPGetOctetStringByDeviceSettings(device, "1.3.6.1.2.1.47.1.1.1.1.11.1")
                                    sSoftwareVersion = SNMPGetOctetStringByDeviceSettings(device, "1.3.6.1.2.1.16.19.2")
                                    sDeviceVendor = getEnterpriseOIDName(device.SNMP_SysObjectID)
                                    ' This assignment replaces the version read just above, so for
                                    ' WLC devices the version comes from parsing SNMP_SysDescr. If
                                    ' parsing gives "" or Nothing, the version fallbacks below
                                    ' still run.
                                    sSoftwareVersion = SNMPgetIOSVersionFromSystemDescription(device.SNMP_SysDescr) '1.3.6.1.2.1.16.19.2 object instance missing on some versions
                            End Select

                            ' One ResultData serves all six fallback reads below. Each If guards
                            ' only its own read, so a field already set by the Select Case keeps
                            ' its value. For example, a Firepower device with a model but no
                            ' serial skips both model reads and runs the serial ones.
                            Dim ResultData As New PelbeVel.SNMP_Data
                            'serial number
                            If sDeviceModel = "" Then
                                ' Model fallback order: ENTITY-MIB column 13 at index 1 first,
                                ' then the Cisco column 17 at row 1. The second read runs only
                                ' when the first left the model empty or Nothing.
                                If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                                    If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                                        ResultData = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, "1.3.6.1.2.1.47.1.1.1.1.13.1", device.CredentialSNMP, 10000)
                                    End If
                                Else
                                    ' The direct path here uses SNMPReadCommunity with the version
                                    ' slot fixed at 1, while the agent path uses CredentialSNMP.
                                    ' The two paths can therefore read with different credentials.
                                    ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.2.1.47.1.1.1.1.13.1", 1)
                                End If
                                ' A False Status or a Nothing result resets the model to "", which
                                ' is what lets the next If try the second OID.
                                If Not IsNothing(ResultData) Then
                                    If ResultData.Status = True Then
                                        sDeviceModel = CType(ResultData.Value, String)
                                    Else
                                        sDeviceModel = ""
                                    End If
                                Else
                                    sDeviceModel = ""
                                End If
                            End If

                            ' This is the second model attempt. It sees the value left by the
                            ' first attempt or by the Select Case, so it never overwrites a model
                            ' that either of them found.
                            If sDeviceModel = "" Then
                                If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                                    If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                                        ResultData = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, ".1.3.6.1.4.1.9.5.1.3.1.1.17.1", device.CredentialSNMP, 10000)
                                    End If
                                Else
                                    ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", ".1.3.6.1.4.1.9.5.1.3.1.1.17.1", 1)
                                End If
                                If Not IsNothing(ResultData) Then
                                    If ResultData.Status = True Then
                                        sDeviceModel = CType(ResultData.Value, String)
                                    Else
                                        sDeviceModel = ""
                                    End If
                                Else
                                    sDeviceModel = ""
                                End If
                            End If

                            'part number
                            If sSerialNumber = "" Then
                                ' Serial fallback order: ENTITY-MIB column 11 at index 1 first,
                                ' then the Cisco scalar ending 3.6.3.0. As with the model, each
                                ' step runs only while the serial is still empty or Nothing.
                                If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                                    If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                                        ResultData = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, "1.3.6.1.2.1.47.1.1.1.1.11.1", device.CredentialSNMP, 10000)
                                    End If
                                Else
                                    ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.2.1.47.1.1.1.1.11.1", 1)
                                End If
                                If Not IsNothing(ResultData) Then
                                    If ResultData.Status = True Then
                                        sSerialNumber = CType(ResultData.Value, String)
                                    Else
                                        sSerialNumber = ""
                                    End If
                                Else
                                    sSerialNumber = ""
                                End If
                            End If

                            ' This is the last serial attempt. If it also fails, the record
                            ' carries an empty serial, because no further source is tried.
                            If sSerialNumber = "" Then
                                If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                                    If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                                        ResultData = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, ".1.3.6.1.4.1.9.3.6.3.0", device.CredentialSNMP, 10000)
                                    End If
                                Else
                                    ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", ".1.3.6.1.4.1.9.3.6.3.0", 1)
                                End If
                                If Not IsNothing(ResultData) Then
                                    If ResultData.Status = True Then
                                        sSerialNumber = CType(ResultData.Value, String)
                                    Else
                                        sSerialNumber = ""
                                    End If
                                Else
                                    sSerialNumber = ""
                                End If
                            End If

                            'Software version
                            If sSoftwareVersion = "" Then
                                ' Version fallback order: ENTITY-MIB column 10, the software
                                ' revision, at index 1 first, then the Cisco column 20 at row 1.
                                If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                                    If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                                        ResultData = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, "1.3.6.1.2.1.47.1.1.1.1.10.1", device.CredentialSNMP, 10000)
                                    End If
                                Else
                                    ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.2.1.47.1.1.1.1.10.1", 1)
                                End If
                                If Not IsNothing(ResultData) Then
                                    If ResultData.Status = True Then
                                        sSoftwareVersion = CType(ResultData.Value, String)
                                    Else
                                        sSoftwareVersion = ""
                                    End If
                                Else
                                    sSoftwareVersion = ""
                                End If
                            End If

                            ' This is the last version attempt. It is reached, for example, when a
                            ' WLC sysDescr yields no version and column 10 is also empty.
                            If sSoftwareVersion = "" Then
                                If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                                    If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                                        ResultData = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, ".1.3.6.1.4.1.9.5.1.3.1.1.20.1", device.CredentialSNMP, 10000)
                                    End If
                                Else
                                    ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", ".1.3.6.1.4.1.9.5.1.3.1.1.20.1", 1)
                                End If
                                If Not IsNothing(ResultData) Then
                                    If ResultData.Status = True Then
                                        sSoftwareVersion = CType(ResultData.Value, String)
                                    Else
                                        sSoftwareVersion = ""
                                    End If
                                Else
                                    sSoftwareVersion = ""
                                End If
                            End If

                            ' Every Up Cisco device, whether matched by a Case or not, ends with
                            ' the vendor name derived from the sysObjectID, the same call the Case
                            ' blocks make.
                            sDeviceVendor = getEnterpriseOIDName(device.SNMP_SysObjectID)
                        End If
                    ElseIf device.SNMP_SysObjectID.Contains("1.3.6.1.4.1.1981") Then 'Alteon
                        ' The Alteon test has no trailing dot, so any sysObjectID containing this
                        ' text matches, unless the HP or Cisco test matched first. Only an Up
                        ' device is queried.
                        If device.Status = DeviceStatus.Up Then
                            Dim ResultData As New PelbeVel.SNMP_Data
                            ' GetNext on a column OID returns the value of the column's first row,
                            ' so no row index is needed.
                            ResultData = objSNMPLocal.getNextSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.3.94.1.6.1.7", 1)
                            ' Both Alteon reads use the experimental subtree 1.3.6.1.3 with
                            ' SNMPReadCommunity and version slot 1. No software version is read,
                            ' so it stays "" in the record.
                            If Not IsNothing(ResultData) Then
                                If ResultData.Status = True Then
                                    sDeviceModel = CType(ResultData.Value, String)
                                Else
                                    sDeviceModel = ""
                                End If
                            Else
                                sDeviceModel = ""
                            End If

                            ' Column 8 of the same table, again read through GetNext, gives the
                            ' serial.
                            ResultData = objSNMPLocal.getNextSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.3.94.1.6.1.8", 1)
                            If Not IsNothing(ResultData) Then
                                If ResultData.Status = True Then
                                    sSerialNumber = CType(ResultData.Value, String)
                                Else
                                    sSerialNumber = ""
                                End If
                            Else
                                sSerialNumber = ""
                            End If
                            ' The vendor is set here only for an Up Alteon device. Otherwise it
                            ' comes from the closing fallback.
                            sDeviceVendor = getEnterpriseOIDName(device.SNMP_SysObjectID)
                        End If
                    ElseIf device.SNMP_SysObjectID.Contains("1.3.6.1.4.1.3417") Then 'Juniper
                        ' Juniper is the only sysObjectID branch with an explicit case for a
                        ' device that is not Up, covered by the ElseIf at the end of this block.
                        If device.Status = DeviceStatus.Up Then
                            Dim ResultData As New PelbeVel.SNMP_Data
                            ' Model and version come from scalars under the experimental subtree
                            ' 1.3.6.1.3.25.17. The serial is never read in this branch and stays
                            ' empty.
                            ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.3.25.17.2.2.0", 1)
                            If Not IsNothing(ResultData) Then
                                If ResultData.Status = True Then
                                    sDeviceModel = CType(ResultData.Value, String)
                                Else
                                    sDeviceModel = ""
                                End If
                            Else
                                sDeviceModel = ""
                            End If

                            ' The version read goes directly to the device with version slot 1,
                            ' like the model read.
                            ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.3.25.17.2.3.0", 1)
                            If Not IsNothing(ResultData) Then
                                If ResultData.Status = True Then
                                    sSoftwareVersion = CType(ResultData.Value, String)
                                Else
                                    sSoftwareVersion = ""
                                End If
                            Else
                                sSoftwareVersion = ""
                            End If
                            sDeviceVendor = getEnterpriseOIDName(device.SNMP_SysObjectID)
                        ElseIf device.SNMP_SysObjectID.Length > 0 Then
                            ' A device that is not Up but has a non-empty sysObjectID gets the
                            ' vendor name here without any query. The result equals what the
                            ' closing fallback would give.
                            sDeviceVendor = getEnterpriseOIDName(device.SNMP_SysObjectID)
                        End If
                    ElseIf device.SNMP_SysObjectID.Contains("1.3.6.1.4.1.789.2.3") Then 'NETAPP
                        ' The NetApp test uses the longer prefix 789.2.3, so other sysObjectIDs
                        ' under 789 do not take this branch.
                        If device.Status = DeviceStatus.Up Then
                            Dim ResultData As New PelbeVel.SNMP_Data
                            ' NetApp is always queried directly, with the version slot fixed at 2.
                            ' It has no network-agent path.
                            ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.4.1.789.1.1.5.0", 2)
                            ' Model, serial and version are three scalars under 789.1.1, each read
                            ' once with version slot 2. A failed read leaves its field empty, with
                            ' no fallback.
                            If Not IsNothing(ResultData) Then
                                If ResultData.Status = True Then
                                    sDeviceModel = CType(ResultData.Value, String)
                                Else
                                    sDeviceModel = ""
                                End If
                            Else
                                sDeviceModel = ""
                            End If

                            ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.4.1.789.1.1.9.0", 2)
                            If Not IsNothing(ResultData) Then
                                If ResultData.Status = True Then
                                    sSerialNumber = CType(ResultData.Value, String)
                                Else
                                    sSerialNumber = ""
                                End If
                            Else
                                sSerialNumber = ""
                            End If

                            ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.4.1.789.1.1.6.0", 2)
                            If Not IsNothing(ResultData) Then
                                If ResultData.Status = True Then
                                    sSoftwareVersion = CType(ResultData.Value, String)
                                Else
                                    sSoftwareVersion = ""
                                End If
                            Else
                                sSoftwareVersion = ""
                            End If
                            ' The vendor for an Up NetApp comes from the sysObjectID, not from a
                            ' device read.
                            sDeviceVendor = getEnterpriseOIDName(device.SNMP_SysObjectID)
                        End If
                    ElseIf device.SNMP_SysObjectID.Contains("1.3.6.1.4.1.12740.17.1") Then 'COHESITY
                        ' Cohesity is queried only when Up. The model is built from two reads, the
                        ' first held in ResultData and the second in ResultData2, both made
                        ' directly with version slot 2.
                        If device.Status = DeviceStatus.Up Then
                            Dim ResultData As New PelbeVel.SNMP_Data
                            ' The first half of the model comes from column 1 of the Cohesity
                            ' table at row 1.
                            ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.4.1.12740.2.1.11.1.1.1", 2)
                            Dim ResultData2 As New PelbeVel.SNMP_Data
                            ' The second half comes from column 9 of the same row.
                            ResultData2 = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.4.1.12740.2.1.11.1.9.1", 2)
                            If Not IsNothing(ResultData2) Then
                                ' Only two conditions are tested: ResultData2 has True Status and
                                ' ResultData is not Nothing. When both hold, the two values are
                                ' joined; otherwise the model is "".
                                If ResultData2.Status = True AndAlso Not IsNothing(ResultData) Then
                                    ' The model is the two values joined by one space. For
                                    ' example, values "A" and "B" give "A B".
                                    sDeviceModel = CType(ResultData.Value, String) + " " + CType(ResultData2.Value, String)
                                Else
                                    sDeviceModel = ""
                                End If
                            Else
                                sDeviceModel = ""
                            End If

                            ' ResultData2 is reused for the serial, column 2 of the same row. No
                            ' software version is read for Cohesity, so that field stays "".
                            ResultData2 = objSNMPLocal.getSNMP_Data(device.IPAddress, device.SNMPReadCommunity, "", "1.3.6.1.4.1.12740.2.1.11.1.2.1", 2)
                            If Not IsNothing(ResultData2) Then
                                If ResultData2.Status = True Then
                                    sSerialNumber = CType(ResultData2.Value, String)
                                Else
                                    sSerialNumber = ""
                                End If
                            Else
                                sSerialNumber = ""
                            End If

                            sDeviceVendor = getEnterpriseOIDName(device.SNMP_SysObjectID)
                        End If
                    ElseIf device.SNMP_SysObjectID.Contains("1.3.6.1.4.1.5951") Then 'Ruckus (Brocade)
                        ' Ruckus keeps one result variable per field. ResultData2 and ResultData3
                        ' start as Nothing, so when the agent lookup skips their reads, the serial
                        ' and version end up empty.
                        If device.Status = DeviceStatus.Up Then
                            Dim ResultData As New PelbeVel.SNMP_Data
                            Dim ResultData2 As PelbeVel.SNMP_Data = Nothing
                            Dim ResultData3 As PelbeVel.SNMP_Data = Nothing

                            If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                                If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                                    ResultData = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, "1.3.6.1.4.1.5951.4.1.1.11.0", device.CredentialSNMP, 10000)
                                End If
                            Else
                                ' The direct path takes CredentialSNMP.CommunityRead but fixes the
                                ' version slot at 2, while the agent path passes the full
                                ' CredentialSNMP.
                                ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.CredentialSNMP.CommunityRead, "", "1.3.6.1.4.1.5951.4.1.1.11.0", 2)
                            End If
                            ' The model comes from the Ruckus scalar ending 1.1.11.0.
                            If Not IsNothing(ResultData) Then
                                If ResultData.Status = True Then
                                    sDeviceModel = CType(ResultData.Value, String)
                                Else
                                    sDeviceModel = ""
                                End If
                            Else
                                sDeviceModel = ""
                            End If

                            ' The serial comes from the scalar ending 1.1.14.0. When the agent is
                            ' missing, ResultData2 stays Nothing and the serial is empty.
                            If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                                If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                                    ResultData2 = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, "1.3.6.1.4.1.5951.4.1.1.14.0", device.CredentialSNMP, 10000)
                                End If
                            Else
                                ResultData2 = objSNMPLocal.getSNMP_Data(device.IPAddress, device.CredentialSNMP.CommunityRead, "", "1.3.6.1.4.1.5951.4.1.1.14.0", 2)
                            End If
                            If Not IsNothing(ResultData2) Then
                                If ResultData2.Status = True Then
                                    sSerialNumber = CType(ResultData2.Value, String)
                                Else
                                    sSerialNumber = ""
                                End If
                            Else
                                sSerialNumber = ""
                            End If

                            If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                                If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                                    ResultData3 = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, "1.3.6.1.4.1.5951.4.1.1.1.0", device.CredentialSNMP, 10000)
                                End If
                            Else
                                ResultData3 = objSNMPLocal.getSNMP_Data(device.IPAddress, device.CredentialSNMP.CommunityRead, "", "1.3.6.1.4.1.5951.4.1.1.1.0", 2)
                            End If
                            If Not IsNothing(ResultData3) Then
                                If ResultData3.Status = True Then
                                    sSoftwareVersion = CType(ResultData3.Value, String)
                                Else
                                    sSoftwareVersion = ""
                                End If
                            Else
                                sSoftwareVersion = ""
                            End If

                            ' An Up Ruckus device always gets the vendor name derived from the
                            ' sysObjectID.
                            sDeviceVendor = getEnterpriseOIDName(device.SNMP_SysObjectID)
                        End If
                    ElseIf device.SNMP_SysObjectID.Contains("1.3.6.1.4.1.24681") Then 'Qnap
                        ' The QNAP branch uses five result variables, one per read, four of them
                        ' starting as Nothing. All reads use ENTITY-MIB index 1, and the direct
                        ' path fixes the version slot at 2.
                        If device.Status = DeviceStatus.Up Then
                            Dim ResultData As New PelbeVel.SNMP_Data
                            Dim ResultData2 As PelbeVel.SNMP_Data = Nothing
                            Dim ResultData3 As PelbeVel.SNMP_Data = Nothing
                            Dim ResultData4 As PelbeVel.SNMP_Data = Nothing
                            Dim ResultData5 As PelbeVel.SNMP_Data = Nothing
                            If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                                If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                                    ResultData = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, "1.3.6.1.2.1.47.1.1.1.1.13.1", device.CredentialSNMP, 10000)
                                End If
                            Else
                                ' The model comes from column 13 at index 1, read with
                                ' CredentialSNMP.CommunityRead when no agent ID is set.
                                ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.CredentialSNMP.CommunityRead, "", "1.3.6.1.2.1.47.1.1.1.1.13.1", 2)
                            End If
                            If Not IsNothing(ResultData) Then
                                If ResultData.Status = True Then
                                    sDeviceModel = CType(ResultData.Value, String)
                                Else
                                    sDeviceModel = ""
                                End If
                            Else
                                sDeviceModel = ""
                            End If

                            ' The serial comes from column 11 at index 1. With a missing agent,
                            ' ResultData2 stays Nothing and the serial is empty.
                            If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                                If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                                    ResultData2 = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, "1.3.6.1.2.1.47.1.1.1.1.11.1", device.CredentialSNMP, 10000)
                                End If
                            Else
                                ResultData2 = objSNMPLocal.getSNMP_Data(device.IPAddress, device.CredentialSNMP.CommunityRead, "", "1.3.6.1.2.1.47.1.1.1.1.11.1", 2)
                            End If
                            If Not IsNothing(ResultData2) Then
                                If ResultData2.Status = True Then
                                    sSerialNumber = CType(ResultData2.Value, String)
                                Else
                                    sSerialNumber = ""
                                End If
                            Else
                                sSerialNumber = ""
                            End If

                            ' Column 10 at index 1 is stored as the software version.
                            If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                                If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                                    ResultData3 = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, "1.3.6.1.2.1.47.1.1.1.1.10.1", device.CredentialSNMP, 10000)
                                End If
                            Else
                                ResultData3 = objSNMPLocal.getSNMP_Data(device.IPAddress, device.CredentialSNMP.CommunityRead, "", "1.3.6.1.2.1.47.1.1.1.1.10.1", 2)
                            End If
                            If Not IsNothing(ResultData3) Then
                                If ResultData3.Status = True Then
                                    sSoftwareVersion = CType(ResultData3.Value, String)
                                Else
                                    sSoftwareVersion = ""
                                End If
                            Else
                                sSoftwareVersion = ""
                            End If

                            If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                                If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                                    ResultData4 = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, "1.3.6.1.2.1.47.1.1.1.1.10.1", device.CredentialSNMP, 10000)
                                End If
                            Else
                                ResultData4 = objSNMPLocal.getSNMP_Data(device.IPAddress, device.CredentialSNMP.CommunityRead, "", "1.3.6.1.2.1.47.1.1.1.1.10.1", 2)
                            End If
                            If Not IsNothing(ResultData4) Then
                                If ResultData4.Status = True Then
                                    sVendor = CType(ResultData4.Value, String)
                                Else
                                    sVendor = ""
                                End If
                            Else
                                sVendor = ""
                            End If

                            If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                                If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                                    ResultData5 = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, "1.3.6.1.2.1.47.1.1.1.1.12.1", device.CredentialSNMP, 10000)
                                End If
                            Else
                                ResultData5 = objSNMPLocal.getSNMP_Data(device.IPAddress, device.CredentialSNMP.CommunityRead, "", "1.3.6.1.2.1.47.1.1.1.1.12.1", 2)
                            End If
                            ' If the manufacturer name is unreadable, sDeviceVendor is set empty so
                            ' that the check after the branches fills the vendor from the
                            ' sysObjectID.
                            If Not IsNothing(ResultData5) Then
                                ' Unlike most branches, a failed vendor read here does not call
                                ' getEnterpriseOIDName directly. The empty value is left for the
                                ' closing fallback, which gives the same name when a sysObjectID
                                ' is set.
                                If ResultData5.Status = True Then
                                    sDeviceVendor = CType(ResultData5.Value, String)
                                Else
                                    sDeviceVendor = ""
                                End If
                            Else
                                sDeviceVendor = ""
                            End If

                        End If
                    ElseIf device.SNMP_SysObjectID.Contains("1.3.6.1.4.1.318") Then 'Apc
                        ' The APC test has no trailing dot, so it matches any sysObjectID
                        ' containing 1.3.6.1.4.1.318. For example, "1.3.6.1.4.1.3183.1" also
                        ' matches, unless an earlier test caught it first.
                        If device.Status = DeviceStatus.Up Then
                            Dim ResultData As New PelbeVel.SNMP_Data
                            Dim ResultData2 As PelbeVel.SNMP_Data = Nothing
                            Dim ResultData3 As PelbeVel.SNMP_Data = Nothing
                            If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                                If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                                    ' Model, serial and version come from three scalars in the
                                    ' same APC group, ending 2.5.0, 2.3.0 and 2.1.0.
                                    ResultData = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, "1.3.6.1.4.1.318.1.1.1.1.2.5.0", device.CredentialSNMP, 10000)
                                End If
                            Else
                                ResultData = objSNMPLocal.getSNMP_Data(device.IPAddress, device.CredentialSNMP.CommunityRead, "", "1.3.6.1.4.1.318.1.1.1.1.2.5.0", 2)
                            End If
                            If Not IsNothing(ResultData) Then
                                If ResultData.Status = True Then
                                    sDeviceModel = CType(ResultData.Value, String)
                                Else
                                    sDeviceModel = ""
                                End If
                            Else
                                sDeviceModel = ""
                            End If

                            If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                                If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                                    ' ResultData2 starts as Nothing, so with a missing agent the
                                    ' serial is empty.
                                    ResultData2 = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, "1.3.6.1.4.1.318.1.1.1.1.2.3.0", device.CredentialSNMP, 10000)
                                End If
                            Else
                                ResultData2 = objSNMPLocal.getSNMP_Data(device.IPAddress, device.CredentialSNMP.CommunityRead, "", "1.3.6.1.4.1.318.1.1.1.1.2.3.0", 2)
                            End If
                            If Not IsNothing(ResultData2) Then
                                If ResultData2.Status = True Then
                                    sSerialNumber = CType(ResultData2.Value, String)
                                Else
                                    sSerialNumber = ""
                                End If
                            Else
                                sSerialNumber = ""
                            End If

                            If Not String.IsNullOrEmpty(device.NetworkAgentID) Then
                                If NetworkAgentService.NetworkAgentExist(device.NetworkAgentID) = True Then
                                    ResultData3 = NetworkAgentService.NetworkAgent_SNMPGet(device.NetworkAgentID, device.IPAddress, "1.3.6.1.4.1.318.1.1.1.1.2.1.0", device.CredentialSNMP, 10000)
                                End If
                            Else
                                ResultData3 = objSNMPLocal.getSNMP_Data(device.IPAddress, device.CredentialSNMP.CommunityRead, "", "1.3.6.1.4.1.318.1.1.1.1.2.1.0", 2)
                            End If
                            If Not IsNothing(ResultData3) Then
                                If ResultData3.Status = True Then
                                    sSoftwareVersion = CType(ResultData3.Value, String)
                                Else
                                    sSoftwareVersion = ""
                                End If
                            Else
                                sSoftwareVersion = ""
                            End If

                            ' APC has no manufacturer-name read, so the vendor always comes from
                            ' the sysObjectID.
                            sDeviceVendor = getEnterpriseOIDName(device.SNMP_SysObjectID)
                        End If
                    ElseIf device.SNMP_SysObjectID = "1.3.6.1.4.1.674.11000.5000.100.2.1.7" Then 'DELL IDRAC 
                        ' This is an exact match only. Unlike the other vendor branches, no Status
                        ' check guards these reads, so a device that is not Up is still queried.
                        ' The software version is fixed at "" for this sysObjectID.
                        sDeviceModel = SNMPGetOctetStringByDeviceSettings(device, "1.3.6.1.4.1.674.11000.5000.100.4.1.1.4.1.3.1.1")
                        sSerialNumber = SNMPGetOctetStringByDeviceSettings(device, "1.3.6.1.4.1.674.11000.5000.100.4.1.1.3.1.5.1")
                        sSoftwareVersion = ""
                        sDeviceVendor = getEnterpriseOIDName(device.SNMP_SysObjectID)
                        sVendor = SNMPGetOctetStringByDeviceSettings(device, "1.3.6.1.4.1.674.11000.5000.100.4.1.1.3.1.6.1")
                    Else
                        ' Any other sysObjectID gets only the vendor name, with no SNMP reads,
                        ' whatever its Status.
                        sDeviceVendor = getEnterpriseOIDName(device.SNMP_SysObjectID)
                    End If
                End If
            End If
            ' Prints one comma-separated line per device. After host, IP and location, the columns
            ' are serial number, model, software version and vendor, following the mapping below.
            ' This runs before the vendor fallback, so the printed vendor can be empty even when
            ' the returned record has one.
            Console.WriteLine(device.HostName & ", " & device.IPAddress & ", " & device.SNMP_Location & ", " & sSerialNumber & ", " & sDeviceModel & ", " & sSoftwareVersion & ", " & sDeviceVendor)

            ' Last fallback for the vendor. Any branch that left it empty or Nothing gets the name
            ' derived from the sysObjectID. A device with no sysObjectID keeps an empty
            ' DeviceVendor.
            If String.IsNullOrEmpty(sDeviceVendor) Then
                If Not String.IsNullOrEmpty(device.SNMP_SysObjectID) Then
                    sDeviceVendor = getEnterpriseOIDName(device.SNMP_SysObjectID)
                End If
            End If

            ' A new record is built on each call. A field that CType left as Nothing stays Nothing
            ' here, while the Console line above prints it as empty, because string concatenation
            ' with & treats Nothing as "".
            Dim _HWInventoryClass As New HWInventoryClass
            _HWInventoryClass.SoftwareVersion = sSoftwareVersion
            _HWInventoryClass.DeviceModel = sDeviceModel
            _HWInventoryClass.SerialNumber = sSerialNumber
            _HWInventoryClass.DeviceVendor = sDeviceVendor

            ' Assigning the function name and then returning it hands back this same record
            ' object.
            HWInventoryDevice = _HWInventoryClass

            Return HWInventoryDevice
        Catch ex As Exception
            ' Catches every exception, including one from a Nothing CredentialSNMP on the direct
            ' paths. Nothing is logged here, so the caller sees only a Nothing result.
            Return Nothing
        End Try
    End Function
End Module
