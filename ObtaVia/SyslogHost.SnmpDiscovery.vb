Imports System.Xml.Serialization
Imports PelbeVel.mdSyslogFunctions
Imports PelbeVel.ThresholdProfile
Imports FGReport.clsReporting
Imports NSSnmpInfo.SNMP

Partial Public Class SyslogHost
#Region "Properties"

#End Region
#Region "SNMP Discovery"
    ''' <summary>
    ''' Refreshes DeviceConfiguration in one pass: agent inventory alone, or else WMI followed by
    ''' SNMP and hardware inventory, then saves. State is not read.
    ''' </summary>
    Public Sub SNMPDiscovery(ByVal State As Object)
        ' The Try wraps the whole run, the disabled check included, and its handler only logs. A
        ' caller therefore cannot tell from this Sub whether discovery finished or stopped part
        ' way.
        Try

            ' Disabled devices get status NotManaged and return without logging or saving, so this
            ' method does not persist that status.
            If DeviceConfiguration.State = PelbeVel.DeviceState.Disabled Then
                ' Status is overwritten whatever it held before, so a disabled device that was Up
                ' reads as NotManaged in memory from here on.
                DeviceConfiguration.Status = PelbeVel.DeviceStatus.NotManaged
                Exit Sub
            End If

            ' The start entry uses the source "Discovery", while both stop entries use
            ' "SNMPDiscovery". Start and stop lines for one device therefore carry different
            ' sources.
            RaiseEvent WriteToErrorLog("Discovery", "Discovery Started for " & DeviceConfiguration.IPAddress)
            ' Devices with discovery turned off, or not Up, skip every query but still reach
            ' the stop log and the save below.
            If DeviceConfiguration.SNMPDiscoveryEnable = True Then
                ' Status is only read here, never set. Whatever marked the device Up before this
                ' call decides whether any query runs. With any other status, every stored field
                ' is left as it was and saved unchanged.
                If DeviceConfiguration.Status = PelbeVel.DeviceStatus.Up Then
                    ' Devices with an installed agent take their details only from it. The fields
                    ' are updated, the device is saved and the method returns before any WMI or
                    ' SNMP query.
                    If DeviceConfiguration.AgentEnabled Then

                        ' The agent inventory is looked up by both DeviceID and IPAddress. A
                        ' Nothing result is handled below by leaving every field as it was.
                        Dim HWDiscovery As PelbeVel.HWInventoryClass
                        HWDiscovery = AgentService.AgentHWInventory(DeviceConfiguration.DeviceID, DeviceConfiguration.IPAddress)

                        ' Only non-empty agent values overwrite, so a partial inventory keeps the
                        ' earlier model, vendor, serial number or version.
                        If IsNothing(HWDiscovery) = False Then
                            If String.IsNullOrEmpty(HWDiscovery.DeviceModel) = False Then
                                DeviceConfiguration.DeviceModel = HWDiscovery.DeviceModel

                            End If
                            If String.IsNullOrEmpty(HWDiscovery.DeviceVendor) = False Then
                                DeviceConfiguration.DeviceVendor = HWDiscovery.DeviceVendor

                            End If
                            If String.IsNullOrEmpty(HWDiscovery.SerialNumber) = False Then
                                DeviceConfiguration.SerialNumber = HWDiscovery.SerialNumber

                            End If
                            If String.IsNullOrEmpty(HWDiscovery.SoftwareVersion) = False Then
                                DeviceConfiguration.SoftwareVersion = HWDiscovery.SoftwareVersion
                                ' The software version doubles as the system description for agent
                                ' devices, which never reach the SNMP description step.
                                DeviceConfiguration.SNMP_SysDescr = HWDiscovery.SoftwareVersion
                            End If
                            If String.IsNullOrEmpty(HWDiscovery.ProductVersion) = False Then
                            End If
                        End If
                        ' Logged under "SNMPDiscovery" even though no SNMP query runs on this
                        ' path.
                        RaiseEvent WriteToErrorLog("SNMPDiscovery", "Discovery Stopped for " & DeviceConfiguration.IPAddress)

                        ' The explicit save is needed because the Exit Sub below bypasses the
                        ' common save at the end of the method.
                        SaveDeviceConfiguration(DeviceConfiguration)
                        ' No Finally block follows, so nothing else in this method runs after this
                        ' exit.
                        Exit Sub
                    Else
                        ' WMI values are assigned unconditionally, empty ones included, and only
                        ' while the WMI agent exists and reports a connection. The SNMP steps
                        ' below still run afterwards.
                        If DeviceConfiguration.WMIEnable = True Then
                            ' WMIAgent is tested for Nothing before IsConnected is read. An agent
                            ' that was never created therefore only skips the WMI values and
                            ' raises no exception.
                            If IsNothing(WMIAgent) = False Then
                                If WMIAgent.IsConnected = True Then
                                    ' WMIgetSystemUpTime is read twice, once for the text form and
                                    ' once for the raw value, so the two may come from separate
                                    ' reads. The text form passes the value through
                                    ' getPrettyTimeFromSeconds.
                                    DeviceConfiguration.SNMP_SysUPTime = getPrettyTimeFromSeconds(WMIAgent.WMIgetSystemUpTime)
                                    DeviceConfiguration.AvailabilitySysUptime = WMIAgent.WMIgetSystemUpTime
                                    ' SoftwareVersion is filled in before the description check
                                    ' below copies it, so the description takes the operating
                                    ' system string from this same run.
                                    DeviceConfiguration.SoftwareVersion = WMIAgent.WMIgetSW_OperatingSystem
                                    ' The hardware inventory further down runs only when WMIEnable
                                    ' is False, which cannot hold on this branch. For WMI devices,
                                    ' the model, serial number and vendor read here are the values
                                    ' that get saved.
                                    DeviceConfiguration.DeviceModel = WMIAgent.WMIgetHW_Model
                                    DeviceConfiguration.SerialNumber = WMIAgent.WMIgetHW_IdentifyingNumber
                                    DeviceConfiguration.DeviceVendor = WMIAgent.WMIgetHW_Manufacturer
                                    ' Only a device without an SNMP credential takes this
                                    ' operating system string as its description. A device with
                                    ' one keeps the sysDescr from the description step below.
                                    If String.IsNullOrEmpty(DeviceConfiguration.CredentialSNMP_ID) Then
                                        DeviceConfiguration.SNMP_SysDescr = DeviceConfiguration.SoftwareVersion
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Every SNMP step, and the hardware inventory, requires a credential ID.
                    ' Without one, only the WMI values set above are saved.
                    If String.IsNullOrEmpty(DeviceConfiguration.CredentialSNMP_ID) = False Then

                        ' An empty stored ID is filled in silently. Only a change to an already
                        ' known ID is reported through SNMPDiscovery_Changed. Location, contact,
                        ' name and description follow the same pattern.
                        If String.IsNullOrEmpty(DeviceConfiguration.SNMP_SysObjectID) Then
                            ' snmpres starts as a new object rather than Nothing, so it can still
                            ' be read if the agent check below declines the call. In that case the
                            ' default Status of the new object decides the test further down.
                            Dim snmpres As New PelbeVel.SNMP_Data
                            ' With no network agent, the device is queried directly through
                            ' snmpClient. Otherwise the request goes through the named agent, but
                            ' only if NetworkAgentExist confirms it. When it does not, snmpres
                            ' keeps the freshly created SNMP_Data.
                            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                                ' The direct query receives the read community, the write
                                ' community and the protocol version as separate arguments. The
                                ' network-agent call below passes the whole CredentialSNMP object
                                ' instead.
                                snmpres = snmpClient.getSNMP_SysObjectID(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion, 3000, 3)
                            Else
                                If NetworkAgentService.NetworkAgentExist(DeviceConfiguration.NetworkAgentID) Then
                                    ' 1.3.6.1.2.1.1.2.0 is sysObjectID in the standard MIB-II
                                    ' system group. The later steps use 1.3.6.1.2.1.1.3.0 for
                                    ' uptime, .1.6.0 for location, .1.4.0 for contact, .1.5.0 for
                                    ' name and .1.1.0 for description.
                                    snmpres = NetworkAgentService.NetworkAgent_SNMPGet(DeviceConfiguration.NetworkAgentID, DeviceConfiguration.IPAddress, "1.3.6.1.2.1.1.2.0", DeviceConfiguration.CredentialSNMP, 3000)
                                End If
                            End If
                            If snmpres.Status = True Then
                                ' Prefixing "" turns a Nothing returned by ToString into an empty
                                ' string, so the StartsWith call below has a string to work on.
                                Dim sysObjectID As String = "" & snmpres.Value.ToString
                                ' IDs are kept without a leading dot, for example ".1.2.3" becomes
                                ' "1.2.3", so later runs compare like with like.
                                If sysObjectID.StartsWith(".") = True Then
                                    sysObjectID = sysObjectID.Remove(0, 1)
                                End If
                                ' debug_SNMPDiscovery only controls logging. The assignment below
                                ' runs whether or not the flag is set.
                                If debug_SNMPDiscovery Then
                                    RaiseEvent WriteToErrorLog("SNMPDiscovery " & DeviceConfiguration.IPAddress, "ObjectID " & sysObjectID.ToString)
                                End If
                                ' Trim runs after the dot check here. A fetched " .1.2.3" is
                                ' therefore first stored as ".1.2.3". On the next run that dot is
                                ' stripped before the comparison, and the trimmed fetch "1.2.3"
                                ' matches it.
                                DeviceConfiguration.SNMP_SysObjectID = Trim(sysObjectID)
                            End If
                            snmpres = Nothing
                        Else
                            ' Each If and Else block declares its own snmpres. A result from one
                            ' step cannot carry over into the next step.
                            Dim snmpres As New PelbeVel.SNMP_Data
                            ' The stored ID loses its leading dot before the comparison, so a
                            ' stored ".1.2.3" matches a fetched "1.2.3" and is not reported as
                            ' changed.
                            If DeviceConfiguration.SNMP_SysObjectID.StartsWith(".") = True Then
                                ' The stripped form is written back to DeviceConfiguration itself,
                                ' so it is saved even when the query below fails.
                                DeviceConfiguration.SNMP_SysObjectID = DeviceConfiguration.SNMP_SysObjectID.Remove(0, 1)
                            End If
                            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                                snmpres = snmpClient.getSNMP_SysObjectID(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion, 3000, 3)
                            Else
                                ' NetworkAgentExist is asked again at every step, not once per
                                ' run. If an agent disappears during a run, each remaining step
                                ' keeps its freshly created SNMP_Data.
                                If NetworkAgentService.NetworkAgentExist(DeviceConfiguration.NetworkAgentID) Then
                                    snmpres = NetworkAgentService.NetworkAgent_SNMPGet(DeviceConfiguration.NetworkAgentID, DeviceConfiguration.IPAddress, "1.3.6.1.2.1.1.2.0", DeviceConfiguration.CredentialSNMP, 3000)
                                End If
                            End If

                            ' A Nothing result and a failed Status are logged with different
                            ' messages. In both cases the stored ID stays as it was.
                            If IsNothing(snmpres) = False Then
                                If snmpres.Status = True Then
                                    ' Trim runs before the dot check here, so a value such as "
                                    ' .1.2.3" also loses its dot.
                                    Dim sysObjectID As String = Trim("" & snmpres.Value.ToString)
                                    If sysObjectID.StartsWith(".") = True Then
                                        sysObjectID = sysObjectID.Remove(0, 1)
                                    End If
                                    ' Example: the stored value is "1.2.3" and the fetched value
                                    ' is ".1.2.4". After stripping, the fetched value becomes
                                    ' "1.2.4" and differs, so the change message reads "SNMP
                                    ' ObjectID 1.2.3 changed to 1.2.4".
                                    If sysObjectID.Equals(DeviceConfiguration.SNMP_SysObjectID) = False Then
                                        If debug_SNMPDiscovery Then
                                            RaiseEvent WriteToErrorLog("SNMPDiscovery " & DeviceConfiguration.IPAddress, "ObjectID " & sysObjectID.ToString)
                                        End If
                                        ' The message is built from the stored value, so it must
                                        ' be raised before the assignment below overwrites it.
                                        ' Location, contact, name and description keep the same
                                        ' order.
                                        SNMPDiscovery_Changed("SNMP ObjectID " & DeviceConfiguration.SNMP_SysObjectID & " changed to " & Trim(sysObjectID.ToString))
                                        DeviceConfiguration.SNMP_SysObjectID = Trim(sysObjectID)
                                    Else
                                        ' An unchanged ID leaves DeviceConfiguration untouched and
                                        ' produces only a debug log entry.
                                        If debug_SNMPDiscovery Then
                                            RaiseEvent WriteToErrorLog("SNMPDiscovery " & DeviceConfiguration.IPAddress, "ObjectID " & sysObjectID.ToString)
                                        End If
                                    End If
                                Else
                                    ' Failure details from StatusText are logged only when
                                    ' debug_SNMPDiscovery is set. Without that flag, a failed
                                    ' query leaves no trace, and the stored field simply keeps its
                                    ' old value.
                                    If debug_SNMPDiscovery Then
                                        RaiseEvent WriteToErrorLog("Error in SNMPDiscovery " & DeviceConfiguration.IPAddress, "ObjectId " & snmpres.StatusText)
                                    End If
                                End If
                            Else
                                If debug_SNMPDiscovery Then
                                    RaiseEvent WriteToErrorLog("Error in SNMPDiscovery " & DeviceConfiguration.IPAddress, "ObjectId returned Nothing")
                                End If
                            End If
                        End If
                        ' Uptime is fetched the same way whether or not a value is stored. It
                        ' grows on every run, so it is overwritten without a change event.
                        If String.IsNullOrEmpty(DeviceConfiguration.SNMP_SysUPTime) Then
                            ' For a WMI device with an SNMP credential, a successful query here
                            ' replaces both uptime values the WMI step set earlier in this run. A
                            ' failed query leaves the WMI values in place.
                            Dim snmpres As New PelbeVel.SNMP_Data
                            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                                ' The direct uptime call takes the protocol version as its last
                                ' argument, after the two numeric ones. getSNMP_SysObjectID takes
                                ' it before them.
                                snmpres = snmpClient.get_SNMPUptimeWithResponse(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, 3000, 3, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                            Else
                                If NetworkAgentService.NetworkAgentExist(DeviceConfiguration.NetworkAgentID) Then
                                    snmpres = NetworkAgentService.NetworkAgent_SNMPGet(DeviceConfiguration.NetworkAgentID, DeviceConfiguration.IPAddress, "1.3.6.1.2.1.1.3.0", DeviceConfiguration.CredentialSNMP, 3000)
                                End If
                            End If
                            If IsNothing(snmpres) = False Then
                                If snmpres.Status = True Then
                                    Dim sysUpTime As String = ""
                                    ' 1.3.6.1.2.1.1.3.0 is sysUpTime, a TimeTicks count in
                                    ' hundredths of a second, so 8640000 is one day. The value is
                                    ' converted implicitly to Long. The raw number goes to
                                    ' AvailabilitySysUptime and the text form to SNMP_SysUPTime.
                                    Dim sysUptimeLong As Long = snmpres.Value
                                    ' Example: a Value of 17280000 is two days of ticks. That
                                    ' number goes unchanged into AvailabilitySysUptime, and only
                                    ' the text form passes through convertSysuptimeToStr.
                                    DeviceConfiguration.AvailabilitySysUptime = sysUptimeLong
                                    ' The converted Long is passed here, not the raw Value, so the
                                    ' text and the stored number come from the same conversion.
                                    sysUpTime = snmpClient.convertSysuptimeToStr(sysUptimeLong)

                                    DeviceConfiguration.SNMP_SysUPTime = sysUpTime
                                    If debug_SNMPDiscovery Then
                                        RaiseEvent WriteToErrorLog("Error in SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP SysUpTime " & DeviceConfiguration.SNMP_SysUPTime)
                                    End If
                                Else
                                    If debug_SNMPDiscovery Then
                                        RaiseEvent WriteToErrorLog("Error in SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP SysUpTime " & snmpres.StatusText)
                                    End If
                                End If

                            Else
                                If debug_SNMPDiscovery Then
                                    RaiseEvent WriteToErrorLog("Error in SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP SysUpTime returned Nothing")
                                End If
                            End If
                        Else
                            ' This refresh branch repeats the first-fetch uptime logic line for
                            ' line. A change to one branch needs the same change in the other.
                            Dim snmpres As New PelbeVel.SNMP_Data
                            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                                snmpres = snmpClient.get_SNMPUptimeWithResponse(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, 3000, 3, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                            Else
                                If NetworkAgentService.NetworkAgentExist(DeviceConfiguration.NetworkAgentID) Then
                                    snmpres = NetworkAgentService.NetworkAgent_SNMPGet(DeviceConfiguration.NetworkAgentID, DeviceConfiguration.IPAddress, "1.3.6.1.2.1.1.3.0", DeviceConfiguration.CredentialSNMP, 3000)
                                End If
                            End If
                            If IsNothing(snmpres) = False Then
                                If snmpres.Status = True Then
                                    Dim sysUpTime As String = ""
                                    Dim sysUptimeLong As Long = snmpres.Value
                                    DeviceConfiguration.AvailabilitySysUptime = sysUptimeLong
                                    sysUpTime = snmpClient.convertSysuptimeToStr(sysUptimeLong)
                                    DeviceConfiguration.SNMP_SysUPTime = sysUpTime
                                    If debug_SNMPDiscovery Then
                                        RaiseEvent WriteToErrorLog("SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP SysUpTime " & DeviceConfiguration.SNMP_SysUPTime)
                                    End If
                                Else
                                    If debug_SNMPDiscovery Then
                                        RaiseEvent WriteToErrorLog("Error in SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP SysUpTime " & snmpres.StatusText)
                                    End If
                                End If

                            Else
                                If debug_SNMPDiscovery Then
                                    RaiseEvent WriteToErrorLog("Error in SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP SysUpTime returned Nothing")
                                End If
                            End If
                        End If
                        ' An empty location counts as not stored. A device whose sysLocation is
                        ' itself empty takes the first-fetch branch on every run, so a later
                        ' change from empty to a real value is stored without a change message.
                        ' Contact, name and description behave the same way.
                        If String.IsNullOrEmpty(DeviceConfiguration.SNMP_Location) Then
                            Dim snmpres As New PelbeVel.SNMP_Data
                            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                                snmpres = snmpClient.getSNMP_SysLocation(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, 3000, 3,
                                                               DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                            Else
                                If NetworkAgentService.NetworkAgentExist(DeviceConfiguration.NetworkAgentID) Then
                                    snmpres = NetworkAgentService.NetworkAgent_SNMPGet(DeviceConfiguration.NetworkAgentID, DeviceConfiguration.IPAddress, "1.3.6.1.2.1.1.6.0", DeviceConfiguration.CredentialSNMP, 3000)
                                End If
                            End If
                            ' On the first fetch there is no comparison. Any successful value,
                            ' even an empty one, is trimmed and stored directly.
                            If snmpres.Status = True Then
                                Dim myLoc As String = Trim(snmpres.Value)
                                If debug_SNMPDiscovery Then
                                    RaiseEvent WriteToErrorLog("SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP Location " & myLoc)
                                End If
                                DeviceConfiguration.SNMP_Location = myLoc
                            Else
                                If debug_SNMPDiscovery Then
                                    RaiseEvent WriteToErrorLog("Error in SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP Location " & snmpres.StatusText)
                                End If
                            End If
                        Else
                            Dim snmpres As New PelbeVel.SNMP_Data
                            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                                snmpres = snmpClient.getSNMP_SysLocation(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, 3000, 3, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                            Else
                                If NetworkAgentService.NetworkAgentExist(DeviceConfiguration.NetworkAgentID) Then
                                    snmpres = NetworkAgentService.NetworkAgent_SNMPGet(DeviceConfiguration.NetworkAgentID, DeviceConfiguration.IPAddress, "1.3.6.1.2.1.1.6.0", DeviceConfiguration.CredentialSNMP, 3000)
                                End If
                            End If
                            If snmpres.Status = True Then
                                Dim myLoc As String
                                myLoc = Trim(snmpres.Value)
                                ' String.Equals is an ordinal, case-sensitive comparison. Stored
                                ' values are trimmed as well, so surrounding whitespace alone
                                ' never counts as a change.
                                If myLoc.Equals(DeviceConfiguration.SNMP_Location) = False Then
                                    If debug_SNMPDiscovery Then
                                        RaiseEvent WriteToErrorLog("SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP Location changed from " & DeviceConfiguration.SNMP_Location & " to " & myLoc)
                                    End If
                                    ' Only this message starts with the step name and the device
                                    ' address. The ObjectID, contact, name and description
                                    ' messages start with the field name, so code that reads
                                    ' SNMPDiscovery_Changed text sees different formats per field.
                                    SNMPDiscovery_Changed("SNMPDiscovery " & DeviceConfiguration.IPAddress & " SNMP Location changed from " & DeviceConfiguration.SNMP_Location & " to " & myLoc)
                                    DeviceConfiguration.SNMP_Location = myLoc
                                Else
                                    If debug_SNMPDiscovery Then
                                        RaiseEvent WriteToErrorLog("SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP Location " & myLoc)
                                    End If
                                End If
                            Else
                                If debug_SNMPDiscovery Then
                                    RaiseEvent WriteToErrorLog("Error in SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP Location " & snmpres.StatusText)
                                End If
                            End If
                        End If
                        If String.IsNullOrEmpty(DeviceConfiguration.SNMP_SysContact) Then
                            Dim snmpres As New PelbeVel.SNMP_Data
                            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                                ' Unlike the ObjectID, uptime and location calls, the direct
                                ' contact, name and description calls pass only the address, the
                                ' two communities and the protocol version, with no numeric
                                ' arguments.
                                snmpres = snmpClient.getSNMP_Syscontact(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite,
                                                              DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                            Else
                                If NetworkAgentService.NetworkAgentExist(DeviceConfiguration.NetworkAgentID) Then
                                    snmpres = NetworkAgentService.NetworkAgent_SNMPGet(DeviceConfiguration.NetworkAgentID, DeviceConfiguration.IPAddress, "1.3.6.1.2.1.1.4.0", DeviceConfiguration.CredentialSNMP, 3000)
                                End If
                            End If
                            If snmpres.Status = True Then
                                ' The stored contact is trimmed here, the same way the comparison
                                ' value is trimmed in the refresh branch. Later comparisons are
                                ' then made between trimmed strings.
                                DeviceConfiguration.SNMP_SysContact = Trim(snmpres.Value)
                                If debug_SNMPDiscovery Then
                                    RaiseEvent WriteToErrorLog("SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP Contact " & DeviceConfiguration.SNMP_SysContact)
                                End If
                            Else
                                If debug_SNMPDiscovery Then
                                    RaiseEvent WriteToErrorLog("Error in SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP Contact " & snmpres.StatusText)
                                End If
                            End If
                        Else
                            Dim snmpres As New PelbeVel.SNMP_Data
                            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                                snmpres = snmpClient.getSNMP_Syscontact(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite,
                                                              DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                            Else
                                If NetworkAgentService.NetworkAgentExist(DeviceConfiguration.NetworkAgentID) Then
                                    snmpres = NetworkAgentService.NetworkAgent_SNMPGet(DeviceConfiguration.NetworkAgentID, DeviceConfiguration.IPAddress, "1.3.6.1.2.1.1.4.0", DeviceConfiguration.CredentialSNMP, 3000)
                                End If
                            End If
                            ' A Nothing result is turned into a failed result, so the Status check
                            ' below logs it as an unreachable agent.
                            If IsNothing(snmpres) Then
                                snmpres = New PelbeVel.SNMP_Data
                                snmpres.Status = False
                                snmpres.StatusText = "No Access to SNMP Agent, return Nothing"
                            End If

                            If snmpres.Status = True Then
                                Dim myContact As String = Trim(snmpres.Value)
                                ' Example: stored "ops", fetched "  ops ". After trimming, the
                                ' fetched value is "ops", which is equal, so nothing is reported.
                                ' Fetched "Ops" differs only by case, and that is reported as a
                                ' change.
                                If myContact.Equals(DeviceConfiguration.SNMP_SysContact) = False Then
                                    If debug_SNMPDiscovery Then
                                        RaiseEvent WriteToErrorLog("SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP Contact changed from " & DeviceConfiguration.SNMP_SysContact & " to " & myContact)
                                    End If
                                    SNMPDiscovery_Changed("SNMP Contact changed from " & DeviceConfiguration.SNMP_SysContact & " to " & myContact)
                                    ' Trim(snmpres.Value) yields the same string as myContact, so
                                    ' the stored value is exactly the one that was compared.
                                    DeviceConfiguration.SNMP_SysContact = Trim(snmpres.Value)
                                Else
                                    If debug_SNMPDiscovery Then
                                        RaiseEvent WriteToErrorLog("SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP Contact " & myContact)
                                    End If
                                End If
                            Else
                                If debug_SNMPDiscovery Then
                                    RaiseEvent WriteToErrorLog("Error in SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP Contact " & snmpres.StatusText)
                                End If
                            End If
                        End If

                        If String.IsNullOrEmpty(DeviceConfiguration.SNMP_SysName) Then
                            Dim snmpres As New PelbeVel.SNMP_Data
                            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                                snmpres = snmpClient.getSNMP_SysName(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                                ' A Nothing result from either the direct or the network-agent
                                ' query becomes a failed result, the same way as for the contact.
                                If IsNothing(snmpres) Then
                                    snmpres = New PelbeVel.SNMP_Data
                                    snmpres.Status = False
                                    snmpres.StatusText = "No Access to SNMP Agent, return Nothing"
                                End If
                            Else
                                If NetworkAgentService.NetworkAgentExist(DeviceConfiguration.NetworkAgentID) Then
                                    snmpres = NetworkAgentService.NetworkAgent_SNMPGet(DeviceConfiguration.NetworkAgentID, DeviceConfiguration.IPAddress, "1.3.6.1.2.1.1.5.0", DeviceConfiguration.CredentialSNMP, 3000)
                                    If IsNothing(snmpres) Then
                                        snmpres = New PelbeVel.SNMP_Data
                                        snmpres.Status = False
                                        snmpres.StatusText = "No Access to SNMP Agent, return Nothing"
                                    End If
                                End If
                            End If
                            If snmpres.Status = True Then
                                DeviceConfiguration.SNMP_SysName = Trim(snmpres.Value)
                                If debug_SNMPDiscovery Then
                                    RaiseEvent WriteToErrorLog("SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP Sysname " & DeviceConfiguration.SNMP_SysName)
                                End If

                            Else
                                If debug_SNMPDiscovery Then
                                    RaiseEvent WriteToErrorLog("Error in SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP Sysname " & snmpres.StatusText)
                                End If
                            End If
                        Else
                            ' snmpsysname starts as an empty string and is replaced only on
                            ' success. The ToString calls below therefore always have a string to
                            ' work on.
                            Dim snmpsysname As String = ""
                            Dim snmpres As New PelbeVel.SNMP_Data
                            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                                snmpres = snmpClient.getSNMP_SysName(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                            Else
                                If NetworkAgentService.NetworkAgentExist(DeviceConfiguration.NetworkAgentID) Then
                                    snmpres = NetworkAgentService.NetworkAgent_SNMPGet(DeviceConfiguration.NetworkAgentID, DeviceConfiguration.IPAddress, "1.3.6.1.2.1.1.5.0", DeviceConfiguration.CredentialSNMP, 3000)
                                End If
                            End If
                            If snmpres.Status = True Then
                                snmpsysname = Trim(snmpres.Value)
                                If snmpsysname.Equals(DeviceConfiguration.SNMP_SysName) = False Then
                                    If debug_SNMPDiscovery Then
                                        RaiseEvent WriteToErrorLog("SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP Sysname changed from " & DeviceConfiguration.SNMP_SysName & " to " & snmpsysname.ToString)
                                    End If
                                    ' The message is raised before the assignment below, so the
                                    ' text still carries the old name. Swapping the two lines
                                    ' would report the new name twice.
                                    SNMPDiscovery_Changed("SNMP Sysname changed from " & DeviceConfiguration.SNMP_SysName & " to " & snmpsysname.ToString)
                                    DeviceConfiguration.SNMP_SysName = Trim(snmpres.Value)
                                Else
                                    If debug_SNMPDiscovery Then
                                        RaiseEvent WriteToErrorLog("SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP Sysname " & snmpsysname)
                                    End If
                                End If
                            Else
                                If debug_SNMPDiscovery Then
                                    RaiseEvent WriteToErrorLog("Error in SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP Sysname " & snmpres.StatusText)
                                End If
                            End If
                        End If
                        ' If a device loses its SNMP credential, the WMI step starts writing the
                        ' operating system string into SNMP_SysDescr. When the credential is set
                        ' again, the first run reaches this refresh branch, finds the fetched
                        ' sysDescr different, and reports it as a description change.
                        If String.IsNullOrEmpty(DeviceConfiguration.SNMP_SysDescr) Then
                            Dim snmpres As New PelbeVel.SNMP_Data
                            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                                snmpres = snmpClient.getSNMP_SysDescr(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                            Else
                                If NetworkAgentService.NetworkAgentExist(DeviceConfiguration.NetworkAgentID) Then
                                    snmpres = NetworkAgentService.NetworkAgent_SNMPGet(DeviceConfiguration.NetworkAgentID, DeviceConfiguration.IPAddress, "1.3.6.1.2.1.1.1.0", DeviceConfiguration.CredentialSNMP, 3000)
                                End If
                            End If
                            ' A first description is stored without calling
                            ' checkSNMPUptimeSNMPDescriptionChange. Only a change to a description
                            ' already stored reaches that method.
                            If snmpres.Status = True Then
                                DeviceConfiguration.SNMP_SysDescr = Trim(snmpres.Value)
                                If debug_SNMPDiscovery Then
                                    RaiseEvent WriteToErrorLog("SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP System Description " & DeviceConfiguration.SNMP_SysDescr)
                                End If

                            Else
                                If debug_SNMPDiscovery Then
                                    RaiseEvent WriteToErrorLog("Error in SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP System Description " & snmpres.StatusText)
                                End If
                            End If
                        Else
                            Dim snmpres As New PelbeVel.SNMP_Data
                            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                                snmpres = snmpClient.getSNMP_SysDescr(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                            Else
                                If NetworkAgentService.NetworkAgentExist(DeviceConfiguration.NetworkAgentID) Then
                                    snmpres = NetworkAgentService.NetworkAgent_SNMPGet(DeviceConfiguration.NetworkAgentID, DeviceConfiguration.IPAddress, "1.3.6.1.2.1.1.1.0", DeviceConfiguration.CredentialSNMP, 3000)
                                End If
                            End If
                            If snmpres.Status = True Then
                                Dim myDescr As String = Trim(snmpres.Value)
                                ' Example: stored "Router OS 1", fetched "Router OS 2 ". After
                                ' trimming, the fetched value is "Router OS 2". It differs, so
                                ' both checkSNMPUptimeSNMPDescriptionChange and
                                ' SNMPDiscovery_Changed receive text naming the old and new
                                ' descriptions.
                                If myDescr.Equals(DeviceConfiguration.SNMP_SysDescr) = False Then
                                    If debug_SNMPDiscovery Then
                                        RaiseEvent WriteToErrorLog("SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP System Description changed from " & DeviceConfiguration.SNMP_SysDescr & " to " & myDescr)
                                    End If
                                    ' Only a description change is passed to
                                    ' checkSNMPUptimeSNMPDescriptionChange. This happens before
                                    ' the general change log and before the stored value is
                                    ' replaced.
                                    checkSNMPUptimeSNMPDescriptionChange("SNMP System Description Changed - from " & DeviceConfiguration.SNMP_SysDescr & " to " & myDescr)
                                    SNMPDiscovery_Changed("SNMP System Description Changed - from " & DeviceConfiguration.SNMP_SysDescr & " to " & myDescr)
                                    ' myDescr was already trimmed when it was read, so this Trim
                                    ' leaves the value unchanged.
                                    DeviceConfiguration.SNMP_SysDescr = Trim(myDescr)
                                Else
                                    If debug_SNMPDiscovery Then
                                        RaiseEvent WriteToErrorLog("SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP System Description " & myDescr)
                                    End If
                                End If
                            Else
                                If debug_SNMPDiscovery Then
                                    RaiseEvent WriteToErrorLog("Error in SNMPDiscovery " & DeviceConfiguration.IPAddress, "SNMP System Description " & snmpres.StatusText)
                                End If
                            End If
                        End If

                        ' Hardware inventory runs only for devices without WMI and only when an
                        ' SNMP credential is set. Unlike the agent path, it overwrites all four
                        ' fields, even with empty values.
                        If DeviceConfiguration.WMIEnable = False Then
                            ' The new object is replaced at once by the result of
                            ' HWInventoryDevice, so the Nothing check below tests that result and
                            ' not this instance.
                            Dim HWDiscovery As New PelbeVel.HWInventoryClass
                            ' HWInventoryDevice is called after every SNMP step. Any of this run's
                            ' values it reads from DeviceConfiguration, such as the sysObjectID or
                            ' description, are already the current ones.
                            HWDiscovery = HWInventory.HWInventoryDevice(DeviceConfiguration)
                            If IsNothing(HWDiscovery) = False Then
                                ' SoftwareVersion is replaced here without touching SNMP_SysDescr.
                                ' On the agent path, both fields are set from the same value.
                                DeviceConfiguration.SoftwareVersion = HWDiscovery.SoftwareVersion
                                DeviceConfiguration.DeviceModel = HWDiscovery.DeviceModel
                                DeviceConfiguration.DeviceVendor = HWDiscovery.DeviceVendor
                                DeviceConfiguration.SerialNumber = HWDiscovery.SerialNumber
                            End If
                            HWDiscovery = Nothing
                        End If
                    End If
                End If
            End If
            ' Reached on every path except a disabled device, the agent path and an exception. The
            ' configuration is saved even when nothing was queried.
            RaiseEvent WriteToErrorLog("SNMPDiscovery", "SNMP Discovery Stopped for " & DeviceConfiguration.IPAddress)
            ' The saved configuration is whatever mix of values the steps left: a step whose query
            ' failed keeps its stored field, and a successful step replaces it.
            SaveDeviceConfiguration(DeviceConfiguration)
        Catch ex As Exception
            ' Any exception ends discovery here. Later fields are not queried and the save above
            ' is skipped, but values already assigned stay on DeviceConfiguration in memory. A
            ' non-numeric uptime value that fails the conversion to Long also ends up here.
            RaiseEvent WriteToErrorLog("Error in SNMPDiscovery End", ex.Message.ToString)
        End Try
    End Sub


#End Region

End Class
