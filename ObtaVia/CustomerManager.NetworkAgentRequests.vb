Imports ObtaVia.FGSWCollector
Imports ObtaVia.mdReverseTelnet

Imports System.Security.Cryptography
Imports System.Security
Imports System.Management
Imports System.Reflection.Assembly
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports Microsoft.Win32
Imports FGServerCommGeneral.FGServerCommGeneral
Imports PelbeVel
Imports PelbeVel.PelbeVel

Imports FGSchedule
Imports FGReport.mdReport

Imports System.Net
Imports System.Net.Sockets

Imports System.Drawing.Imaging

Partial Friend Class CustomerManager
    Inherits MarshalByRefObject
    Implements ISyslogServerManager

#Region "NetworkAgentService"

    ''' <summary>
    ''' The network agent wrappers below forward to NetworkAgentService unchanged and swallow every
    ''' exception. Callers see Nothing both for a failure and for an empty answer and cannot tell
    ''' the two apart.
    ''' </summary>
    Public Function NetworkAgent_SNMPgetArray(SiteID As String, IPAddress As String, SNMPValues As List(Of SNMP_Data_Value), SNMPCredentials As DeviceCredential, Timeout As Integer) As List(Of SNMP_Walk_Data) Implements ISyslogServerManager.NetworkAgent_SNMPgetArray
        ' The Try holds only the forwarded call, so an exception from the agent service becomes a
        ' log entry and a Nothing result instead of reaching the caller of this
        ' ISyslogServerManager member. The target is addressed by SiteID, not by a network agent
        ' ID.
        Try
            Return NetworkAgentService.NetworkAgent_SNMPgetArray(SiteID, IPAddress, SNMPValues, SNMPCredentials, Timeout)
        Catch ex As Exception
            ' Only the exception's Message text is logged, without stack trace or inner
            ' exceptions. NetworkAgent_SNMPgetnextArray and NetworkAgent_SNMPWalk below discard
            ' their exceptions without any log entry.
            ServerDBlog.SendErrorMessage("NetworkAgent_SNMPgetArray ", "Error in NetworkAgent_SNMPgetArray " & ex.Message)
        End Try
        ' Reached only through the catch, because a successful call has already returned. The
        ' caller gets the same Nothing it would get if the service itself returned Nothing.
        Return Nothing
    End Function
    ''' <summary>
    ''' Takes the same argument list as NetworkAgent_SNMPgetArray, also keyed by SiteID, and routes
    ''' it to the service's get-next variant instead of the plain get.
    ''' </summary>
    Public Function NetworkAgent_SNMPgetnextArray(SiteID As String, IPAddress As String, SNMPValues As List(Of SNMP_Data_Value), SNMPCredentials As DeviceCredential, Timeout As Integer) As List(Of SNMP_Walk_Data) Implements ISyslogServerManager.NetworkAgent_SNMPgetnextArray
        Try
            Return NetworkAgentService.NetworkAgent_SNMPgetnextArray(SiteID, IPAddress, SNMPValues, SNMPCredentials, Timeout)
        Catch ex As Exception

        End Try
        ' Reached only when the service call threw. The exception has been dropped without
        ' logging, so the log holds no trace of the failure.
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike the two array calls, a walk takes one root OID and a SNMPWalkMethod and addresses the
    ''' agent by NetworkAgentID. How the method value changes the walk is decided by the agent
    ''' service.
    ''' </summary>
    Public Function NetworkAgent_SNMPWalk(NetworkAgentID As String, IPAddress As String, OID As String, SNMPCredentials As DeviceCredential, Timeout As Integer, Method As SNMPWalkMethod) As List(Of SNMP_Walk_Data) Implements ISyslogServerManager.NetworkAgent_SNMPWalk
        Try
            Return NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, OID, SNMPCredentials, Timeout, Method)
        Catch ex As Exception

        End Try
        ' Nothing here means the walk threw. A walk that finds no data comes back as whatever
        ' list, empty or not, the service returned.
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the seven scalars of the standard MIB-II system group, one SNMP get per OID, through
    ''' the given network agent. An empty NetworkAgentID or an unknown agent returns Nothing without
    ''' sending any request.
    ''' </summary>
    Public Function NetworkAgent_SNMPGetSystemInfo(NetworkAgentID As String, IPAddress As String, SNMPCredential As DeviceCredential, Timeout As Integer) As SNMP_SystemInfo Implements ISyslogServerManager.NetworkAgent_SNMPGetSystemInfo
        Dim netSNMP As New NSSnmpInfo.SNMP_Info
        Try
            If Not String.IsNullOrEmpty(NetworkAgentID) Then
                Dim SystemInfo As New SNMP_SystemInfo
                ' This check runs once, before any get. The seven gets below rely on it and do not
                ' repeat it, so an agent removed between the check and a get only affects the gets
                ' that run after the removal.
                If Not NetworkAgentService.NetworkAgentExist(NetworkAgentID) Then Return Nothing
                ' Each get is independent. A failed get or an empty value leaves that field at its
                ' default, so a partly answering device still yields a partly filled SystemInfo.
                Dim data As SNMP_Data = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.2.1.1.1.0", SNMPCredential, Timeout)
                ' A Nothing reply and an empty Value are both treated as no answer for this field,
                ' and the next get still runs. For example, a device that answers only sysName
                ' yields a SystemInfo with just SysName set.
                If Not IsNothing(data) Then
                    If Not String.IsNullOrEmpty(data.Value) Then
                        ' sysDescr, OID 1.3.6.1.2.1.1.1.0, is stored as the text the service
                        ' returned, with no trimming or length limit.
                        SystemInfo.SysDescription = data.Value.ToString()
                    End If
                End If
                ' The single data variable is reassigned by every get before it is checked, so a
                ' value from an earlier OID never ends up in a later field.
                data = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.2.1.1.2.0", SNMPCredential, Timeout)
                If Not IsNothing(data) Then
                    If Not String.IsNullOrEmpty(data.Value) Then
                        ' Some agents return the object identifier with a leading dot. For
                        ' example, ".1.3.6.1.4.1.9" is stored as "1.3.6.1.4.1.9", so later
                        ' comparisons see one form.
                        If data.Value.ToString().StartsWith(".") Then data.Value = data.Value.ToString().Remove(0, 1)

                        SystemInfo.SysObjectID = data.Value.ToString()
                    End If
                End If
                ' sysUpTime is kept as the string the service returns. It is not converted to a
                ' TimeSpan here, so its format is the service's. The lower-case timeout is the
                ' Timeout parameter, since Visual Basic names are case-insensitive.
                data = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.2.1.1.3.0", SNMPCredential, timeout)
                If Not IsNothing(data) Then
                    If Not String.IsNullOrEmpty(data.Value) Then
                        SystemInfo.SysUptime = data.Value.ToString()
                    End If
                End If
                ' sysContact, stored unchanged when present.
                data = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.2.1.1.4.0", SNMPCredential, timeout)
                If Not IsNothing(data) Then
                    If Not String.IsNullOrEmpty(data.Value) Then
                        SystemInfo.SysContact = data.Value.ToString()
                    End If
                End If
                ' sysName, the device's administratively assigned name, stored unchanged when
                ' present.
                data = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.2.1.1.5.0", SNMPCredential, timeout)
                If Not IsNothing(data) Then
                    If Not String.IsNullOrEmpty(data.Value) Then
                        SystemInfo.SysName = data.Value.ToString()
                    End If
                End If
                ' sysLocation, stored unchanged when present.
                data = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.2.1.1.6.0", SNMPCredential, timeout)
                If Not IsNothing(data) Then
                    If Not String.IsNullOrEmpty(data.Value) Then
                        SystemInfo.SysLocation = data.Value.ToString()
                    End If
                End If
                ' sysServices is a bit sum and is stored only when the value is numeric. For
                ' example, "72" becomes 72; a non-numeric reply leaves SysServices at its default.
                data = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.2.1.1.7.0", SNMPCredential, timeout)
                ' As with the other gets, a Nothing reply or an empty value leaves SysServices at
                ' the SNMP_SystemInfo default, so that default cannot be told apart from a real
                ' zero sent by the device.
                If Not IsNothing(data) Then
                    If Not String.IsNullOrEmpty(data.Value) Then
                        ' IsNumeric accepts more than plain digits. For example, "7.5" passes, and
                        ' CInt then rounds it half to even, giving 8.
                        If IsNumeric(data.Value) Then
                            ' A numeric string outside the Integer range makes CInt throw. The
                            ' catch below then discards every field already collected and returns
                            ' Nothing.
                            SystemInfo.SysServices = CInt(data.Value)
                        End If
                    End If
                End If

                ' Returned even when every get failed, so a device that answered nothing yields a
                ' SystemInfo with all fields at their defaults rather than Nothing. Callers must
                ' inspect the fields, not only test for Nothing.
                Return SystemInfo
            End If
        Catch ex As Exception
            ' Any exception drops the whole result rather than returning the fields read so far.
            ServerDBlog.SendErrorMessage("NetworkAgent_SNMPGetSystemInfo ", "Error in NetworkAgent_SNMPGetSystemInfo " & ex.Message)
            Return Nothing
        Finally
            netSNMP = Nothing
        End Try
        ' Reached only when NetworkAgentID is empty or Nothing, because every other path inside
        ' the Try returns before this line.
        Return Nothing
    End Function
    ''' <summary>
    ''' A single get-next for one OID, with no Timeout parameter, unlike the walk and array calls.
    ''' Any timeout used comes from the agent service.
    ''' </summary>
    Public Function NetworkAgent_SNMPGetNext(NetworkAgentID As String, IPAddress As String, OID As String, SNMPCredential As DeviceCredential) As SNMP_Walk_Data Implements ISyslogServerManager.NetworkAgent_SNMPGetNext
        Try
            Return NetworkAgentService.NetworkAgent_SNMPGetNext(NetworkAgentID, IPAddress, OID, SNMPCredential)
        Catch ex As Exception

        End Try
        ' Nothing means the call threw. The exception is not logged.
        Return Nothing
    End Function
    ''' <summary>
    ''' Timeout and Retries are not range-checked before conversion. For example, zero or -1 become
    ''' "0" and "-1" and are left to the service to handle.
    ''' </summary>
    Public Function NetworkAgent_AvailabilityPing(NetworkAgentID As String, IPAddress As String, Timeout As Integer, Retries As Integer) As SNMP_Data Implements ISyslogServerManager.NetworkAgent_AvailabilityPing
        Try
            ' The agent service takes timeout and retry count as strings. For example, Timeout
            ' 1000 and Retries 3 are sent as "1000" and "3".
            Return NetworkAgentService.NetworkAgent_AvailabilityPing(NetworkAgentID, IPAddress, CStr(Timeout), CStr(Retries))
        Catch ex As Exception

        End Try
        ' A thrown exception and a Nothing reply from the service look the same to the caller.
        Return Nothing
    End Function
    ''' <summary>
    ''' Resolution is handed to the agent service together with the agent ID. No local
    ''' System.Net.Dns lookup is made here.
    ''' </summary>
    Public Function NetworkAgent_GetDNSName(NetworkAgentID As String, IPAddress As String) As String Implements ISyslogServerManager.NetworkAgent_GetDNSName
        Try
            Return NetworkAgentService.NetworkAgent_GetDNSName(NetworkAgentID, IPAddress)
        Catch ex As Exception

        End Try
        ' Nothing means the lookup threw. A name the service cannot resolve comes back as whatever
        ' string the service returns.
        Return Nothing
    End Function
    ''' <summary>
    ''' The interface member is named GetIPAddressFromDNS, while the service method is
    ''' GetIPAddressFromDNSName. Searching for one name does not find the other.
    ''' </summary>
    Public Function NetworkAgent_GetIPAddressFromDNS(NetworkAgentID As String, DNSName As String) As String Implements ISyslogServerManager.NetworkAgent_GetIPAddressFromDNS
        Try
            Return NetworkAgentService.NetworkAgent_GetIPAddressFromDNSName(NetworkAgentID, DNSName)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' PingArp takes no timeout. Any waiting is governed by the agent service.
    ''' </summary>
    Public Function NetworkAgent_PingArp(NetworkAgentID As String, IPAddress As String) As PingReplyStatus Implements ISyslogServerManager.NetworkAgent_PingArp
        Try
            Return NetworkAgentService.NetworkAgent_PingArp(NetworkAgentID, IPAddress)
        Catch ex As Exception

        End Try
        ' Return Nothing yields the default of PingReplyStatus: a null reference if it is a class,
        ' or its zero value if it is a structure or enumeration.
        Return Nothing
    End Function
    ''' <summary>
    ''' Ping is keyed by SiteID and names PelbeVel.PingReplyStatus explicitly. PingArp and
    ''' PingWithOptions take a NetworkAgentID instead.
    ''' </summary>
    Public Function NetworkAgent_Ping(SiteID As String, IPAddress As String, Timeout As Integer) As PelbeVel.PingReplyStatus Implements ISyslogServerManager.NetworkAgent_Ping
        Try
            Return NetworkAgentService.NetworkAgent_Ping(SiteID, IPAddress, Timeout)
        Catch ex As Exception

        End Try
        ' As above, this is the PingReplyStatus default, reached only after an exception that is
        ' not logged.
        Return Nothing
    End Function
    ''' <summary>
    ''' Query and BaseDN default to an empty string and PropertiesToLoad to Nothing. They are passed
    ''' on as given, so any defaulting of an empty query or base DN happens in the agent service.
    ''' </summary>
    Public Function NetworkAgent_LdapQuery(NetworkAgentID As String, Hostname As String, Timeout As Integer, Cred As DeviceCredential, Optional Query As String = "", Optional BaseDN As String = "", Optional PropertiesToLoad As List(Of String) = Nothing) As LDAPResults Implements ISyslogServerManager.NetworkAgent_LdapQuery
        ' Cred and the optional arguments are passed in their declared order. A PropertiesToLoad
        ' of Nothing reaches the service as Nothing, not as an empty list.
        Try
            Return NetworkAgentService.NetworkAgent_LdapQuery(NetworkAgentID, Hostname, Timeout, Cred, Query, BaseDN, PropertiesToLoad)
        Catch ex As Exception

        End Try
        ' Nothing when the query threw. An LDAP query that matches nothing is reported by the
        ' service's own LDAPResults.
        Return Nothing
    End Function
    ''' <summary>
    ''' The WMI query text and credential go to the network agent service unmodified, and results
    ''' come back as a DataSet. The WMI region below routes instead through AgentService or a host
    ''' object.
    ''' </summary>
    Public Function NetworkAgent_WMIQuery(NetworkAgentID As String, IPAddress As String, Credential As Devicecredential, WMIQuery As String) As DataSet Implements ISyslogServerManager.NetworkAgent_WMIQuery
        Try
            Return NetworkAgentService.NetworkAgent_WMIQuery(NetworkAgentID, IPAddress, Credential, WMIQuery)
        Catch ex As Exception

        End Try
        ' Nothing when the query threw. The caller cannot tell this apart from a service that
        ' returned no DataSet.
        Return Nothing
    End Function
    ''' <summary>
    ''' The defaults TTL 128, DontFragment False and MTUSize 0 are forwarded as they are. Any
    ''' meaning of MTUSize 0 is decided by the agent service.
    ''' </summary>
    Public Function NetworkAgent_PingWithOptions(NetworkAgentID As String, IPAddress As String, Timeout As Integer, Optional TTL As Integer = 128, Optional DontFragment As Boolean = False, Optional MTUSize As Integer = 0) As PingReplyStatus Implements ISyslogServerManager.NetworkAgent_PingWithOptions
        Try
            ' TTL is not validated here. For example, 0 or 300 is forwarded as it is, and the
            ' agent service decides what to do with it.
            Return NetworkAgentService.NetworkAgent_PingWithOptions(NetworkAgentID, IPAddress, Timeout, TTL, DontFragment, MTUSize)
        Catch ex As Exception

        End Try
        ' Nothing after an exception, which is not logged.
        Return Nothing
    End Function
#End Region

#Region "assigned Client Syslogserver"

    ''' <summary>
    ''' In this region, this binding reader and no other member logs its failure.
    ''' NetworkAgent_GetSyslogLogConfigurationsAsList returns Nothing silently.
    ''' </summary>
    Public Function NetworkAgent_getSyslogserverBindingsAsList(NetworkAgentID As String) As List(Of SyslogBindingInfo) Implements ISyslogServerManager.NetworkAgent_getSyslogserverBindingsAsList
        Try
            Return NetworkAgentService.NetworkAgent_GetSyslogServerBindingsAsList(NetworkAgentID)
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("NetworkAgent_getSyslogserverBindingsAsList ", "Error in NetworkAgent_getSyslogserverBindingsAsList " & ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike the readers, the binding and log configuration mutators report failure as False. An
    ''' exception raised by the agent service is never passed to the caller.
    ''' </summary>
    Public Function NetworkAgent_AddSyslogserverBinding(NetworkAgentID As String, Binding As SyslogBinding) As Boolean Implements ISyslogServerManager.NetworkAgent_AddSyslogserverBinding
        ' The service's Boolean is returned directly, so False can come either from the service
        ' refusing the binding or from the catch below.
        Try
            Return NetworkAgentService.NetworkAgent_AddSyslogServerBinding(NetworkAgentID, Binding)
        Catch ex As Exception
            ' The exception is neither logged nor passed on, so a caller seeing False has no
            ' record of the cause.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' BindingUUID is not checked for empty or Nothing. It reaches the service as given, and the
    ''' service decides the result.
    ''' </summary>
    Public Function NetworkAgent_RemoveSyslogserverBinding(NetworkAgentID As String, BindingUUID As String) As Boolean Implements ISyslogServerManager.NetworkAgent_RemoveSyslogserverBinding
        Try
            Return NetworkAgentService.NetworkAgent_RemoveSyslogServerBinding(NetworkAgentID, BindingUUID)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Whether starting an already running binding returns True or False is decided by the agent
    ''' service.
    ''' </summary>
    Public Function NetworkAgent_StartSyslogServerBinding(NetworkAgentID As String, BindingUUID As String) As Boolean Implements ISyslogServerManager.NetworkAgent_StartSyslogServerBinding
        Try
            Return NetworkAgentService.NetworkAgent_StartSyslogServerBinding(NetworkAgentID, BindingUUID)
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' As with start, the result for an already stopped or unknown binding comes from the service,
    ''' or is False after an exception.
    ''' </summary>
    Public Function NetworkAgent_StopSyslogServerBinding(NetworkAgentID As String, BindingUUID As String) As Boolean Implements ISyslogServerManager.NetworkAgent_StopSyslogServerBinding
        Try
            Return NetworkAgentService.NetworkAgent_StopSyslogServerBinding(NetworkAgentID, BindingUUID)
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' The method name keeps the spelling "Logconfguration" because it must match the
    ''' ISyslogServerManager member it implements.
    ''' </summary>
    Public Function NetworkAgent_AddSyslogLogconfguration(NetworkAgentID As String, LogConf As SyslogLogConfiguration) As Boolean Implements ISyslogServerManager.NetworkAgent_AddSyslogLogconfguration
        ' The whole SyslogLogConfiguration object is forwarded. Any ID or duplicate handling is
        ' left to the agent service.
        Try
            Return NetworkAgentService.NetworkAgent_AddSyslogLogConfiguration(NetworkAgentID, LogConf)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removal takes the full configuration object rather than an ID, unlike
    ''' NetworkAgent_RemoveSyslogserverBinding. How the matching entry is found is up to the
    ''' service.
    ''' </summary>
    Public Function NetworkAgent_RemoveSyslogLogconfguration(NetworkAgentID As String, LogConf As SyslogLogConfiguration) As Boolean Implements ISyslogServerManager.NetworkAgent_RemoveSyslogLogconfguration
        Try
            Return NetworkAgentService.NetworkAgent_RemoveSyslogLogConfiguration(NetworkAgentID, LogConf)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Nothing after an exception, which is discarded without logging. An agent with no
    ''' configurations is reported by whatever list the service returns.
    ''' </summary>
    Public Function NetworkAgent_GetSyslogLogConfigurationsAsList(NetworkAgentID As String) As List(Of SyslogLogConfiguration) Implements ISyslogServerManager.NetworkAgent_GetSyslogLogConfigurationsAsList
        Try
            Return NetworkAgentService.NetworkAgent_GetSyslogLogConfigurationsAsList(NetworkAgentID)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

