' Handles the device, notification, SNMP walk, policy template and monitor-file requests of
' ISyslogServerManager for the partial CustomerManager class. Notification calls go to
' mdNotifications, device data lives in the in-memory host tables and in ServerDBlog, and file
' operations serialize or deserialize XML under AppPath or ServerConfiguration.PolicyPath. Most
' members catch every exception and turn it into a status object, False or Nothing, so callers
' must check results rather than expect exceptions. Caller-supplied file names go through
' ResolveInFolder, which rejects any name that resolves outside its base folder.
Imports PelbeVel
Imports System.ServiceModel
Imports System.ComponentModel
Imports System.Xml.Serialization

Partial Friend Class CustomerManager
    Inherits MarshalByRefObject
    Implements ISyslogServerManager


#Region "INotifications"
    ''' <summary>
    ''' Returns whatever mdNotifications reports. An exception is caught and the function ends
    ''' without a Return, so the caller receives Nothing instead of an ActionResult.
    ''' </summary>
    Public Function TstMSTeamsNotification(NotificationID As String, Message As String) As ActionResult Implements ISyslogServerManager.TstMSTeamsNotification
        Try
            Return mdNotifications.TestMSTeamsNotification(NotificationID, Message)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' If the notification call throws, the function falls through the empty Catch and returns
    ''' Boolean's default, False.
    ''' </summary>
    Public Function TstSMSNotification(UserID As String, Message As String) As Boolean Implements ISyslogServerManager.TstSMSNotification
        Try

            Return mdNotifications.TestSMSNotification(UserID, Message)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' The local ActionResult is used only on the failure path. On success the result from
    ''' mdNotifications is passed back unchanged.
    ''' </summary>
    Public Function Send_SMSMessage(MobileNumber As String, Message As String) As ActionResult Implements ISyslogServerManager.Send_SMSMessage
        Dim ActionRes As New ActionResult
        Try

            Return mdNotifications.SendSMSMessage(MobileNumber, Message)
        Catch ex As Exception
            ' Failure is reported in the result with the exception text appended, rather than
            ' thrown across the service boundary.
            ActionRes.Status = False
            ActionRes.StatusText = "Failed To Send_SMSMessage " & ex.Message.ToString
            Return ActionRes
        End Try
    End Function
#End Region

