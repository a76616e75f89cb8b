' Collects Cisco hardware inventory for a device, and turns discovered power supplies and fans
' into monitor configurations. Entity collection first resolves the device's settings and finds
' its entry in the shared mHostObject host table. It then pulls the entity table either through
' the network agent or with a local SNMP query, and stores rows not yet in the database. The two
' discovery functions map each discovered asset to an active CORE monitor keyed by the asset
' index. Problems are reported through mdDefaults.ServerDBlog or by returning Nothing.
Imports NSSnmpInfo
Module HWInventory_Cisco
    ''' <summary>
    ''' Returns the entity list of the first matching host that yields records. If the device ID is
    ''' empty, no settings or matching host are found, or every query returns Nothing, the loop runs
    ''' out and the function returns Nothing. It also returns Nothing after an exception.
    ''' </summary>
    Function Collect_Cisco_Entity_Physical(deviceID As String) As List(Of PelbeVel.SNMP_CiscoEntityPhysical)
        Dim CiscoEntityPhysicals As List(Of PelbeVel.SNMP_CiscoEntityPhysical)
        Dim mDeviceSettings As PelbeVel.DeviceSettings
        Dim SNMPInfo As New NSSnmpInfo.SNMP_Info

        Try


            If Not String.IsNullOrEmpty(deviceID) Then
                mDeviceSettings = mdDefaults.getDeviceSettingsByDeviceID(deviceID)
                If Not IsNothing(mDeviceSettings) Then

                    For Each sDictionaryEntry As DictionaryEntry In mHostObject
                        ' Each entry's value is looked up again in mHostObject through its
                        ' late-bound ipaddress member, so the table is expected to hold SyslogHost
                        ' objects keyed by IP address. A failed lookup or cast throws, and the
                        ' function returns Nothing.
                        If CType(mHostObject(sDictionaryEntry.Value.ipaddress), SyslogHost).DeviceID = deviceID Then
                            ' A non-empty NetworkAgentID routes the query through that agent;
                            ' otherwise the entity table is read directly from the device's IP
                            ' address. Both outcomes, including success counts, are written
                            ' through SendErrorMessage.
                            If Not String.IsNullOrEmpty(mDeviceSettings.NetworkAgentID) Then
                                CiscoEntityPhysicals = NetworkAgent_Cisco_Entity.NetworkAgent_getCiscoEntityTable(mDeviceSettings.NetworkAgentID, mDeviceSettings.IPAddress, mDeviceSettings.CredentialSNMP)
                                If IsNothing(CiscoEntityPhysicals) Then
                                    mdDefaults.ServerDBlog.SendErrorMessage("Collect_Cisco_Entity_Physical (NetworkAgent)", "Could not get any records")
                                Else
                                    mdDefaults.ServerDBlog.SendErrorMessage("Collect_Cisco_Entity_Physical (NetworkAgent)", "Collected " & CiscoEntityPhysicals.Count & "Records")
                                End If
                            Else
                                CiscoEntityPhysicals = SNMPInfo.getCiscoEntityTable(mDeviceSettings.IPAddress, mDeviceSettings.CredentialSNMP)
                                If IsNothing(CiscoEntityPhysicals) Then
                                    mdDefaults.ServerDBlog.SendErrorMessage("Collect_Cisco_Entity_Physical (Local)", "Could not get any records")
                                Else
                                    mdDefaults.ServerDBlog.SendErrorMessage("Collect_Cisco_Entity_Physical (Local)", "Collected " & CiscoEntityPhysicals.Count & "Records")
                                End If

                            End If
                            ' When this host's query returned Nothing, the loop moves on to
                            ' further entries instead of returning.
                            If Not IsNothing(CiscoEntityPhysicals) Then
                                For Each CiscoEntityPhysical As PelbeVel.SNMP_CiscoEntityPhysical In CiscoEntityPhysicals
                                    ' DeviceID is set on each row before the check because the
                                    ' existence lookup keys on it together with Index, and the
                                    ' inserted row carries it.
                                    CiscoEntityPhysical.DeviceID = deviceID
                                    Dim CheckResult As PelbeVel.ActionResult = mdDefaults.ServerDBlog.CheckIfExist_Asset_EntityPhysical(CiscoEntityPhysical.DeviceID, CiscoEntityPhysical.Index)
                                    If CheckResult.Status = False Then
                                        mdDefaults.ServerDBlog.SendErrorMessage("Collect_Cisco_Entity_Physical", "Existence check failed for index " & CiscoEntityPhysical.Index & " : " & CheckResult.StatusText)
                                    End If
                                    If CheckResult.Status = True Then
                                        ' The existence answer is carried in StatusText, and
                                        ' Status True only means the check itself ran. If the
                                        ' check fails, the row is skipped and the failure is
                                        ' logged; a failed add is logged as well.
                                        If CheckResult.StatusText = "FALSE" Then
                                            Dim mAddResult As PelbeVel.ActionResult = mdDefaults.ServerDBlog.Add_Asset_HW_EntityPhysical(CiscoEntityPhysical)
                                            If mAddResult.Status = False Then
                                                mdDefaults.ServerDBlog.SendErrorMessage("Collect_Cisco_Entity_Physical", "Insert failed for index " & CiscoEntityPhysical.Index & " : " & mAddResult.StatusText)
                                            End If
                                        Else

                                        End If


                                    End If

                                Next
                                ' The returned reference is taken before Finally runs, so clearing
                                ' CiscoEntityPhysicals there does not affect what the caller
                                ' receives. The caller gets every row, whether newly inserted or
                                ' already present.
                                Return CiscoEntityPhysicals


                            End If


                        End If
                    Next
                Else

                End If
            End If
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("Collect_Cisco_Entity_Physical", "Error : " & ex.Message.ToString())
            Return Nothing
        Finally
            mDeviceSettings = Nothing
            CiscoEntityPhysicals = Nothing
            SNMPInfo = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns Nothing when PSU discovery returns Nothing or throws; an empty discovery result
    ''' gives an empty ArrayList. Each monitor stores the PSU index as text in OID and the PSU name
    ''' as its description, so the unit is identified by index rather than by a full OID path.
    ''' </summary>
    Public Function DiscoverHostResoucesHWHCiscoPSU(IPAddress As String, Cred As PelbeVel.DeviceCredential) As ArrayList
        Dim SNMPInfo As New NSSnmpInfo.SNMP_Info
        Dim HWEntitys_New As ArrayList
        Dim mMon As PelbeVel.SNMPMonitorConfiguration
        Dim HWEntitys_OID As List(Of PelbeVel.SNMP_Data_Value)
        Dim HW_Assets As List(Of PelbeVel.Asset_HW_PowerSupply)
        Dim mHWAsset As PelbeVel.Asset_HW_PowerSupply

        Try 'Try
            HWEntitys_New = New ArrayList
            HW_Assets = SNMPInfo.SNMP_HW_Discover_Cisco_PSU(IPAddress, Cred)
            If Not IsNothing(HW_Assets) Then
                For Each mHWAsset In HW_Assets
                    mMon = New PelbeVel.SNMPMonitorConfiguration
                    mMon.MonAgentType = PelbeVel.MonitorAgentType.CORE
                    mMon.MonType = PelbeVel.MonitorType.CISCO_PSU
                    mMon.OID = CStr(mHWAsset.Index)
                    mMon.Description = mHWAsset.Name
                    mMon.Active = True

                    HWEntitys_New.Add(mMon)
                Next
                ' Finally resets only the local variable, not the ArrayList already handed back.
                Return HWEntitys_New
            Else

                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        Finally
            HWEntitys_New = Nothing
            mMon = Nothing
            HWEntitys_OID = Nothing

            HW_Assets = Nothing

            SNMPInfo = Nothing


        End Try 'Try


    End Function
    ''' <summary>
    ''' Works the same way as the PSU discovery, but over SNMP_HW_Discover_Cisco_FAN results and
    ''' with monitor type CISCO_FAN. For example, a fan with Index 3 gives OID "3".
    ''' </summary>
    Public Function DiscoverHostResoucesHWHCiscoFAN(IPAddress As String, Cred As PelbeVel.DeviceCredential) As ArrayList
        Dim SNMPInfo As New NSSnmpInfo.SNMP_Info
        Dim HWEntitys_New As ArrayList
        Dim mMon As PelbeVel.SNMPMonitorConfiguration
        Dim HWEntitys_OID As List(Of PelbeVel.SNMP_Data_Value)
        Dim HW_Assets As List(Of PelbeVel.Asset_HW_FAN)
        Dim mHWAsset As PelbeVel.Asset_HW_FAN

        Try 'Try
            HWEntitys_New = New ArrayList
            HW_Assets = SNMPInfo.SNMP_HW_Discover_Cisco_FAN(IPAddress, Cred)
            If Not IsNothing(HW_Assets) Then
                For Each mHWAsset In HW_Assets
                    mMon = New PelbeVel.SNMPMonitorConfiguration
                    mMon.MonAgentType = PelbeVel.MonitorAgentType.CORE
                    mMon.MonType = PelbeVel.MonitorType.CISCO_FAN
                    mMon.OID = CStr(mHWAsset.Index)
                    mMon.Description = mHWAsset.Name
                    mMon.Active = True

                    HWEntitys_New.Add(mMon)
                Next
                Return HWEntitys_New
            Else

                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        Finally
            HWEntitys_New = Nothing
            mMon = Nothing
            HWEntitys_OID = Nothing

            HW_Assets = Nothing

            SNMPInfo = Nothing


        End Try 'Try


    End Function
End Module
