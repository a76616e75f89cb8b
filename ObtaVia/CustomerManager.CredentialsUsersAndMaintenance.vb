' Exposes the server's remote operations for network checks, device credentials, user accounts and
' device maintenance mode through ISyslogServerManager. Because the class derives from
' MarshalByRefObject, callers in another application domain work with it by reference rather than
' through a copy. The network checks look up the device's settings and run the test either through
' AgentService or locally through networkMonitors. Credential and user calls pass straight to
' mdDefaults.ServerDBlog. Maintenance calls resolve a SyslogHost through mdDefaults by IP address,
' ID or name, or walk device groups and reach hosts through mdConfig.mHostObject by IP address.
' Every method catches its exceptions and returns Nothing, False or a failed ActionResult instead.
Imports PelbeVel
Imports FGServerCommGeneral
Imports NSSnmpInfo.SNMP
Imports NSPIXActions
Imports System.ServiceModel
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports NSslackClient
Imports NSSWRemoteFileGenerel
Imports System.Management.Automation
Imports FGAlerter
Imports System.IO.Path

' Name: CustomerManager
' Purpose: hosting platform for Syslog Server
Partial Friend Class CustomerManager
    Inherits MarshalByRefObject
    Implements ISyslogServerManager


#Region "Enterprise Network Monitor"

    ''' <summary>
    ''' Runs an HTTPS check against URL for the device DeviceID and returns the resulting SNMP_Data.
    ''' An unknown device or any exception yields Nothing, so callers must test the result before
    ''' reading it. Username, Password and Domain are forwarded unchanged to whichever test runs.
    ''' </summary>
    Public Function getHTTPSStatus(ByVal DeviceID As String, ByVal URL As String, Optional ByVal Username As String = "", Optional ByVal Password As String = "", Optional ByVal Domain As String = "", Optional ByVal Port As Integer = 443) As SNMP_Data Implements ISyslogServerManager.getHTTPSStatus
        Try
            Dim ds As DeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
            If Not IsNothing(ds) Then
                ' AgentEnabled decides where the test runs. When it is true, the test goes to
                ' AgentService together with the device ID. When it is false, this server performs
                ' the test itself through networkMonitors.
                If ds.AgentEnabled Then
                    Return AgentService.AgentServiceGetHTTPSTest(DeviceID, URL, Username, Password, Domain)
                Else
                    ' The local path passes WebProtocols.HTTPS explicitly, with the same fixed
                    ' timeout argument of 10000 that the local JSON queries below use.
                    Return networkMonitors.HTTPTest(WebProtocols.HTTPS, URL, 10000, Username, Password, Domain)
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Fetches URL and evaluates JSONPath against the response through
    ''' networkMonitors.HTTPQueryJson, returning the result as SNMP_Data. The device must exist,
    ''' otherwise Nothing is returned. Exceptions also yield Nothing.
    ''' </summary>
    Public Function getHTTPJSONStatus(ByVal DeviceID As String, ByVal Protocol As String, ByVal URL As String, ByVal JSONPath As String, Optional ByVal Username As String = "", Optional ByVal Password As String = "", Optional ByVal Domain As String = "") As SNMP_Data Implements ISyslogServerManager.getHTTPJSONStatus
        Try
            Dim ds As DeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
            If Not IsNothing(ds) Then
                If ds.AgentEnabled Then
                Else
                    ' Protocol selects the WebProtocols value. Only the strings "HTTP" and "HTTPS"
                    ' match a Case, so a value such as "FTP" leaves the Select without a Return
                    ' and the caller gets Nothing.
                    Select Case Protocol
                        Case "HTTP"
                            Return networkMonitors.HTTPQueryJson(WebProtocols.HTTP, URL, 10000, Username, Password, Domain, JSONPath)
                        Case "HTTPS"
                            Return networkMonitors.HTTPQueryJson(WebProtocols.HTTPS, URL, 10000, Username, Password, Domain, JSONPath)
                    End Select
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Performs an FTP test against Server for a device, following the same agent-or-local rule as
    ''' getHTTPSStatus. Pasv and Folder are forwarded unchanged to the underlying test.
    ''' </summary>
    Public Function getFTPStatus(ByVal DeviceID As String, ByVal Server As String, ByVal Username As String, ByVal Password As String, ByVal Pasv As Boolean, ByVal Folder As String) As SNMP_Data Implements ISyslogServerManager.getFTPStatus
        Try
            Dim ds As DeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
            If Not IsNothing(ds) Then
                If ds.AgentEnabled Then
                    Return AgentService.AgentServiceGetFTPTest(DeviceID, Server, Username, Password, Pasv, Folder)
                Else
                    Return networkMonitors.FTPTest(Server, Username, Password, Pasv, Folder)
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a TCP connection to Server on Port and returns what TCPConnect.Connect reports. No
    ''' device settings are read here, so this test always runs from this server and never through
    ''' AgentService.
    ''' </summary>
    Public Function getTCPConnectStatus(ByVal DeviceID As String, ByVal Server As String, ByVal Port As Integer, ByVal Timeout As Integer) As SNMP_Data Implements ISyslogServerManager.getTCPConnectStatus
        Try
            ' A new TCPConnect is built on each call and configured through its properties before
            ' Connect, so no connection object is shared between calls.
            Dim new_tcp As New TCPConnect
            new_tcp.Hostname = Server
            new_tcp.Port = Port
            new_tcp.Timeout = Timeout
            Return new_tcp.Connect()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#Region "DeviceCredentials"
    ''' <summary>
    ''' The credential methods in this region pass their arguments straight to
    ''' mdDefaults.ServerDBlog. An exception from that layer is swallowed and reported as False for
    ''' writes or Nothing for reads.
    ''' </summary>
    Public Function CreateDeviceCredential(ByVal Credential As DeviceCredential) As Boolean Implements ISyslogServerManager.CreateDeviceCredential
        Try
            Return mdDefaults.ServerDBlog.CreateDeviceCredentials(Credential)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function UpdateDeviceCredential(ByVal Credential As DeviceCredential) As Boolean Implements ISyslogServerManager.UpdateDeviceCredential
        Try
            Return mdDefaults.ServerDBlog.UpdateDeviceCredential(Credential)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function DeleteDeviceCredential(ByVal DeviceCredentialID As String) As Boolean Implements ISyslogServerManager.DeleteDeviceCredential
        Try
            Return mdDefaults.ServerDBlog.DeleteDeviceCredential(DeviceCredentialID)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Nothing comes back when the read throws. Callers should treat it as a failed read, not as an
    ''' empty credential set.
    ''' </summary>
    Public Function GetAllDeviceCredentials() As List(Of DeviceCredential) Implements ISyslogServerManager.GetAllDeviceCredentials
        Try
            Return mdDefaults.ServerDBlog.GetAllDeviceCredentials()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetDeviceCredential(ByVal DeviceCredentialID As String) As DeviceCredential Implements ISyslogServerManager.GetDeviceCredential
        Try
            Return mdDefaults.ServerDBlog.GetDeviceCredential(DeviceCredentialID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

#Region "UsersManagement"

    ''' <summary>
    ''' The user methods forward to ServerDBlog's UsrMgmt_ counterparts. This method and
    ''' UsrMgmtgetAllUsersEmail return the DataSetData table form, while UsrMgmtgetAllUsersList
    ''' returns UserSettings objects. Each returns Nothing when the call throws.
    ''' </summary>
    Public Function UsrMgmtgetAllUsers() As DataSetData Implements ISyslogServerManager.UsrMgmtgetAllUsers
        Try
            Return mdDefaults.ServerDBlog.UsrMgmt_getAllUsers()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function UsrMgmtgetAllUsersList() As List(Of UserSettings) Implements ISyslogServerManager.UsrMgmtgetAllUsersList
        Try
            Return mdDefaults.ServerDBlog.UsrMgmt_getAllUsersList()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function UsrMgmtgetAllUsersEmail() As DataSetData Implements ISyslogServerManager.UsrMgmtgetAllUsersEmail
        Try
            Return mdDefaults.ServerDBlog.UsrMgmt_getAllUsersEmail()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function UsrMgmt_getUser(ByVal UserID As Integer) As DataSetData Implements ISyslogServerManager.UsrMgmt_getUser
        Try
            Return mdDefaults.ServerDBlog.UsrMgmt_getUser(UserID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function UsrMgmt_getUsersettingsByUsername(ByVal Username As String) As UserSettings Implements ISyslogServerManager.UsrMgmt_getUsersettingsByUsername
        Try
            Return mdDefaults.ServerDBlog.UsrMgmt_getUserSettingsByUsername(Username)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds a user with the given profile fields, role number and ChangePassword flag, and returns
    ''' the data layer's Boolean. The Catch has no Return, so an exception ends the function with
    ''' the Boolean default of False. The same holds for UsrMgmt_changePassword, UsrMgmtupdateUser,
    ''' UsrMgmtDeleteUser, UsrMgmtcheckUserIDExist and UsrMgmt_checkUsernameExist.
    ''' </summary>
    Public Function UsrMgmtAddUser(ByVal UserName As String, ByVal Password As String, ByVal FirstName As String, ByVal LastName As String, ByVal Email As String, ByVal MobileNr As String, ByVal UserRole As Integer, ByVal ChangePassword As Boolean) As Boolean Implements ISyslogServerManager.UsrMgmtAddUser
        Try
            Dim rtn As Boolean = mdDefaults.ServerDBlog.UsrMgmt_AddUser(UserName, Password, FirstName, LastName, Email, MobileNr, UserRole, ChangePassword)
            ' The If/Else maps rtn to the same True or False value, so the caller receives the
            ' data layer's answer unchanged.
            If rtn Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
        End Try
    End Function
    Public Function UsrMgmt_changePassword(ByVal UserId As Integer, ByVal Password As String) As Boolean Implements ISyslogServerManager.UsrMgmt_changePassword
        Try
            Dim rtn As Boolean = mdDefaults.ServerDBlog.UsrMgmt_changePassword(UserId, Password)
            If rtn Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' The row is identified by UserID. Every other field, including UserName, Password and the
    ''' ChangePassword flag, is passed together to UsrMgmt_updateUser.
    ''' </summary>
    Public Function UsrMgmtupdateUser(ByVal UserID As Integer, ByVal UserName As String, ByVal Password As String, ByVal FirstName As String, ByVal LastName As String, ByVal Email As String, ByVal MobileNr As String, ByVal UserRole As Integer, ByVal ChangePassword As Boolean) As Boolean Implements ISyslogServerManager.UsrMgmtupdateUser
        Try
            Dim rtn As Boolean = mdDefaults.ServerDBlog.UsrMgmt_updateUser(UserID, UserName, Password, FirstName, LastName, Email, MobileNr, UserRole, ChangePassword)
            If rtn Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
        End Try
    End Function
    Public Function UsrMgmtDeleteUser(ByVal UserID As Integer) As Boolean Implements ISyslogServerManager.UsrMgmtDeleteUser
        Try
            If Not IsNothing(UserID) Then
                Return mdDefaults.ServerDBlog.UsrMgmt_DeleteUser(UserID)
            Else
                Return False
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' For the existence checks, a False result can mean either that no matching record was found
    ''' or that the data call threw.
    ''' </summary>
    Public Function UsrMgmtcheckUserIDExist(ByVal UserID As Integer) As Boolean Implements ISyslogServerManager.UsrMgmtcheckUserIDExist
        Try
            Return mdDefaults.ServerDBlog.UsrMgmt_checkUserIDExist(UserID)
        Catch ex As Exception
        End Try
    End Function
    Public Function UsrMgmt_getUserRoles() As DataSetData Implements ISyslogServerManager.UsrMgmt_getUserRoles
        Try
            Return mdDefaults.ServerDBlog.UsrMgmt_getUserRoles()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function UsrMgmt_checkUsernameExist(ByVal Username As String) As Boolean Implements ISyslogServerManager.UsrMgmt_checkUsernameExist
        Try
            Dim rtn As Boolean = mdDefaults.ServerDBlog.UsrMgmt_checkUserNameExist(Username)
            If rtn Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
        End Try
    End Function

#End Region

#Region "Device Maintenance Mode"
    ''' <summary>
    ''' Puts the device with address DeviceIP into maintenance mode and returns the host's Boolean
    ''' result. If no SyslogHost matches the address, the If block is skipped and the function ends
    ''' returning False. The parameter order here is DeviceIP, Scheduled, ScheduledDateTime,
    ''' Description, Username. The ByDeviceID, ByDeviceName and ByDeviceIP variants instead put
    ''' Username and Description before Scheduled, so positional callers must match the right order.
    ''' </summary>
    Public Function Maint_DeviceEnterMaintenanceMode(ByVal DeviceIP As String, ByVal Scheduled As Boolean, Optional ByVal ScheduledDateTime As DateTime = Nothing, Optional ByVal Description As String = "", Optional ByVal Username As String = "") As Boolean _
        Implements ISyslogServerManager.Maint_DeviceEnterMaintenanceMode
        Try
            Dim dev As SyslogHost = mdDefaults.getDeviceByDeviceIPAddress(DeviceIP)
            If Not IsNothing(dev) Then
                ' Scheduled is forwarded even though it is True in this branch. If the caller
                ' leaves ScheduledDateTime at its default, Nothing arrives as DateTime.MinValue,
                ' which is the value Nothing takes for a DateTime.
                If Scheduled = True Then
                    Return dev.EnterMaintenanceModeScheduled(Scheduled, ScheduledDateTime, Description, Username)
                Else
                    Return dev.EnterMaintenanceMode(Description, Username)
                End If

            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reports maintenance state for the device found by IP address. Status tells whether the query
    ''' itself worked, and StatusText carries the answer. A device in DeviceState.MaintenanceMode
    ''' gives Status True with "TRUE"; any other state gives Status True with "FALSE". Callers must
    ''' therefore read StatusText, not Status, to learn the state.
    ''' </summary>
    Public Function Maint_isDeviceInMaintenanceModeByIPAddress(ByVal IPAddress As String) As ActionResult Implements ISyslogServerManager.Maint_isDeviceInMaintenanceModeByIPAddress
        Dim r As New ActionResult
        Try
            Dim dev As SyslogHost = mdDefaults.getDeviceByDeviceIPAddress(IPAddress)
            If Not IsNothing(dev) Then
                If dev.State = DeviceState.MaintenanceMode Then
                    r.Status = True
                    r.StatusText = "TRUE"
                Else
                    r.Status = True
                    r.StatusText = "FALSE"
                End If
            Else
                ' An unknown address sets Status False with an explanatory StatusText. An
                ' exception does the same, with ex.Message appended to the text.
                r.Status = False
                r.StatusText = "No Device with IP Address " + IPAddress
            End If
            Return r
        Catch ex As Exception
            r.Status = False
            r.StatusText = "Error in Maint_isDeviceInMaintenanceModeByIPAddress " + ex.Message.ToString
            Return r
        End Try
    End Function
    ''' <summary>
    ''' Follows the same contract as the IP-address query, but resolves the device through
    ''' mdDefaults.getDeviceByDeviceID.
    ''' </summary>
    Public Function Maint_isDeviceInMaintenanceModeByDeviceID(ByVal DeviceID As String) As ActionResult Implements ISyslogServerManager.Maint_isDeviceInMaintenanceModeByDeviceID
        Dim r As New ActionResult
        Try
            Dim dev As SyslogHost = mdDefaults.getDeviceByDeviceID(DeviceID)
            If Not IsNothing(dev) Then
                If dev.State = DeviceState.MaintenanceMode Then
                    r.Status = True
                    r.StatusText = "TRUE"
                Else
                    r.Status = True
                    r.StatusText = "FALSE"
                End If
            Else
                r.Status = False
                r.StatusText = "No Device with DeviceID " + DeviceID
            End If
            Return r
        Catch ex As Exception
            r.Status = False
            r.StatusText = "Error in Maint_isDeviceInMaintenanceModeByDeviceID " + ex.Message.ToString
            Return r
        End Try
    End Function

    ''' <summary>
    ''' Follows the same contract, but resolves the device by name through
    ''' mdDefaults.getDeviceByDeviceName.
    ''' </summary>
    Public Function Maint_isDeviceInMaintenanceModeByDeviceName(ByVal DeviceName As String) As ActionResult Implements ISyslogServerManager.Maint_isDeviceInMaintenanceModeByDeviceName
        Dim r As New ActionResult
        Try
            ' Every call writes a line naming the device through ServerDBlog.SendErrorMessage
            ' before the lookup. Each query is therefore recorded there even when it succeeds.
            mdDefaults.ServerDBlog.SendErrorMessage("Maint_isDeviceInMaintenanceModeByDeviceName", "Tjek Maintenance mode for " & DeviceName)
            Dim dev As SyslogHost = mdDefaults.getDeviceByDeviceName(DeviceName)
            If Not IsNothing(dev) Then
                If dev.State = DeviceState.MaintenanceMode Then
                    r.Status = True
                    r.StatusText = "TRUE"

                Else
                    r.Status = True
                    r.StatusText = "FALSE"
                End If
            Else
                r.Status = False
                r.StatusText = "No Device with Device Name " + DeviceName
            End If
            Return r
        Catch ex As Exception
            r.Status = False
            r.StatusText = "Error in Maint_isDeviceInMaintenanceModeByDeviceName " + ex.Message.ToString
            Return r
        End Try
    End Function

    ''' <summary>
    ''' Enters maintenance mode for the device found by ID and wraps the host's Boolean in an
    ''' ActionResult. Status mirrors that Boolean, and StatusText names the device ID and says
    ''' whether it entered or failed.
    ''' </summary>
    Public Function Maint_DeviceEnterMaintenanceModeByDeviceID(ByVal DeviceID As String, Optional ByVal Username As String = "", Optional ByVal Description As String = "", Optional ByVal Scheduled As Boolean = False, Optional ByVal ScheduledDateTime As DateTime = Nothing) As ActionResult Implements ISyslogServerManager.Maint_DeviceEnterMaintenanceModeByDeviceID
        Dim r As New ActionResult
        Try
            Dim dev As SyslogHost = mdDefaults.getDeviceByDeviceID(DeviceID)
            If Not IsNothing(dev) Then
                ' Both branches build the same messages; only the host method differs.
                ' EnterMaintenanceModeScheduled takes ScheduledDateTime when Scheduled is True,
                ' and EnterMaintenanceMode is used otherwise.
                If Scheduled Then
                    If dev.EnterMaintenanceModeScheduled(Scheduled, ScheduledDateTime, Description, Username) Then
                        r.Status = True
                        r.StatusText = "Device with deviceID " + DeviceID + " entered Maintenance Mode"
                    Else
                        r.Status = False
                        r.StatusText = "Device with deviceID " + DeviceID + " failed to enter Maintenance Mode"
                    End If
                    Return r
                Else
                    If dev.EnterMaintenanceMode(Description, Username) Then
                        r.Status = True
                        r.StatusText = "Device with deviceID " + DeviceID + " entered Maintenance Mode"
                    Else
                        r.Status = False
                        r.StatusText = "Device with deviceID " + DeviceID + " failed to enter Maintenance Mode"
                    End If
                    Return r
                End If
            Else
                r.Status = False
                r.StatusText = "No device found with deviceID " + DeviceID
                Return r
            End If
        Catch ex As Exception
            ' An exception produces a fixed StatusText without ex.Message, unlike the
            ' maintenance-state queries above.
            r.Status = False
            r.StatusText = "Error in Maint_DeviceEnterMaintenanceModeByDeviceID"
            Return r
        End Try
    End Function

    ''' <summary>
    ''' Follows the same flow as the by-ID variant, but resolves the SyslogHost with
    ''' mdDefaults.getDeviceByDeviceName and names the device in StatusText.
    ''' </summary>
    Public Function Maint_DeviceEnterMaintenanceModeByDeviceName(ByVal DeviceName As String, Optional ByVal Username As String = "", Optional ByVal Description As String = "", Optional ByVal Scheduled As Boolean = False, Optional ByVal ScheduledDateTime As DateTime = Nothing) As ActionResult Implements ISyslogServerManager.Maint_DeviceEnterMaintenanceModeByDeviceName
        Dim r As New ActionResult
        Try
            Dim dev As SyslogHost = mdDefaults.getDeviceByDeviceName(DeviceName)
            If Not IsNothing(dev) Then
                If Scheduled Then
                    If dev.EnterMaintenanceModeScheduled(Scheduled, ScheduledDateTime, Description, Username) Then
                        r.Status = True
                        r.StatusText = "Device with Device Name " & DeviceName & " entered Maintenance Mode"
                    Else
                        r.Status = False
                        r.StatusText = "Device with Device Name " & DeviceName & " failed to enter Maintenance Mode"
                    End If
                    Return r
                Else
                    If dev.EnterMaintenanceMode(Description, Username) Then
                        r.Status = True
                        r.StatusText = "Device with Device Name " & DeviceName & " entered Maintenance Mode"
                    Else
                        r.Status = False
                        r.StatusText = "Device with Device Name " & DeviceName & " failed to enter Maintenance Mode"
                    End If
                    Return r
                End If
            Else
                r.Status = False
                r.StatusText = "No device found with Device Name " & DeviceName
                Return r
            End If
        Catch ex As Exception
            r.Status = False
            r.StatusText = "Error in Maint_DeviceEnterMaintenanceModeByDeviceName"
            Return r
        End Try
    End Function
    ''' <summary>
    ''' Follows the same flow, but resolves the host through mdDefaults.getDeviceByDeviceIPAddress
    ''' and reports the address in StatusText.
    ''' </summary>
    Public Function Maint_DeviceEnterMaintenanceModeByDeviceIP(ByVal DeviceIP As String, Optional ByVal Username As String = "", Optional ByVal Description As String = "", Optional ByVal Scheduled As Boolean = False, Optional ByVal ScheduledDateTime As DateTime = Nothing) As ActionResult Implements ISyslogServerManager.Maint_DeviceEnterMaintenanceModeByDeviceIP
        Dim r As New ActionResult
        Try
            Dim dev As SyslogHost = mdDefaults.getDeviceByDeviceIPAddress(DeviceIP)
            If Not IsNothing(dev) Then
                If Scheduled Then
                    If dev.EnterMaintenanceModeScheduled(Scheduled, ScheduledDateTime, Description, Username) Then
                        r.Status = True
                        r.StatusText = "Device with IP Address " & DeviceIP & " entered Maintenance Mode"
                    Else
                        r.Status = False
                        r.StatusText = "Device with IP Address " & DeviceIP & " failed to enter Maintenance Mode"
                    End If
                    Return r
                Else
                    If dev.EnterMaintenanceMode(Description, Username) Then
                        r.Status = True
                        r.StatusText = "Device with IP Address " & DeviceIP & " entered Maintenance Mode"
                    Else
                        r.Status = False
                        r.StatusText = "Device with IP Address " & DeviceIP & " failed to enter Maintenance Mode"
                    End If
                    Return r
                End If
            Else
                r.Status = False
                r.StatusText = "No device found with IP Address " & DeviceIP
                Return r
            End If
        Catch ex As Exception
            r.Status = False
            r.StatusText = "Error in Maint_DeviceEnterMaintenanceModeByDeviceIP"
            Return r
        End Try
    End Function
    ''' <summary>
    ''' Puts the Active devices of each listed group into maintenance mode. Devices come from
    ''' getDeviceSettingsByDeviceGroup, and the live host is fetched from mdConfig.mHostObject by
    ''' the device's IPAddress. Per-device results are not collected: True means the loops finished,
    ''' and False means something threw, in which case devices handled before the exception keep
    ''' their new state. Example: for groups {3, 7}, where group 3 lists two Active devices and one
    ''' in maintenance and group 7 returns Nothing, two hosts are called and True is returned.
    ''' </summary>
    Public Function Maint_EnterMaintenanceModeByDeviceGroups(ByVal DeviceGroups As List(Of Integer), ByVal Scheduled As Boolean, Optional ByVal ScheduledDateTime As DateTime = Nothing, Optional ByVal Description As String = "", Optional ByVal Username As String = "") As Boolean _
        Implements ISyslogServerManager.Maint_EnterMaintenanceModeByDeviceGroups
        Try
            ' Scheduled is checked once, outside the loops, so every device changed by one call
            ' gets the same method and the same ScheduledDateTime.
            If Scheduled Then
                For Each dg As Integer In DeviceGroups
                    Dim devices As List(Of DeviceSettings) = getDeviceSettingsByDeviceGroup(dg)
                    If Not IsNothing(devices) Then
                        For Each dev As DeviceSettings In devices
                            ' Only Active devices are changed. Devices already in MaintenanceMode
                            ' are skipped, so repeating the call does not enter maintenance again
                            ' for them.
                            If dev.State = DeviceState.Active Then
                                ' The state test reads the DeviceSettings returned by the group
                                ' listing, while the change itself is made on the host object
                                ' looked up by IPAddress.
                                mdConfig.mHostObject(dev.IPAddress).EnterMaintenanceModeScheduled(Scheduled, ScheduledDateTime, Description, Username)
                            End If
                        Next
                    End If
                    devices = Nothing
                Next
            Else
                For Each dg As Integer In DeviceGroups
                    Dim devices As List(Of DeviceSettings) = getDeviceSettingsByDeviceGroup(dg)
                    If Not IsNothing(devices) Then
                        For Each dev As DeviceSettings In devices
                            If dev.State = DeviceState.Active Then
                                mdConfig.mHostObject(dev.IPAddress).EnterMaintenanceMode(Description, Username)
                            End If
                        Next
                    End If
                    devices = Nothing
                Next
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reverses the group operation. Each listed device whose state is MaintenanceMode gets
    ''' ExitMaintenanceMode with Username, and devices in other states are skipped. True means the
    ''' loops completed. False means an exception stopped them partway, and exits made before it are
    ''' kept.
    ''' </summary>
    Public Function Maint_ExitMaintenanceModeByDeviceGroups(ByVal DeviceGroups As List(Of Integer), Optional ByVal Username As String = "") As Boolean _
        Implements ISyslogServerManager.Maint_ExitMaintenanceModeByDeviceGroups
        Try

            For Each dg As Integer In DeviceGroups
                Dim devices As List(Of DeviceSettings) = getDeviceSettingsByDeviceGroup(dg)
                If Not IsNothing(devices) Then
                    For Each dev As DeviceSettings In devices
                        If dev.State = DeviceState.MaintenanceMode Then
                            mdConfig.mHostObject(dev.IPAddress).ExitMaintenanceMode(Username)
                        End If
                    Next
                End If
                devices = Nothing
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region


#End Region


End Class