#Region "Alarm"
    ''' <summary>
    ''' Returns the result of RemoveNotification, or False by default if it throws.
    ''' </summary>
    Public Function DeleteNotification(NotificationID As String) As Boolean Implements ISyslogServerManager.DeleteNotification
        Try

            Return mdNotifications.RemoveNotification(NotificationID)
        Catch ex As Exception

        End Try
    End Function
#End Region

#Region "Device Type"

    ''' <summary>
    ''' Counts the entries in mdConfig.mHostObject. If reading the count throws, the function
    ''' returns Integer's default, 0.
    ''' </summary>
    Public Function getDeviceCount() As Integer Implements ISyslogServerManager.getDeviceCount
        Try
            getDeviceCount = mdConfig.mHostObject.Count
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Looks the device up by key in mdConfig.mHostObject and pushes the new settings to that host
    ''' object. As a Sub, it reports no failure to the caller: a bad key or a failed update ends
    ''' quietly in the Catch.
    ''' </summary>
    Public Sub SaveDeviceSettings(Device As String, Settings As PelbeVel.DeviceSettings) Implements ISyslogServerManager.SaveDeviceSettings
        Try
            Dim Data = mdConfig.mHostObject(Device)
            Data.updatedeviceconfiguration(Settings)
        Catch ex As Exception

        End Try
    End Sub

    Public Function ReloadDeviceSettings(Device As String) As Boolean Implements ISyslogServerManager.ReloadDeviceSettings

    End Function

    ''' <summary>
    ''' On failure the error is logged through ServerDBlog with the method name as its source, and
    ''' Nothing is returned.
    ''' </summary>
    Public Function getDNSHostName(IPAddress As String) As String Implements ISyslogServerManager.getDNSHostName
        Try
            Return dnsClass.GetHostname(IPAddress)

        Catch ex As Exception
            ServerDBlog.SendErrorMessage("getDNSHostName", "Error in getDNSHostName " & ex.Message)
            getDNSHostName = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the shared DeviceTypeCollection instance as it is held, not a fresh database query.
    ''' </summary>
    Public Function getServerDeviceTypes() As mDeviceTypesCollection Implements ISyslogServerManager.getServerDeviceTypes
        Try
            Return DeviceTypeCollection
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Vendor names come straight from the database layer. Any exception yields Nothing rather than
    ''' an empty list.
    ''' </summary>
    Public Function GetAllDeviceVendors() As List(Of String) Implements ISyslogServerManager.GetAllDeviceVendors
        Try
            Return ServerDBlog.GetAllDeviceVendors()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds a device to the database only, keyed by a freshly generated GUID. The IP address is
    ''' checked first, so a second call with the same IP returns "Device Already exist" with State
    ''' False. The new row gets group 0 and an empty description.
    ''' </summary>
    Public Function AddDevice(IPaddress As String, Hostname As String, DeviceType As Integer, Enabled As Boolean) As PelbeVel.AddDeviceError Implements ISyslogServerManager.AddDevice
        Try
            Dim deviceKey = getGuid.ToString
            If ServerDBlog.checkIfDeviceExist(IPaddress) = False Then
                ' CreateDevice returning False gives a "creation failed" result. An exception
                ' instead puts its own message in ErrorString.
                If ServerDBlog.CreateDevice(deviceKey, IPaddress, Hostname, DeviceType, Enabled, 0, "") = True Then
                    Dim adderror = New PelbeVel.AddDeviceError() With {
                        .ErrorString = "Device created successfully",
                        .State = True
                    }
                    Return adderror
                Else
                    Dim adderror = New PelbeVel.AddDeviceError() With {
                        .ErrorString = "Device creation failed",
                        .State = False
                    }
                    Return adderror
                End If
            Else
                Dim adderror = New PelbeVel.AddDeviceError() With {
                        .ErrorString = "Device Already exist",
                        .State = False
                    }
                Return adderror
            End If

        Catch ex As Exception
            Dim adderror = New PelbeVel.AddDeviceError() With {
                        .ErrorString = ex.Message,
                        .State = False
                    }
            Return adderror
        End Try
    End Function

    ''' <summary>
    ''' Registers a device in several places in order: the not-granted list, the in-memory host
    ''' table keyed by IP, the granted-hosts list and its XML file, and then the database if no row
    ''' exists yet. Finally the settings are applied to the host object. Any exception returns
    ''' Nothing rather than an AddDeviceError, so callers must test for Nothing.
    ''' </summary>
    Public Function AddNewDevice(inDeviceSettings As PelbeVel.DeviceSettings) As PelbeVel.AddDeviceError Implements ISyslogServerManager.AddNewDevice
        Try
            Dim Res As New PelbeVel.AddDeviceError
            Dim DeviceNum As Integer
            'Check if ip addres is a not gantied host
            If checkNotGrantedHost(inDeviceSettings.IPAddress) Then
                'Host is a not granted host, remove it from data object and add the new device to .XML file
                notGrantedHosts.Remove(notGrantedHosts.Find(inDeviceSettings.IPAddress))
            End If
            ' A device already in the granted list is refused with State False, and nothing else
            ' changes.
            If Not checkGrantedHost(inDeviceSettings.IPAddress) Then
                Dim newHostObject As New SyslogHost(inDeviceSettings.IPAddress)

                'set Hostname
                If inDeviceSettings.HostName = "" Then
                    ' An empty host name falls back to the IP address, so the host object always
                    ' has a displayable name.
                    newHostObject.Hostname = inDeviceSettings.IPAddress
                Else
                    newHostObject.Hostname = inDeviceSettings.HostName
                End If
                newHostObject.IPAddress = inDeviceSettings.IPAddress
                ' The table is keyed by IP address. Every later lookup in this method, including
                ' the final settings update, uses that same key.
                mHostObject.Add(inDeviceSettings.IPAddress, newHostObject)
                ' Handlers are attached so that database errors, alerts, log writes and IP changes
                ' raised by the new host reach this manager.
                AddHandler newHostObject.DBwrEvent, AddressOf DBErrorEvent
                AddHandler newHostObject.AlertByNotification, AddressOf AlertByNotification
                AddHandler newHostObject.WriteToLog, AddressOf WriteToLogFile
                AddHandler newHostObject.DeviceIPChanged, AddressOf DeviceIPChanged
                Dim grantedDevice As New GrantedDeviceClass
                grantedDevice.IPAddress = inDeviceSettings.IPAddress
                ' GrantedHosts is locked while it is changed, since it is a shared list. The XML
                ' file is rewritten from the full list right after.
                SyncLock GrantedHosts
                    GrantedHosts.Add(grantedDevice)
                End SyncLock
                SaveGrantedHostsList(AppPath & "\grantedhosts.xml", GrantedHosts)
                If ServerDBlog.checkIfDeviceExist(inDeviceSettings.IPAddress) = False Then
                    'Add device to database

                    If String.IsNullOrEmpty(inDeviceSettings.DeviceType) Then
                        ' A missing device type is stored as the standard syslog type, which the
                        ' Select below then maps.
                        inDeviceSettings.DeviceType = "STDSYSLOG"
                    End If
                    ' Maps the type string to the numeric device type stored in the database. A
                    ' string matching no Case leaves DeviceNum at its Integer default of 0. Note
                    ' that "EVTELIN" maps to NEOSEC, not to a member of the same name.
                    Select Case inDeviceSettings.DeviceType
                        Case "PIX"
                            DeviceNum = PelbeVel.Devicetype.PIX
                        Case "CISCOVPN"
                            DeviceNum = PelbeVel.Devicetype.CISCOVPN
                        Case "CISCOACS"
                            DeviceNum = PelbeVel.Devicetype.CISCOACS
                        Case "IOSSWITCH"
                            DeviceNum = PelbeVel.Devicetype.IOSSWITCH
                        Case "IOSROUTER"
                            DeviceNum = PelbeVel.Devicetype.IOSROUTER
                        Case "SNORT"
                            DeviceNum = PelbeVel.Devicetype.SNORT
                        Case "STDSYSLOG"
                            DeviceNum = PelbeVel.Devicetype.SYSLOG
                        Case "EVTLOG"
                            DeviceNum = PelbeVel.Devicetype.EVTLOG
                        Case "VMHOST"
                            DeviceNum = PelbeVel.Devicetype.VMHOST
                        Case "PRINTER"
                            DeviceNum = PelbeVel.Devicetype.PRINTER
                        Case "MERAKIFW"
                            DeviceNum = PelbeVel.Devicetype.MERAKIFW
                        Case "MERAKIWIFI"
                            DeviceNum = PelbeVel.Devicetype.MERAKIWIFI
                        Case "MERAKISW"
                            DeviceNum = PelbeVel.Devicetype.MERAKISW
                        Case "CISCOFTD"
                            DeviceNum = PelbeVel.Devicetype.CISCOFTD
                        Case "QNAPNAS"
                            DeviceNum = PelbeVel.Devicetype.QNAPNAS
                        Case "SYNOLOGYNAS"
                            DeviceNum = PelbeVel.Devicetype.SYNOLOGYNAS
                        Case "EQUALLOGIC"
                            DeviceNum = PelbeVel.Devicetype.EQUALLOGIC
                        Case "WINDOWSAGENT"
                            DeviceNum = PelbeVel.Devicetype.WINDOWSAGENT
                        Case "EVTELIN"
                            DeviceNum = PelbeVel.Devicetype.NEOSEC
                    End Select
                    ' Both a Nothing and a zero-length DeviceID get a new generated ID, so the
                    ' database row always receives a non-empty ID.
                    If IsNothing(inDeviceSettings.DeviceID) Then
                        inDeviceSettings.DeviceID = getAlertGuid.ToString
                    Else
                        If inDeviceSettings.DeviceID.Length <= 0 Then
                            inDeviceSettings.DeviceID = getAlertGuid.ToString
                        End If
                    End If
                    inDeviceSettings.State = inDeviceSettings.State

                    ' Comparing with = Nothing tests against the type's default value, so a
                    ' default group (0 for a number) is also replaced with group 2, not only a
                    ' missing one.
                    If IsNothing(inDeviceSettings.DeviceGroup) Then
                        inDeviceSettings.DeviceGroup = 2
                    Else
                        If inDeviceSettings.DeviceGroup = Nothing Then
                            inDeviceSettings.DeviceGroup = 2
                        End If
                    End If
                    ' The return value of CreateDevice is not checked. The method still reports
                    ' success once the host object has been updated.
                    ServerDBlog.CreateDevice(inDeviceSettings.DeviceID, inDeviceSettings.IPAddress, inDeviceSettings.HostName, DeviceNum, inDeviceSettings.State, inDeviceSettings.DeviceGroup, inDeviceSettings.Description)
                End If
                mHostObject(inDeviceSettings.IPAddress).updatedeviceconfiguration(inDeviceSettings)
                Res.State = True
                Return Res
            Else
                Res.State = False
                Res.ErrorString = "Device Already Present in Granted Devices, Please Choose another device"
                Return Res
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the type held on the in-memory host object for the given key. An empty key returns
    ''' Nothing at once, and any exception from the lookup also returns Nothing.
    ''' </summary>
    Public Function getDeviceType(Device As String) As String Implements ISyslogServerManager.getDeviceType
        Try
            If String.IsNullOrEmpty(Device) = False Then
                Return mHostObject(Device).devicetype
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' An overload outside the interface that reads all device types from the database. On an
    ''' exception it falls through and returns Nothing.
    ''' </summary>
    Public Function getDeviceType() As List(Of mDeviceTypes)
        Try
            Return ServerDBlog.GetAllDeviceTypes()
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Reads the log-message status list from the host object for this device. A failed lookup
    ''' gives Nothing.
    ''' </summary>
    Public Function getDeviceLogMessages(device As String) As List(Of LogMessageClass) Implements ISyslogServerManager.getDeviceLogMessages
        Try
            Return mHostObject(device).Getlogmessagestatus
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region
#Region "Policies"