#End Region


#Region "ClientUpdatePaths"


    Function AddUpdatePath(PathData As UpdatePath) As Boolean Implements ISyslogServerManager.AddUpdatePath

        Try
            If Not IsNothing(PathData) Then
                ' An ID is generated only when none is supplied. It is written into PathData
                ' before storing, so a caller-supplied ID is kept as it is.
                If String.IsNullOrEmpty(PathData.ID) Then
                    ' Guid.ToString uses the default "D" format: 32 hexadecimal digits in five
                    ' hyphen-separated groups, 36 characters in all.
                    PathData.ID = Guid.NewGuid.ToString
                End If
                ' No existence check is made here, so a caller that wants to avoid duplicates must
                ' call checkUpdatePathExist before AddUpdatePath.
                Return ServerDBlog.AddUpdatePath(PathData)
            Else
                ' A Nothing PathData is rejected here without touching the database.
                Return False
            End If
        Catch ex As Exception
            ' Any exception, from the ID assignment or the database call, gives False and is not
            ' logged.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Unlike AddUpdatePath, no ID is generated. A PathData with an empty ID is passed on, and what
    ''' it matches is up to ServerDBlog.UpdateUpdatePath.
    ''' </summary>
    Function UpdateUpdatePath(PathData As UpdatePath) As Boolean Implements ISyslogServerManager.UpdateUpdatePath
        Try
            If Not IsNothing(PathData) Then
                Return ServerDBlog.UpdateUpdatePath(PathData)
            Else
                Return False
            End If
        Catch ex As Exception
            ' An exception gives False without a log entry, the same as a rejected Nothing
            ' argument.
            Return False
        End Try
    End Function
    Function DeleteUpdatePath(PathID As String) As Boolean Implements ISyslogServerManager.DeleteUpdatePath
        Try
            ' An empty or Nothing PathID returns False before any database call.
            If Not String.IsNullOrEmpty(PathID) Then
                ' The database call's Boolean is returned as it is, so deleting an ID that does
                ' not exist gives whatever ServerDBlog reports.
                Return ServerDBlog.DeleteUpdatePath(PathID)
            Else
                Return False
            End If

        Catch ex As Exception
            ' Failures are not logged, so False after an exception cannot be told apart from a
            ' refused delete.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing only when the database read throws. Otherwise the list is returned as
    ''' ServerDBlog.GetAllUpdatePaths produces it.
    ''' </summary>
    Function getAllUpdatePathsAsList() As List(Of UpdatePath) Implements ISyslogServerManager.getAllUpdatePathsAsList
        Try
            ' The list is passed through unchanged, with no filtering or sorting here.
            Return ServerDBlog.GetAllUpdatePaths()
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' An exception while checking is logged and reported as "exists", so a caller that adds a
    ''' path on False does not add a duplicate when the check failed.
    ''' </summary>
    Function checkUpdatePathExist(UpdatePathData As UpdatePath) As Boolean Implements ISyslogServerManager.checkUpdatePathExist
        Try
            ' UpdatePathData is not checked for Nothing before the call. If ServerDBlog throws on
            ' it, the catch turns that into True.
            Return ServerDBlog.checkUpdatePathExist(UpdatePathData)
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("checkUpdatePathExist ", "Error in checkUpdatePathExist " & ex.Message)
            Return True
        End Try

    End Function

