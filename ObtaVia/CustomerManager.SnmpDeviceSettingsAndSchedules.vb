' Exposes SNMP device queries, SNMP monitor management, interface and IPSLA changes, schedule
' control and syslog queue counters through PelbeVel.ISyslogServerManager on CustomerManager. Most
' methods are thin wrappers that do one of the following: build a new NSSnmpInfo.SNMP_Info per
' call and query the address directly; hand the work to the per-device object held in
' mdConfig.mHostObject; or delegate to mdScheduler, mdDefaults.ServerDBlog or dbFilelog. Methods
' taking a DeviceID first resolve DeviceSettings and send each SNMP GET either straight to the
' device or through NetworkAgentService when the settings carry a NetworkAgentID. Every method
' catches exceptions itself, so callers see failures only as Nothing, False, zero or a status
' object with Status False, and only getSNMPInfoByDeviceID logs the exception message.
Imports System.Configuration
Imports System.Net.Mail
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.ServiceModel
Imports Microsoft.VisualBasic.FileIO
Imports MySql.Data.MySqlClient
Imports NSMSTeams.MSTeamsMessage
Imports NSslackClient.SlackMessage

Imports PelbeVel
Imports FGAlerter
Imports FGReport

Partial Friend Class CustomerManager
    Inherits MarshalByRefObject
    Implements PelbeVel.ISyslogServerManager


    ''' <summary>
    ''' Builds a system-info record in a fixed order: sysObjectID first as a gate, then contact,
    ''' description, location, name and uptime. It returns Nothing when DeviceID is empty, the
    ''' settings or their SNMP credential are missing, the sysObjectID GET fails, or any exception
    ''' occurs. After the gate, a failed individual GET does not abort the call; that field is set
    ''' to an empty string instead.
    ''' </summary>
    Public Function getSNMPInfoByDeviceID(ByVal DeviceID As String) As PelbeVel.SNMP_SystemInfo Implements PelbeVel.ISyslogServerManager.getSNMPInfoByDeviceID
        Dim snmpInfo As New NSSnmpInfo.SNMP_Info
        Dim SysInfo As New PelbeVel.SNMP_SystemInfo
        Dim result As New PelbeVel.SNMP_Data
        Try
            If String.IsNullOrEmpty(DeviceID) Then
                Return Nothing
            End If
            ' The settings supply the address, the SNMP credential and the optional network agent,
            ' which together decide how every later GET in this method is made.
            Dim DS As PelbeVel.DeviceSettings = Me.getDeviceSettingsByDeviceID(DeviceID)
            If IsNothing(DS) Then
                Return Nothing
            End If
            If IsNothing(DS.CredentialSNMP) Then
                Return Nothing
            End If

            ' An empty NetworkAgentID means the server polls the device itself with the read
            ' community. Otherwise the GET goes to that agent with the whole credential and the
            ' standard MIB-II sysObjectID OID.
            If String.IsNullOrEmpty(DS.NetworkAgentID) Then
                result = snmpInfo.getSNMP_SysObjectID(DS.IPAddress, DS.CredentialSNMP.CommunityRead, "", DS.CredentialSNMP.ProtocolVersion, 3000, 3)
            Else

                result = NetworkAgentService.NetworkAgent_SNMPGet(DS.NetworkAgentID, DS.IPAddress, "1.3.6.1.2.1.1.2.0", DS.CredentialSNMP, 2000)
            End If
            If result.Status Then
                ' Results may carry a leading dot, and stripping it normalises the value. For
                ' example, ".1.2.3" becomes "1.2.3", which the numeric check below reduces to
                ' "123".
                If result.Value.ToString.StartsWith(".") Then
                    result.Value = result.Value.ToString.Remove(0, 1)
                End If
                SysInfo.SysObjectID = result.Value
                ' The contact, description, location, name and uptime queries only run when the
                ' sysObjectID value is numeric once its dots are removed. Otherwise this is logged
                ' and Nothing is returned, so callers get no partial data.
                If IsNumeric(Replace(CStr(SysInfo.SysObjectID), ".", "")) Then

                    ' Each remaining field repeats the same direct-or-agent choice with its own
                    ' MIB-II OID, so a change to routing must be made in every block, uptime
                    ' included.
                    Dim sysContactData As New PelbeVel.SNMP_Data
                    If String.IsNullOrEmpty(DS.NetworkAgentID) Then
                        sysContactData = snmpInfo.getSNMP_Syscontact(DS.IPAddress, DS.CredentialSNMP.CommunityRead, "", DS.CredentialSNMP.ProtocolVersion)
                    Else
                        sysContactData = NetworkAgentService.NetworkAgent_SNMPGet(DS.NetworkAgentID, DS.IPAddress, "1.3.6.1.2.1.1.4.0", DS.CredentialSNMP, 2000)
                    End If
                    If sysContactData.Status = True Then
                        SysInfo.SysContact = Trim(sysContactData.Value)
                    Else
                        SysInfo.SysContact = ""
                    End If
                    Dim sysDescrData As New PelbeVel.SNMP_Data
                    If String.IsNullOrEmpty(DS.NetworkAgentID) Then
                        sysDescrData = snmpInfo.getSNMP_SysDescr(DS.IPAddress, DS.CredentialSNMP.CommunityRead, "", DS.CredentialSNMP.ProtocolVersion)
                    Else
                        sysDescrData = NetworkAgentService.NetworkAgent_SNMPGet(DS.NetworkAgentID, DS.IPAddress, "1.3.6.1.2.1.1.1.0", DS.CredentialSNMP, 2000)
                    End If
                    If sysDescrData.Status = True Then
                        SysInfo.SysDescription = Trim(sysDescrData.Value)
                    Else
                        SysInfo.SysDescription = ""
                    End If
                    ' Location is stored without Trim, unlike contact, description and name, so
                    ' any whitespace around the device's value is kept.
                    Dim sysLocationData As New PelbeVel.SNMP_Data
                    If String.IsNullOrEmpty(DS.NetworkAgentID) Then
                        sysLocationData = snmpInfo.getSNMP_SysLocation(DS.IPAddress, DS.CredentialSNMP.CommunityRead, "", 3000, 3, DS.CredentialSNMP.ProtocolVersion)
                    Else
                        sysLocationData = NetworkAgentService.NetworkAgent_SNMPGet(DS.NetworkAgentID, DS.IPAddress, "1.3.6.1.2.1.1.6.0", DS.CredentialSNMP, 2000)
                    End If
                    If sysLocationData.Status = True Then
                        SysInfo.SysLocation = sysLocationData.Value
                    Else
                        SysInfo.SysLocation = ""
                    End If
                    Dim sysNameData As New PelbeVel.SNMP_Data
                    If String.IsNullOrEmpty(DS.NetworkAgentID) Then
                        sysNameData = snmpInfo.getSNMP_SysName(DS.IPAddress, DS.CredentialSNMP.CommunityRead, "", DS.CredentialSNMP.ProtocolVersion)
                    Else
                        sysNameData = NetworkAgentService.NetworkAgent_SNMPGet(DS.NetworkAgentID, DS.IPAddress, "1.3.6.1.2.1.1.5.0", DS.CredentialSNMP, 2000)
                    End If
                    If sysNameData.Status = True Then
                        SysInfo.SysName = Trim(sysNameData.Value)
                    Else
                        SysInfo.SysName = ""
                    End If

                    ' Uptime is held as a Long because the direct helper returns a number. The
                    ' agent path converts its string with CLng, so a non-numeric agent value
                    ' throws, and the outer Catch then makes the whole call return Nothing.
                    Dim snmpuptime As Long
                    If String.IsNullOrEmpty(DS.NetworkAgentID) Then
                        snmpuptime = snmpInfo.get_snmpuptime(DS.IPAddress, DS.CredentialSNMP.CommunityRead, "", 3000, 3, DS.CredentialSNMP.ProtocolVersion)
                    Else
                        Dim sysUpTimeData As PelbeVel.SNMP_Data = NetworkAgentService.NetworkAgent_SNMPGet(DS.NetworkAgentID, DS.IPAddress, "1.3.6.1.2.1.1.3.0", DS.CredentialSNMP, 2000)
                        If sysUpTimeData.Status = True Then
                            snmpuptime = CLng(sysUpTimeData.Value)
                        Else
                            snmpuptime = 0
                        End If
                    End If

                    ' Zero is the failure marker for both paths, so a device that reports zero
                    ' uptime also gets an empty SysUptime string.
                    If snmpuptime > 0 Then
                        SysInfo.SysUptime = snmpInfo.convertSysuptimeToStr(snmpuptime)
                    Else
                        SysInfo.SysUptime = ""
                    End If

                    ' These entries record the values just read, through the error logger.
                    ' Reaching them means the sysObjectID gate passed and a SysInfo is about to be
                    ' returned.
                    mdDefaults.ServerDBlog.SendErrorMessage("getSNMPInfo", "Syscontact " & SysInfo.SysContact)
                    mdDefaults.ServerDBlog.SendErrorMessage("getSNMPInfo", "SysDescription " & SysInfo.SysDescription)
                    mdDefaults.ServerDBlog.SendErrorMessage("getSNMPInfo", "SysLocation " & SysInfo.SysLocation)
                    mdDefaults.ServerDBlog.SendErrorMessage("getSNMPInfo", "SysName " & SysInfo.SysName)
                    mdDefaults.ServerDBlog.SendErrorMessage("getSNMPInfo", "SysUptime " & SysInfo.SysUptime)

                    Return SysInfo
                Else
                    mdDefaults.ServerDBlog.SendErrorMessage("Error in getSNMPInfo", "SysobjectID not Numeric")
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("Error in getSNMPInfo", ex.Message.ToString)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Queries the given address directly with the supplied community and version, without
    ''' DeviceSettings or a network agent. Any exception yields Nothing, and the ARP table method
    ''' below follows the same pattern.
    ''' </summary>
    Public Function getSNMPRoutingTable(ByVal device As String, ByVal Community As String, ByVal Version As Integer) As PelbeVel.SNMPWalkCollection Implements PelbeVel.ISyslogServerManager.getSNMPRoutingTable
        Try

            Dim snmpInfo As New NSSnmpInfo.SNMP_Info
            Return snmpInfo.getSNMPipRoute(device, Community, Version)


        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function getSNMPArpTable(ByVal device As String, ByVal Community As String, ByVal Version As Integer) As List(Of PelbeVel.SNMP_ipnetToMediaTable) Implements PelbeVel.ISyslogServerManager.getSNMPArpTable
        Try
            Dim snmpInfo As New NSSnmpInfo.SNMP_Info
            Return snmpInfo.getSNMPipNetToMediaTable(device, Community, Version)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Hands the monitor to the in-memory host object found under the device string. Any exception,
    ''' including one from that lookup, returns False.
    ''' </summary>
    Public Function SNMPAddMonitorToDevice(ByVal device As String, ByVal snmpmonitor As PelbeVel.SNMPMonitorConfiguration) As Boolean Implements PelbeVel.ISyslogServerManager.SNMPAddMonitorToDevice
        Try
            Return mdConfig.mHostObject(device).AddSNMPMonitor(snmpmonitor)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function SNMPUpdateMonitorOnDevice(ByVal Device As String, ByVal snmpmonitor As PelbeVel.SNMPMonitorConfiguration) As Boolean Implements PelbeVel.ISyslogServerManager.SNMPUpdateMonitorOnDevice
        Try
            Return mdConfig.mHostObject(Device).updatesnmpmonitor(snmpmonitor)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the stored monitor from the database, using the numeric form of the dotted address
    ''' from INET_ATON as the key. This differs from getMonitorLoaded, which asks the host object
    ''' held in memory.
    ''' </summary>
    Public Function SNMPgetMonitor(ByVal device As String, ByVal monitorID As Integer) As PelbeVel.SNMPMonitorConfiguration Implements PelbeVel.ISyslogServerManager.SNMPgetMonitor
        Try
            Return mdDefaults.ServerDBlog.SNMPgetMonitorByDevice(INET_ATON(device), monitorID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The Integer monitor ID is widened to Long for the host object lookup, matching the Long ID
    ''' that SNMPDeleteMonitor passes to the same method.
    ''' </summary>
    Public Function getMonitorLoadedExist(ByVal device As String, ByVal monitorID As Integer) As Boolean Implements PelbeVel.ISyslogServerManager.getMonitorLoadedExist
        Try
            Return mdConfig.mHostObject(device).getMonitorLoadedExist(CLng(monitorID))
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function getMonitorLoaded(ByVal device As String, ByVal monitorID As Integer) As PelbeVel.SNMPMonitorConfiguration Implements PelbeVel.ISyslogServerManager.getMonitorLoaded
        Try
            Return mdConfig.mHostObject(device).getMonitorLoaded(CLng(monitorID))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The device arrives as a numeric address and INET_NTOA turns it back into dotted form to find
    ''' the host object. If no host object exists, only the database row is removed. If one exists,
    ''' the row is removed only when that monitor is also loaded there. A host without the monitor
    ''' loaded returns False and leaves the database untouched.
    ''' </summary>
    Public Function SNMPDeleteMonitor(ByVal device As Long, ByVal ID As Long) As Boolean Implements PelbeVel.ISyslogServerManager.SNMPDeleteMonitor
        Try
            If Not deviceExist(mdDefaults.INET_NTOA(device)) Then
                If mdDefaults.ServerDBlog.SNMP_RemoveMonitor(device, ID) Then
                    Return True
                Else
                    Return False
                End If
            Else
                If mdConfig.mHostObject(INET_NTOA(device)).getMonitorLoadedExist(ID) = True Then
                    ' The in-memory delete is attempted first, but its outcome does not decide
                    ' whether the database row goes. Both branches below still call
                    ' SNMP_RemoveMonitor.
                    If mdConfig.mHostObject(INET_NTOA(device)).deletesnmpmonitor(ID) = True Then
                        If mdDefaults.ServerDBlog.SNMP_RemoveMonitor(device, ID) Then
                            Return True
                        End If
                    Else
                        If mdDefaults.ServerDBlog.SNMP_RemoveMonitor(device, ID) Then
                            Return True
                        End If
                    End If
                End If

            End If
            ' Reached when the database removal fails, or when the host exists but the monitor is
            ' not loaded on it.
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function getAllLoadedMonitors(ByVal device As String) As PelbeVel.SNMPMonitorCollection Implements PelbeVel.ISyslogServerManager.getAllLoadedMonitors
        Try
            Return mdConfig.mHostObject(device).getAllLoadedMonitors
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Write calls go straight to the address with both communities and ignore DeviceSettings and
    ''' network agents. The returned SNMP_Data carries the device's answer, or Nothing on exception;
    ''' the contact and sysName writers below behave the same way.
    ''' </summary>
    Public Function SNMPWriteLocationToDevice(ByVal Device As String, ByVal ReadCommunity As String, ByVal WriteCommunity As String, ByVal Value As String) As PelbeVel.SNMP_Data Implements PelbeVel.ISyslogServerManager.SNMPWriteLocationToDevice
        Try

            Dim snmpInfo As New NSSnmpInfo.SNMP_Info
            Return snmpInfo.WriteSNMPLocation(Device, ReadCommunity, WriteCommunity, Value)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function SNMPWriteContactToDevice(ByVal Device As String, ByVal ReadCommunity As String, ByVal WriteCommunity As String, ByVal Value As String) As PelbeVel.SNMP_Data Implements PelbeVel.ISyslogServerManager.SNMPWriteContactToDevice
        Try

            Dim snmpInfo As New NSSnmpInfo.SNMP_Info
            Return snmpInfo.WriteSNMPContact(Device, ReadCommunity, WriteCommunity, Value)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function SNMPWriteSysNameToDevice(ByVal Device As String, ByVal ReadCommunity As String, ByVal WriteCommunity As String, ByVal Value As String) As PelbeVel.SNMP_Data Implements PelbeVel.ISyslogServerManager.SNMPWriteSysNameToDevice
        Try

            Dim snmpInfo As New NSSnmpInfo.SNMP_Info
            Return snmpInfo.WriteSNMPSysName(Device, ReadCommunity, WriteCommunity, Value)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Interface changes are delegated to the host object. The Catch has no Return, so on an
    ''' exception the function ends and returns Nothing, the default for its type.
    ''' </summary>
    Public Function SNMPWriteAliasToInterface(ByVal Device As String, ByVal IfIndex As Integer, ByVal IfAlias As String) As PelbeVel.SNMP_Data Implements PelbeVel.ISyslogServerManager.SNMPWriteAliasToInterface
        Try
            Return mdConfig.mHostObject(Device).SNMPUpdateNetworkInterfaceAlias(IfIndex, IfAlias)

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' As in SNMPWriteAliasToInterface, any exception from the lookup or the host object falls
    ''' through and yields Nothing; the disable method behaves the same way.
    ''' </summary>
    Public Function SNMPEnableNetworkInterface(ByVal Device As String, ByVal IfIndex As Integer) As PelbeVel.SNMP_Data Implements PelbeVel.ISyslogServerManager.SNMPEnableNetworkInterface
        Try
            Return mdConfig.mHostObject(Device).SNMPEnableNetworkInterface(IfIndex)
        Catch ex As Exception

        End Try
    End Function

    Public Function SNMPDisableNetworkInterface(ByVal Device As String, ByVal IfIndex As Integer) As PelbeVel.SNMP_Data Implements PelbeVel.ISyslogServerManager.SNMPDisableNetworkInterface
        Try
            Return mdConfig.mHostObject(Device).SNMPDisableNetworkInterface(IfIndex)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns a status object in most cases so callers can show StatusText. That means success
    ''' text when the configuration lookup returns an object, failure text when it returns Nothing,
    ''' and the exception message on error. An empty DeviceID, or settings without an SNMP
    ''' credential, fall through every branch and return Nothing.
    ''' </summary>
    Public Function SNMPgetNetworkConfigurationChangeStatus(ByVal DeviceID As String) As PelbeVel.SNMP_NetworkConfigurationStatus Implements PelbeVel.ISyslogServerManager.SNMPgetNetworkConfigurationChangeStatus
        Try
            If Not String.IsNullOrEmpty(DeviceID) Then
                Dim DS As PelbeVel.DeviceSettings = Me.getDeviceSettingsByDeviceID(DeviceID)
                If Not IsNothing(DS) Then
                    If Not IsNothing(DS.CredentialSNMP) Then
                        Dim CiscoStatus As PelbeVel.SNMP_NetworkConfigurationStatus = Network_Conf_Management.getCiscoConfigurationStatus(DS.IPAddress, DS.CredentialSNMP, DS.NetworkAgentID)
                        If Not IsNothing(CiscoStatus) Then
                            ' Identity fields come from DeviceSettings, and Hostname falls back to
                            ' the IP address when HostName is empty. The failure branch below
                            ' fills them the same way so both results look alike to callers.
                            CiscoStatus.DeviceID = DS.DeviceID
                            CiscoStatus.IPAddress = DS.IPAddress
                            If String.IsNullOrEmpty(DS.HostName) Then
                                CiscoStatus.Hostname = DS.IPAddress
                            Else
                                CiscoStatus.Hostname = DS.HostName
                            End If
                            CiscoStatus.Status = True
                            CiscoStatus.StatusText = "Successfully got Configuration Change Status"
                            Return CiscoStatus
                        Else
                            CiscoStatus = New PelbeVel.SNMP_NetworkConfigurationStatus
                            CiscoStatus.DeviceID = DS.DeviceID
                            CiscoStatus.IPAddress = DS.IPAddress
                            If String.IsNullOrEmpty(DS.HostName) Then
                                CiscoStatus.Hostname = DS.IPAddress
                            Else
                                CiscoStatus.Hostname = DS.HostName
                            End If

                            CiscoStatus.Status = False
                            CiscoStatus.StatusText = "Failed to get Configuration Change Status"
                            Return CiscoStatus
                        End If

                    End If
                Else
                    ' Only this branch reports missing settings. DeviceID, IPAddress and Hostname
                    ' stay unset because there were no settings to copy them from.
                    Dim Result As New PelbeVel.SNMP_NetworkConfigurationStatus
                    Result.Status = False
                    Result.StatusText = "Failed to get Configuration Change Status : Could not get Device Settings"
                    Return Result
                End If
            End If

        Catch ex As Exception
            Dim result As New PelbeVel.SNMP_NetworkConfigurationStatus
            result.Status = False
            result.StatusText = "Failed to get Configuration Change Status : " & ex.Message.ToString
            Return result
        End Try
    End Function

    ''' <summary>
    ''' IPSLA calls use the supplied communities directly on the address. Listing needs only the
    ''' read community, while the removal and creation methods below also pass the write community.
    ''' </summary>
    Public Function getSNMP_IPSLA_Monitors(ByVal Device As String, ByVal ReadCommunity As String, ByVal Version As Integer) As List(Of PelbeVel.SNMP_rttMonCtrlAdminTable) Implements PelbeVel.ISyslogServerManager.getSNMP_IPSLA_Monitors
        Try
            Dim snmpInfo As New NSSnmpInfo.SNMP_Info
            Return snmpInfo.getSNMP_rttMonCtrlAdminIndex2(Device, ReadCommunity, Version)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function removeSNMP_IPSLA_Monitor(ByVal Device As String, ByVal ReadCommunity As String, ByVal WriteCommunity As String, ByVal Version As Integer, ByVal IPSLAIndex As Integer) As Boolean Implements PelbeVel.ISyslogServerManager.removeSNMP_IPSLA_Monitor
        Try
            Dim snmpInfo As New NSSnmpInfo.SNMP_Info
            Return snmpInfo.clearSNMP_IPSLA_Monitor(Device, ReadCommunity, WriteCommunity, Version, IPSLAIndex)
        Catch ex As Exception
            Return False
        End Try
    End Function


    Public Function AddSNMP_IPSLA_Monitor(ByVal Device As String, ByVal ReadCommunity As String, ByVal WriteCommunity As String, ByVal Version As Integer, ByVal IPSLAMonitor As PelbeVel.SNMP_rttMonitor) As PelbeVel.SNMP_IPSLAData Implements PelbeVel.ISyslogServerManager.AddSNMP_IPSLA_Monitor
        Try
            Dim snmpInfo As New NSSnmpInfo.SNMP_Info
            Return snmpInfo.setSNMP_IPSLA_Monitor(Device, ReadCommunity, WriteCommunity, Version, IPSLAMonitor)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only calls mdScheduler.getSchedules and discards any exception, so a caller that needs
    ''' schedule data reads it separately, for example through getschedules.
    ''' </summary>
    Public Sub getScheduleList() Implements PelbeVel.ISyslogServerManager.getScheduleList
        Try
            mdScheduler.getSchedules()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Looks up one schedule by its string ID and returns Nothing when mdScheduler throws.
    ''' </summary>
    Public Function getScheduleSettings(ByVal ScheduleID As String) As PelbeVel.ScheduleSettings Implements PelbeVel.ISyslogServerManager.getScheduleSettings
        Try
            Return mdScheduler.getScheduleSettings(ScheduleID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' ScheduleID selects which schedule the Settings apply to. False covers both a rejected update
    ''' and an exception.
    ''' </summary>
    Public Function UpdateScheduleSettings(ByVal Settings As PelbeVel.ScheduleSettings, ByVal ScheduleID As String) As Boolean Implements PelbeVel.ISyslogServerManager.UpdateScheduleSettings
        Try
            Return mdScheduler.UpdateScheduleSettings(Settings, ScheduleID)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns mdScheduler.ScheduleSettingsList as it currently stands; this method does not
    ''' refresh it first.
    ''' </summary>
    Public Function getschedules() As PelbeVel.ScheduleSettingsCollection Implements PelbeVel.ISyslogServerManager.getSchedules
        Try
            Return mdScheduler.ScheduleSettingsList
        Catch ex As Exception
            Return Nothing

        End Try
    End Function
    ''' <summary>
    ''' Start, stop, delete and run-now all pass the ID straight to mdScheduler and turn any
    ''' exception into False.
    ''' </summary>
    Public Function StartSchedule(ByVal ScheduleID As String) As Boolean Implements PelbeVel.ISyslogServerManager.StartSchedule
        Try
            Return mdScheduler.StartSchedule(ScheduleID)
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function StopSchedule(ByVal ScheduleID As String) As Boolean Implements PelbeVel.ISyslogServerManager.StopSchedule
        Try
            Return mdScheduler.StopSchedule(ScheduleID)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function DeleteSchedule(ByVal ScheduleID As String) As Boolean Implements PelbeVel.ISyslogServerManager.DeleteSchedule
        Try
            Return mdScheduler.DeleteSchedule(ScheduleID)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns False on any exception.
    ''' </summary>
    Public Function RunnowSchedule(ByVal ScheduleID As String) As Boolean Implements PelbeVel.ISyslogServerManager.RunnowSchedule
        Try

            Return mdScheduler.Runnow(ScheduleID)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the dbFilelog properties for the device, or Nothing when none are found or an
    ''' exception occurs.
    ''' </summary>
    Public Function getLogFileProperties(Device As String) As PelbeVel.FileLogProperties Implements PelbeVel.ISyslogServerManager.getLogFileProperties
        Try
            Dim prop As New PelbeVel.FileLogProperties
            prop = dbFilelog.getLogFileProperties(Device)
            If Not IsNothing(prop) Then
                Return prop
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns 0 when SyslogInputQueue is Nothing or GetSyslogQueueSize throws. ret is returned
    ''' only on the success path, and a VB function otherwise yields its default.
    ''' </summary>
    Public Function getInputSyslogQueueCount() As Integer Implements PelbeVel.ISyslogServerManager.getInputSyslogQueueCount
        Dim ret As Integer
        Try
            If Not IsNothing(SyslogInputQueue) Then
                ret = SyslogInputQueue.GetSyslogQueueSize
                Return ret
            End If
        Catch ex As Exception
        End Try
    End Function
    Public Function getInputInnerSyslogQueueCount() As Integer Implements PelbeVel.ISyslogServerManager.getInputInnerSyslogQueueCount
        Try
            ' Assigning to the function name sets the return value. CInt throws OverflowException
            ' for a count beyond the Integer range, and the empty Catch leaves the result at 0.
            getInputInnerSyslogQueueCount = CInt(SyslogQueueListener.InnerQueueCount)
        Catch ex As Exception
        End Try
    End Function


End Class