#Region "Snmp Walk"
    ''' <summary>
    ''' Only files that resolve inside AppPath are read. A name that is rejected, a missing file and
    ''' a file that fails to deserialize all return the same "File does not exist" text with
    ''' RemoteDataPresent False.
    ''' </summary>
    Public Function OpenSNMPWalk(Filename As String) As RemoteFileReturnEvent Implements ISyslogServerManager.OpenSNMPWalk
        Dim Res As New RemoteFileReturnEvent
        Try
            Dim WalkFile As String = ResolveInFolder(AppPath, Filename)
            If WalkFile IsNot Nothing AndAlso System.IO.File.Exists(WalkFile) Then
                Dim SNMPwalkSer As New XmlSerializer(GetType(SNMPWalkCollection))

                Using str As New System.IO.FileStream(WalkFile, IO.FileMode.Open)
                    Dim WalkCollection As SNMPWalkCollection
                    ' The stream is opened read-only with FileMode.Open. The Return inside Using
                    ' still disposes it before the result reaches the caller.
                    WalkCollection = SNMPwalkSer.Deserialize(str)
                    Res.Status = True
                    Res.RemoteDataPresent = True
                    Res.RemoteData = WalkCollection
                    Return Res
                End Using
            Else
                Res.Status = False
                Res.StatusText = "File does not exist"
                Res.RemoteDataPresent = False
                Return Res
            End If
        Catch ex As Exception
            Res.Status = False
            Res.StatusText = "File does not exist"
            Res.RemoteDataPresent = False
            Return Res
        End Try
    End Function

    ''' <summary>
    ''' Writes the walk to AppPath as snmpwalk_&lt;device&gt;_&lt;date string&gt;.walk. Because
    ''' Device is part of the name, a value that would place the file outside AppPath makes
    ''' ResolveInFolder return Nothing, and the method returns False.
    ''' </summary>
    Public Function SaveSNMPWalk(Device As String, SNMPWalkData As SNMPWalkCollection) As Boolean Implements ISyslogServerManager.SaveSNMPWalk
        Try
            Dim SNMPwalkSer As New XmlSerializer(GetType(SNMPWalkCollection))
            Dim tmpname = ResolveInFolder(AppPath, "snmpwalk_" & Device & "_" & DateToFileString(Date.Now) & ".walk")
            If tmpname Is Nothing Then
                Return False
            End If
            ' FileMode.Create replaces a file of the same name, so two saves producing the same
            ' date string keep only the later one.
            Using str As New System.IO.FileStream(tmpname, IO.FileMode.Create)
                SNMPwalkSer.Serialize(str, SNMPWalkData)
            End Using
            SNMPwalkSer = Nothing

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region
#Region "EventLogPolicy"
    ''' <summary>
    ''' Takes the device's active event collection, sets its description when a non-empty one is
    ''' given, and clears AlertID and TimeFirstAlert on every entry. It then hands the collection to
    ''' a new RemoteFileClass, which does the actual save. A failed lookup or save returns Nothing.
    ''' </summary>
    Public Function SaveAsPolicyCollection(Device As String, Filename As String, FilePath As String, PolicyDescription As String) As RemoteFileReturnEvent Implements ISyslogServerManager.SaveAsPolicyCollection
        Try
            Dim PolCol As EventActionCollection = mHostObject(Device).ActiveLogMessageEventCollection
            If PolicyDescription <> "" Then
                PolCol.PolicyDescription = PolicyDescription
            End If
            Dim LogMessageevAct As New mLogMessageEventAction
            ' The loop variable replaces the instance created on the line above, so that New
            ' object is never used.
            For Each LogMessageevAct In PolCol
                LogMessageevAct.AlertID = Nothing
                LogMessageevAct.TimeFirstAlert = Nothing
            Next
            RemoteFileSystem = New NSSWRemoteFileGenerel.RemoteFileClass
            Return RemoteFileSystem.SaveAsPolicyCollection(Filename, FilePath, PolCol)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


#End Region

#Region "Policy Templates"
    ''' <summary>
    ''' Template names are resolved inside ServerConfiguration.PolicyPath. With overwrite False, an
    ''' existing file is refused with a message. With overwrite True, FileMode.Create truncates it.
    ''' A serialization error returns Status False with no StatusText.
    ''' </summary>
    Public Function SaveAsPolicyTemplate(Template As PolicyTemplates, Filename As String, Optional overwrite As Boolean = False) As RemoteFileReturnEvent Implements ISyslogServerManager.SaveAsPolicyTemplate
        Dim Res As New RemoteFileReturnEvent
        Try
            Dim TemplateFile As String = ResolveInFolder(ServerConfiguration.PolicyPath, Filename)
            If TemplateFile Is Nothing Then
                Res.Status = False
                Res.StatusText = "Invalid file name"
                Return Res
            End If
            If overwrite = False Then
                If System.IO.File.Exists(TemplateFile) Then
                    Res.Status = False
                    Res.StatusText = "File already exist, please supply another name"
                    Return Res
                End If
            End If
            Dim PolicyTempSer As New XmlSerializer(GetType(PolicyTemplates))
            Using str As New System.IO.FileStream(TemplateFile, IO.FileMode.Create)
                PolicyTempSer.Serialize(str, Template)
            End Using
            PolicyTempSer = Nothing
            Res.Status = True
            Return Res
        Catch ex As Exception
            Res.Status = False
            Return Res
        End Try
    End Function

    ''' <summary>
    ''' Mirrors OpenSNMPWalk but reads a PolicyTemplates object from the policy folder. The Return
    ''' comes after the Using block, so the stream is closed first.
    ''' </summary>
    Function OpenPolicyTemplate(Filename As String) As RemoteFileReturnEvent Implements ISyslogServerManager.OpenPolicyTemplate
        Dim Res As New RemoteFileReturnEvent
        Try
            Dim TemplateFile As String = ResolveInFolder(ServerConfiguration.PolicyPath, Filename)
            If TemplateFile IsNot Nothing AndAlso System.IO.File.Exists(TemplateFile) Then
                Dim PolicyTempSer As New XmlSerializer(GetType(PolicyTemplates))
                Dim Policy As PolicyTemplates
                Using str As New System.IO.FileStream(TemplateFile, IO.FileMode.Open)

                    Policy = PolicyTempSer.Deserialize(str)
                    Res.Status = True
                    Res.RemoteDataPresent = True
                    Res.RemoteData = Policy


                End Using
                Return Res
            Else
                Res.Status = False
                Res.StatusText = "File does not exist"
                Res.RemoteDataPresent = False
                Return Res
            End If
        Catch ex As Exception
            Res.Status = False
            Res.StatusText = "File does not exist"
            Res.RemoteDataPresent = False
            Return Res
        End Try
    End Function

    ''' <summary>
    ''' The inner Try separates a failed delete, which reports the exception text, from an outer
    ''' error such as a failure while resolving the path.
    ''' </summary>
    Public Function DeletePolicyTemplate(FileName As String) As RemoteFileReturnEvent Implements ISyslogServerManager.DeletePolicyTemplate
        Dim Res As New RemoteFileReturnEvent
        Try
            Dim TemplateFile As String = ResolveInFolder(ServerConfiguration.PolicyPath, FileName)
            If TemplateFile IsNot Nothing AndAlso System.IO.File.Exists(TemplateFile) Then
                Try
                    System.IO.File.Delete(TemplateFile)
                    Res.Status = True
                    Res.StatusText = "File Deleted"
                    Res.RemoteDataPresent = False
                    Return Res
                Catch ex As Exception
                    Res.Status = False
                    Res.StatusText = "Failed to delte file " & ex.Message
                    Res.RemoteDataPresent = False
                    Return Res
                End Try
            Else
                Res.Status = False
                Res.StatusText = "File does not exist"
                Res.RemoteDataPresent = False
                Return Res
            End If
        Catch ex As Exception
            Res.Status = False
            Res.StatusText = "Error in DeletePolicyTemplate " & ex.Message
            Res.RemoteDataPresent = False
            Return Res
        End Try
    End Function