#End Region

#Region "WMI"
    ''' <summary>
    ''' Of the WMI methods, only this one logs its failure through SendErrorMessage. An unknown
    ''' Device or a failed test both end here and return Nothing.
    ''' </summary>
    Function WMITest(Device As String, Username As String, Password As String, Domain As String, WMIAgentLessEventLogMonitoring As Boolean) As SNMP_Data Implements ISyslogServerManager.WMITest
        Try
            ' Device is the key into mHostObject, and the credentials come from the arguments
            ' rather than from stored device settings. WMITest does no agent-or-direct routing.
            Return mHostObject.Item(Device).WMITest(Username, Password, Domain, WMIAgentLessEventLogMonitoring)
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("WMITest ", "Error in WMITest " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' When the device has an agent enabled, the query goes through AgentService with the device's
    ''' ID and IP address. Otherwise the host object for the device runs it directly. Missing
    ''' settings return Nothing.
    ''' </summary>
    Function WMIgetPerformanceClasses(Device As String) As List(Of String) Implements ISyslogServerManager.WMIgetPerformanceClasses
        Try
            ' Settings are read once per call. On the direct path the host object is looked up a
            ' second time with the same key.
            Dim settings As DeviceSettings = mHostObject.Item(Device).GetDeviceSettings
            ' Settings and settings are the same local variable, because Visual Basic names are
            ' case-insensitive.
            If Not IsNothing(Settings) Then
                If settings.AgentEnabled Then
                    ' On the agent path the Device string itself is not used. The agent is
                    ' addressed by the DeviceID and IPAddress from the settings.
                    Return AgentService.AgentServiceWMIgetPerformanceClasses(Settings.DeviceID, Settings.IPAddress)
                Else
                    Return mHostObject.Item(Device).WMIgetPerformanceClasses()
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' Any exception, including a failed mHostObject lookup, gives Nothing without a log
            ' entry.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Follows the same agent-or-direct routing as WMIgetPerformanceClasses but returns class
    ''' details instead of names. Failures return Nothing without logging.
    ''' </summary>
    Function WMIgetPerformanceClassesAsWMIClassInformation(Device As String) As List(Of WMIClassInformation) Implements ISyslogServerManager.WMIgetPerformanceClassesAsWMIClassInformation
        Try
            Dim settings As DeviceSettings = mHostObject.Item(Device).GetDeviceSettings
            If Not IsNothing(Settings) Then
                If settings.AgentEnabled Then
                    Return AgentService.AgentServiceWMIgetPerformanceClassesAsWMIClassInformation(Settings.DeviceID, Settings.IPAddress)
                Else
                    ' The direct path calls the host object's property or parameterless method
                    ' without parentheses, which Visual Basic allows.
                    Return mHostObject.Item(Device).WMIgetPerformanceClassesAsWMIClassInformation
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Follows the same agent-or-direct routing. WMIClass is passed through unchecked, so an empty
    ''' or unknown class is left to the query target.
    ''' </summary>
    Function WMIgetPerformanceCountersFromClass(Device As String, WMIClass As String) As List(Of String) Implements ISyslogServerManager.WMIgetPerformanceCountersFromClass
        Try
            Dim settings As DeviceSettings = mHostObject.Item(Device).GetDeviceSettings
            If Not IsNothing(Settings) Then
                If settings.AgentEnabled Then
                    ' WMIClass goes to AgentService together with the device's ID and address.
                    Return AgentService.AgentServiceWMIgetPerformanceCountersFromClass(Settings.DeviceID, Settings.IPAddress, WMIClass)
                Else
                    Return mHostObject.Item(Device).WMIgetPerformanceCountersFromClass(WMIClass)
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Follows the same routing as WMIgetPerformanceCountersFromClass but returns counter details.
    ''' Failures return Nothing without logging.
    ''' </summary>
    Function WMIgetPerformanceCountersFromClassAsWMICounterInformation(Device As String, WMIClass As String) As List(Of WMICounterInformation) Implements ISyslogServerManager.WMIgetPerformanceCountersFromClassAsWMICounterInformation
        Try
            Dim settings As DeviceSettings = mHostObject.Item(Device).GetDeviceSettings
            If Not IsNothing(Settings) Then
                If settings.AgentEnabled Then
                    ' The counter details use the same DeviceID and IPAddress pair as the other
                    ' agent calls.
                    Return AgentService.AgentServiceWMIgetPerformanceCountersFromClassAsWMICounterInformation(Settings.DeviceID, Settings.IPAddress, WMIClass)
                Else
                    Return mHostObject.Item(Device).WMIgetPerformanceCountersFromClassAsWMICounterInformation(WMIClass)
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Follows the same routing. The direct path calls the host object's WMIgetInstancessFromClass,
    ''' while the agent path calls AgentServiceWMIgetAllInstancesFromClass.
    ''' </summary>
    Function WMIgetAllInstancesFromClass(Device As String, WMIClass As String) As List(Of String) Implements ISyslogServerManager.WMIgetAllInstancesFromClass
        Try
            Dim settings As DeviceSettings = mHostObject.Item(Device).GetDeviceSettings
            If Not IsNothing(Settings) Then
                If settings.AgentEnabled Then
                    Return AgentService.AgentServiceWMIgetAllInstancesFromClass(Settings.DeviceID, Settings.IPAddress, WMIClass)
                Else
                    ' The host object's WMIgetInstancessFromClass is called by that exact name.
                    Return mHostObject.Item(Device).WMIgetInstancessFromClass(WMIClass)
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The functions below follow the same agent-or-direct routing as WMIgetPerformanceClasses:
    ''' through AgentService when the device has an agent enabled, else through the device's host
    ''' object. Missing settings and failures return Nothing.
    ''' </summary>
    Function WMIgetAllProcessFromDevice(Device As String) As List(Of ProcessInfo) Implements ISyslogServerManager.WMIgetAllProcessFromDevice
        Try
            ' If mHostObject has no entry for Device, the lookup happens before the settings test,
            ' so the outcome comes from the catch rather than the Nothing branch.
            Dim settings As DeviceSettings = mHostObject.Item(Device).GetDeviceSettings
            If Not IsNothing(settings) Then
                If settings.AgentEnabled Then
                    ' The agent method name adds "Windows", but it takes the same two arguments as
                    ' the other agent calls.
                    Return AgentService.AgentServiceWMIgetAllWindowsProcessFromDevice(settings.DeviceID, settings.IPAddress)
                Else
                    Return mHostObject.Item(Device).WMIgetAllProcessFromDevice()
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Function WMIgetAllProcessWithExeFromDevice(Device As String) As List(Of ProcessInfo) Implements ISyslogServerManager.WMIgetAllProcessWithExeFromDevice
        Try
            Dim settings As DeviceSettings = mHostObject.Item(Device).GetDeviceSettings
            If Not IsNothing(settings) Then
                If settings.AgentEnabled Then
                    ' The agent and direct paths return the same List(Of ProcessInfo) type, so
                    ' callers need not know which route served the request.
                    Return AgentService.AgentServiceWMIgetAllWindowsProcessesWithExeFromDevice(settings.DeviceID, settings.IPAddress)
                Else
                    Return mHostObject.Item(Device).WMIgetAllProcessWithExeFromDevice()
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Function WMIgetAllProcessInformationFromDevice(Device As String) As List(Of ProcessInfo) Implements ISyslogServerManager.WMIgetAllProcessInformationFromDevice
        Try
            Dim settings As DeviceSettings = mHostObject.Item(Device).GetDeviceSettings
            If Not IsNothing(settings) Then
                If settings.AgentEnabled Then
                    ' On the direct path, the host object supplies the full process information.
                    Return AgentService.AgentServiceWMIgetAllWindowsProcessInformationFromDevice(settings.DeviceID, settings.IPAddress)
                Else
                    Return mHostObject.Item(Device).WMIgetAllProcessInformationFromDevice()
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Function WMIgetWindowsMemoryInformation(Device As String) As MemoryData Implements ISyslogServerManager.WMIgetWindowsMemoryInformation
        Try
            Dim settings As DeviceSettings = mHostObject.Item(Device).GetDeviceSettings
            If Not IsNothing(settings) Then
                If settings.AgentEnabled Then
                    ' MemoryData comes from the agent or the host object with no post-processing
                    ' here.
                    Return AgentService.AgentServiceWMIGetMemoryInformation(settings.DeviceID, settings.IPAddress)
                Else
                    Return mHostObject.Item(Device).WMIgetWindowsMemoryInformation()
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Function WMIgetWindowsVirtualMemoryInformation(Device As String) As MemoryData Implements ISyslogServerManager.WMIgetWindowsVirtualMemoryInformation
        Try
            Dim settings As DeviceSettings = mHostObject.Item(Device).GetDeviceSettings
            If Not IsNothing(settings) Then
                If settings.AgentEnabled Then
                    ' Virtual memory is read separately from physical memory by
                    ' WMIgetWindowsMemoryInformation, so the two values come from two calls, not
                    ' one snapshot.
                    Return AgentService.AgentServiceWMIGetVirtualMemoryInformation(settings.DeviceID, settings.IPAddress)
                Else
                    Return mHostObject.Item(Device).WMIgetWindowsVirtualMemoryInformation()
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Function WMIgetAllWindowsServicesFromDevice(Device As String) As List(Of WindowsServiceInfo) Implements ISyslogServerManager.WMIgetAllWindowsServicesFromDevice
        Try
            Dim settings As DeviceSettings = mHostObject.Item(Device).GetDeviceSettings
            If Not IsNothing(settings) Then
                If settings.AgentEnabled Then
                    ' The list of services is returned as built by the chosen path.
                    Return AgentService.AgentServiceWMIgetAllWindowsServicesFromDevice(settings.DeviceID, settings.IPAddress)
                Else
                    Return mHostObject.Item(Device).WMIgetAllWindowsServicesFromDevice()
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Function WMIgetWindowsVersionInformation(Device As String) As String Implements ISyslogServerManager.WMIgetWindowsVersionInformation
        Try
            Dim settings As DeviceSettings = mHostObject.Item(Device).GetDeviceSettings
            If Not IsNothing(settings) Then
                If settings.AgentEnabled Then
                    ' The version information is a single string whose format is set by the agent
                    ' or host object, not parsed here.
                    Return AgentService.AgentServiceWMIGetWindowsVersionInformation(settings.DeviceID, settings.IPAddress)
                Else
                    Return mHostObject.Item(Device).WMIgetWindowsVersionInformation()
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Function WMIrebootDevice(Device As String, Enhanced As Boolean, Optional Comment As String = "", Optional time As Integer = 0) As Boolean Implements ISyslogServerManager.WMIrebootDevice
        Try
            Dim settings As DeviceSettings = mHostObject.Item(Device).GetDeviceSettings
            If Not IsNothing(settings) Then
                If settings.AgentEnabled Then
                    ' Enhanced, Comment and time are forwarded unchanged on both paths. Their
                    ' defaults are an empty comment and zero.
                    Return AgentService.AgentServiceWMIRebootDevice(settings.DeviceID, settings.IPAddress, Enhanced, Comment, time)
                Else
                    Return mHostObject.Item(Device).WMIRebootDevice(Enhanced, Comment, time)
                End If
            Else
                ' In a Boolean function, Return Nothing yields False, so missing settings, an
                ' exception and a refused reboot all give False.
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Function WMIShutdownDevice(Device As String, Enhanced As Boolean, Optional Comment As String = "", Optional time As Integer = 0) As Boolean Implements ISyslogServerManager.WMIShutdownDevice
        Try
            Dim settings As DeviceSettings = mHostObject.Item(Device).GetDeviceSettings
            If Not IsNothing(settings) Then
                If settings.AgentEnabled Then
                    ' Shutdown uses the same arguments as WMIrebootDevice.
                    Return AgentService.AgentServiceWMIShutdownDevice(settings.DeviceID, settings.IPAddress, Enhanced, Comment, time)
                Else
                    Return mHostObject.Item(Device).WMIShutdownDevice(Enhanced, Comment, time)
                End If
            Else
                ' Nothing converts to False here, as in WMIrebootDevice.
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Function WMIStartWindowsServiceOnDevice(Device As String, ServiceName As String) As Integer Implements ISyslogServerManager.WMIStartWindowsServiceOnDevice
        Try
            Dim settings As DeviceSettings = mHostObject.Item(Device).GetDeviceSettings
            If Not IsNothing(settings) Then
                If settings.AgentEnabled Then
                    ' The Integer result is whatever code the agent or host object returns for the
                    ' start request.
                    Return AgentService.AgentServiceWMIStartWindowsServiceOnDevice(settings.DeviceID, settings.IPAddress, ServiceName)
                Else
                    Return mHostObject.Item(Device).WMIStartWindowsService(ServiceName)
                End If
            Else
                ' In an Integer function, Return Nothing yields 0, so missing settings and an
                ' exception both give 0. A caller cannot tell these apart from a path that returns
                ' 0 itself.
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Function WMIStopWindowsServiceOnDevice(Device As String, ServiceName As String) As Integer Implements ISyslogServerManager.WMIStopWindowsServiceOnDevice
        Try
            Dim settings As DeviceSettings = mHostObject.Item(Device).GetDeviceSettings
            If Not IsNothing(settings) Then
                If settings.AgentEnabled Then
                    Return AgentService.AgentServiceWMIStopWindowsServiceOnDevice(settings.DeviceID, settings.IPAddress, ServiceName)
                Else
                    ' The direct path calls the host object's WMIStopWindowsService, whose name
                    ' differs from this interface member.
                    Return mHostObject.Item(Device).WMIStopWindowsService(ServiceName)
                End If
            Else
                ' As for start, Nothing here becomes 0.
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Function WMIgetWindowsServiceStatusFromDevice(Device As String, ServiceName As String) As WindowsServiceInfo Implements ISyslogServerManager.WMIgetWindowsServiceStatusFromDevice
        Try
            Dim settings As DeviceSettings = mHostObject.Item(Device).GetDeviceSettings
            If Not IsNothing(settings) Then
                If settings.AgentEnabled Then
                    Return AgentService.AgentServiceWMIgetWindowsServiceStatusFromDevice(settings.DeviceID, settings.IPAddress, ServiceName)
                Else
                    ' On the direct path the status comes from the host object's
                    ' WMIgetWindowsServiceStatus.
                    Return mHostObject.Item(Device).WMIgetWindowsServiceStatus(ServiceName)
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Function WMIgetWindowsServiceStatusDetailFromDevice(Device As String, ServiceName As String) As WindowsServiceInfo Implements ISyslogServerManager.WMIgetWindowsServiceStatusDetailFromDevice
        Try
            Dim settings As DeviceSettings = mHostObject.Item(Device).GetDeviceSettings
            If Not IsNothing(settings) Then
                If settings.AgentEnabled Then
                    Return AgentService.AgentServiceWMIgetWindowsServiceStatusDetailFromDevice(settings.DeviceID, settings.IPAddress, ServiceName)
                Else
                    ' On the direct path the detail comes from the host object's
                    ' WMIgetWindowsServiceStatusDetail.
                    Return mHostObject.Item(Device).WMIgetWindowsServiceStatusDetail(ServiceName)
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resolves the DeviceID to the device's address and reads as WMIgetWindowsServiceStatusDetailFromDevice.
    ''' </summary>
    Function WMIgetWindowsServiceStatusDetailFromDeviceByDeviceID(DeviceID As String, ServiceName As String) As WindowsServiceInfo Implements ISyslogServerManager.WMIgetWindowsServiceStatusDetailFromDeviceByDeviceID
        Try
            ' The settings are looked up by DeviceID, so this path does not use mHostObject to
            ' find them.
            Dim settings As DeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
            If Not IsNothing(settings) Then
                ' The IP address is passed as the Device key. The lookup inside
                ' WMIgetWindowsServiceStatusDetailFromDevice finds a host object only if
                ' mHostObject holds an entry under that address.
                Return WMIgetWindowsServiceStatusDetailFromDevice(settings.IPAddress, ServiceName)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only an agent can start a process; for a device without an agent this returns False.
    ''' </summary>
    Function WMIStartProcess(Device As String, ProcessName As String, ProcessPath As String) As Boolean Implements ISyslogServerManager.WMIStartProcess
        Try
            Dim settings As DeviceSettings = mHostObject.Item(Device).GetDeviceSettings
            If Not IsNothing(settings) Then
                If settings.AgentEnabled Then
                    ' There is no Else branch. A device without an agent leaves the Try without a
                    ' Return and reaches End Function, which yields the Boolean default False.
                    Return AgentService.AgentServiceWMIStartProcess(settings.DeviceID, settings.IPAddress, ProcessName, ProcessPath)
                End If
            Else
                ' Nothing converts to False, so missing settings give the same result as a device
                ' without an agent.
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Function WMIEndProcessTask(Device As String, ProcessID As String) As Boolean Implements ISyslogServerManager.WMIEndProcessTask
        Try
            Dim settings As DeviceSettings = mHostObject.Item(Device).GetDeviceSettings
            If Not IsNothing(settings) Then
                If settings.AgentEnabled Then
                    ' ProcessID is a string and is forwarded without being parsed or validated.
                    Return AgentService.AgentServiceWMIEndProcessTaskOnDevice(settings.DeviceID, settings.IPAddress, ProcessID)
                Else
                    Return mHostObject.Item(Device).WMIEndProcessTask(ProcessID)
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Function WMIEndAllProcessTask(Device As String, ProcessName As String) As Boolean Implements ISyslogServerManager.WMIEndAllProcessTask
        Try
            Dim settings As DeviceSettings = mHostObject.Item(Device).GetDeviceSettings
            If Not IsNothing(settings) Then
                If settings.AgentEnabled Then
                    ' Ends every process with the given name on the device, as the chosen path
                    ' interprets the name.
                    Return AgentService.AgentServiceWMIEndAllProcessTaskOnDevice(settings.DeviceID, settings.IPAddress, ProcessName)
                Else
                    Return mHostObject.Item(Device).WMIEndAllProcessTask(ProcessName)
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Function WMIgetAllInstalledSoftwareFromDevice(Device As String) As List(Of InstalledSoftwareInfo) Implements ISyslogServerManager.WMIgetAllInstalledSoftwareFromDevice
        Try
            Dim settings As DeviceSettings = mHostObject.Item(Device).GetDeviceSettings
            If Not IsNothing(settings) Then
                If settings.AgentEnabled Then
                    ' The list of installed software comes back unchanged from the chosen path.
                    Return AgentService.AgentServiceWMIgetAllInstalledSoftware(settings.DeviceID, settings.IPAddress)
                Else
                    Return mHostObject.Item(Device).WMIgetAllInstalledSoftwareFromDevice()
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Function WMIgetAllInstalledHotFixesFromDevice(Device As String) As List(Of InstalledHotfixInfo) Implements ISyslogServerManager.WMIgetAllInstalledHotFixesFromDevice
        Try
            Dim settings As DeviceSettings = mHostObject.Item(Device).GetDeviceSettings
            If Not IsNothing(settings) Then
                If settings.AgentEnabled Then
                    Return AgentService.AgentServiceWMIgetAllInstalledHotFixes(settings.DeviceID, settings.IPAddress)
                Else
                    ' Hotfixes come back as a List(Of InstalledHotfixInfo), read separately from
                    ' the installed software list.
                    Return mHostObject.Item(Device).WMIgetAllInstalledHotFixesFromDevice()
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

End Class