#End Region
#Region "Monitor File"
    ''' <summary>
    ''' Maps the agent type to one fixed file name in AppPath, so no caller-supplied name reaches
    ''' the path. Every agent type is deserialized as SNMPMonitorCollection. A value matching no
    ''' Case leaves FileName empty, the existence check then fails, and the method returns "File
    ''' does not exist".
    ''' </summary>
    Public Function OpenMonitorFile(MonAgentType As MonitorAgentType) As RemoteFileReturnEvent Implements ISyslogServerManager.OpenMonitorFile
        Dim Res As New RemoteFileReturnEvent
        Try
            Dim FileName As String = ""
            Select Case MonAgentType
                Case MonitorAgentType.PORT
                    FileName = "PORT_MONITORS.XML"
                Case MonitorAgentType.SNMP
                    FileName = "SNMP_MONITORS.XML"
                Case MonitorAgentType.WINRM
                    FileName = "WINRM_MONITORS.XML"
                Case MonitorAgentType.WMI
                    FileName = "WMI_MONITORS.XML"


            End Select

            If System.IO.File.Exists(AppPath & "\" & FileName) Then
                Dim MonitorCollection As SNMPMonitorCollection
                Dim SNMPMonSer As New XmlSerializer(GetType(SNMPMonitorCollection))
                Using str As New System.IO.FileStream(AppPath & "\" & FileName, IO.FileMode.Open)
                    MonitorCollection = SNMPMonSer.Deserialize(str)
                    SNMPMonSer = Nothing
                    Res.Status = True
                    Res.RemoteDataPresent = True
                    Res.RemoteData = MonitorCollection
                    Return Res
                End Using
            Else
                Res.Status = False
                Res.StatusText = "File does not exist"
                Res.RemoteDataPresent = False
                Return Res
            End If
        Catch ex As Exception
            Res.Status = False
            Res.StatusText = "File does not exist"
            Res.RemoteDataPresent = False
            Return Res
        End Try
    End Function

    ''' <summary>
    ''' Writes the collection to the fixed file for the agent type, replacing any existing content.
    ''' Any exception, including one from an agent type with no mapped file name, returns Status
    ''' False without a message.
    ''' </summary>
    Public Function SaveMonitorFile(MonitorCol As SNMPMonitorCollection, MonAgentType As MonitorAgentType) As RemoteFileReturnEvent Implements ISyslogServerManager.SaveMonitorFile
        Dim Result As New RemoteFileReturnEvent
        Try
            Dim FileName As String = ""
            Select Case MonAgentType
                Case MonitorAgentType.PORT
                    FileName = "PORT_MONITORS.XML"
                Case MonitorAgentType.SNMP
                    FileName = "SNMP_MONITORS.XML"
                Case MonitorAgentType.WINRM
                    FileName = "WINRM_MONITORS.XML"
                Case MonitorAgentType.WMI
                    FileName = "WMI_MONITORS.XML"

            End Select
            Dim SNMPMonSer As New XmlSerializer(GetType(SNMPMonitorCollection))
            Using str As New System.IO.FileStream(AppPath & "\" & FileName, IO.FileMode.Create)
                SNMPMonSer.Serialize(str, MonitorCol)
            End Using
            SNMPMonSer = Nothing
            Result.Status = True
            Return Result
        Catch ex As Exception
            Result.Status = False
            Return Result
        End Try
    End Function
#End Region


#End Region

    ''' <summary>
    ''' Returns the full path of Name inside BaseFolder, or Nothing if Name is empty or resolves
    ''' outside it. An empty BaseFolder means the current directory. Example: with base C:\App,
    ''' "..\x.xml" resolves to C:\x.xml, which does not start with C:\App\, so the result is
    ''' Nothing.
    ''' </summary>
    Private Function ResolveInFolder(BaseFolder As String, Name As String) As String
        If String.IsNullOrEmpty(Name) Then Return Nothing
        ' Trailing separators are trimmed and exactly one is added back, so the prefix test below
        ' cannot match a sibling folder. For example, C:\AppData\f does not start with C:\App\.
        Dim basePath As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(BaseFolder), ".", BaseFolder)).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        ' GetFullPath collapses ".." segments before the check. If Name is rooted, Combine returns
        ' Name itself, and the prefix test still rejects it unless it lies under the base.
        Dim fullPath As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(basePath, Name))
        If Not fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Return fullPath
    End Function

End Class
