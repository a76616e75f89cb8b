' Implements the ISyslogServerManager operations for deleting a device, resolving alerts, running
' firewall and switch commands, and switching database debug flags on and off. DeleteDevice works
' through shared state in a fixed order: the GrantedHosts list and its XML file, then management
' disable, then the in-memory mHostObject table keyed by IP address, then the database records.
' Each PIX and switch method creates its own NSPIXActions.PIXActions, calls InitCredentials, sets
' Host and sometimes Port, and returns the command's text. A credential failure or exception is
' reported as Nothing or an empty string rather than thrown. The debug setters update runtime
' flags and/or ServerConfiguration, then rewrite serverconfiguration.cfg under AppPath.
Imports PelbeVel
Imports FGAlerter

Imports NSslackClient
Imports System.Net
Imports System.Security.Principal


Imports System.Xml.Serialization
Imports FGSchedule



Partial Friend Class CustomerManager
    Inherits MarshalByRefObject
    Implements ISyslogServerManager


    ''' <summary>
    ''' Returns True only when a granted host with this IP exists, a mHostObject entry matches both
    ''' DeviceID and IPAddress, and UpdateDeviceStatus succeeds. After that point, a failure in any
    ''' of the later database deletions is only logged and does not change the True result.
    ''' </summary>
    Public Function DeleteDevice(DeviceID As String, IPAddress As String, Optional ByVal Keepdata As Boolean = False) As Boolean Implements ISyslogServerManager.DeleteDevice


        Try
            ' Every step writes a progress line through ServerDBlog.SendErrorMessage, so a partial
            ' deletion can be followed in the error log.
            ServerDBlog.SendErrorMessage("DeleteDevice - Started", "Device " & IPAddress & " DeviceID : " & DeviceID)
            '' first remove it from GrantedHosts
            Dim lstRemoveAccessIPs As List(Of GrantedDeviceClass)

            ' first remove any hosts that might be missing
            For Each xGrantedDevice As GrantedDeviceClass In GrantedHosts.ToList
                ' The loop runs over a ToList snapshot, so removing Nothing entries from
                ' GrantedHosts does not disturb the enumeration. The later Where lambda reads
                ' s.IPAddress and would throw on a Nothing entry.
                If IsNothing(xGrantedDevice) Then GrantedHosts.Remove(xGrantedDevice)
            Next


            ' Matching is by IP address only, so every granted entry with this address is removed,
            ' whatever its deviceID.
            lstRemoveAccessIPs = GrantedHosts.Where(Function(s) s.IPAddress = IPAddress).ToList

            If Not IsNothing(lstRemoveAccessIPs) Then
                ' With no matching granted host, the method returns False here, before anything is
                ' saved, disabled or deleted.
                If lstRemoveAccessIPs.Count > 0 Then
                    For Each lstRemoveAccessIP As GrantedDeviceClass In lstRemoveAccessIPs
                        If Not String.IsNullOrEmpty(lstRemoveAccessIP.deviceID) Then
                            ServerDBlog.SendErrorMessage("DeleteDevice - Removed From GrandtedHosts", "Device " & lstRemoveAccessIP.IPAddress & " DeviceID " & lstRemoveAccessIP.deviceID)
                        Else
                            ServerDBlog.SendErrorMessage("DeleteDevice - Removed From GrandtedHosts", "Device " & lstRemoveAccessIP.IPAddress)
                        End If
                        GrantedHosts.Remove(lstRemoveAccessIP)
                    Next
                Else
                    ServerDBlog.SendErrorMessage("DeleteDevice - Failed to remove device from GrandtedHosts", "Device " & IPAddress & " DeviceID : " & DeviceID)
                    DeleteDevice = False
                    Exit Function
                End If
            Else
                ServerDBlog.SendErrorMessage("DeleteDevice - Failed to remove device from GrandtedHosts Nothing Found", "Device " & IPAddress & " DeviceID : " & DeviceID)
                DeleteDevice = False
                Exit Function
            End If


            ' The pruned list is persisted before the other steps, so the access removal survives
            ' even if a later step throws.
            SaveGrantedHostsList(AppPath & "\grantedhosts.xml", GrantedHosts)
            ServerDBlog.SendErrorMessage("DeleteDevice - After SavegrandtedHosts", "Device " & IPAddress & " DeviceID : " & DeviceID)
            ' A failed management disable is logged, but deletion still continues.
            If Not Mgmt_DisableManagement(IPAddress) Then
                ServerDBlog.SendErrorMessage("DeleteDevice - Disable Management Failed", "Device " & IPAddress & " DeviceID : " & DeviceID)
            Else
                ServerDBlog.SendErrorMessage("DeleteDevice - Disable Management Success", "Device " & IPAddress & " DeviceID : " & DeviceID)
            End If
            ServerDBlog.SendErrorMessage("DeleteDevice - Starting to Cycle all the devices", "Device " & IPAddress & " DeviceID : " & DeviceID)
            Dim myDictionaryEntry As DictionaryEntry
            Dim xSyslogHost As SyslogHost
            Dim xDevicSettings As DeviceSettings

            ' Finds the first host whose settings match both DeviceID and IPAddress, marks it
            ' NotManaged, and keeps those settings for the database update. If nothing matches,
            ' xDevicSettings stays Nothing.
            For Each myDictionaryEntry In mHostObject
                Dim xCurrentSettings As DeviceSettings
                xSyslogHost = myDictionaryEntry.Value
                xCurrentSettings = xSyslogHost.GetDeviceSettings

                ' Both values must match. A device re-added under the same IP with a new DeviceID
                ' is therefore not touched here.
                If xCurrentSettings.DeviceID = DeviceID And xCurrentSettings.IPAddress = IPAddress Then
                    xCurrentSettings.State = DeviceState.NotManaged
                    xCurrentSettings.Status = DeviceStatus.NotManaged
                    xDevicSettings = New DeviceSettings
                    xDevicSettings = xCurrentSettings
                    ServerDBlog.SendErrorMessage("DeleteDevice - Device Status set to NotManaged and Disabled", "Device " & IPAddress & " DeviceID : " & DeviceID)
                    Exit For
                End If
            Next



            ' If UpdateDeviceStatus returns False, no branch below assigns the result, so the
            ' function returns the Boolean default of False and the host stays in mHostObject.
            If Not IsNothing(xDevicSettings) Then
                ServerDBlog.SendErrorMessage("DeleteDevice - Starting to delete the Device", "Device " & IPAddress & " DeviceID : " & DeviceID)
                If ServerDBlog.UpdateDeviceStatus(xDevicSettings) Then


                    ' A VMHOST device's mapping is looked up as an infrastructure host. Any other
                    ' type is looked up as an infrastructure device. In both cases the lookup uses
                    ' DeviceID, and the mapping is removed only when one is found.
                    If xDevicSettings.DeviceType = "VMHOST" Then
                        Dim xVmInfra As vmInfrastructureHost = ServerDBlog.vmgetInfrastructureHostByDeviceID(xDevicSettings.DeviceID)

                        If Not IsNothing(xVmInfra) Then

                            ServerDBlog.vmRemoveMappingvmInfrastructureHost(xVmInfra)
                        End If
                    Else
                        Dim xVmInfra As vmInfrastructureDevice = ServerDBlog.vmgetInfrastructureDeviceByDeviceID(xDevicSettings.DeviceID)

                        If Not IsNothing(xVmInfra) Then

                            ServerDBlog.vmRemoveMappingvmInfrastructureDevice(xVmInfra)
                        End If

                    End If






                    ' mHostObject is keyed by IP address. This entry is removed after the
                    ' enumeration above has ended, so the table is not changed while it is being
                    ' enumerated.
                    mHostObject.Remove(IPAddress)
                    ServerDBlog.SendErrorMessage("DeleteDevice - Device removed from internal list", "Device " & IPAddress & " DeviceID : " & DeviceID)

                    ' deletion of device and its related infomation... interface, monitors, etc

                    ' delete any data related to this device i.e. Interface, monitors

                    If Not ServerDBlog.SNMP_RemoveAllInterfaces(INET_ATON(IPAddress)) Then
                        ServerDBlog.SendErrorMessage("DeleteDevice - SNMP_RemoveAllInterfaces", "Failed to Delete All Interfaces for Device " & IPAddress & " from database")
                    Else
                        ServerDBlog.SendErrorMessage("DeleteDevice - Removed All Network Interfaces", "Device " & IPAddress & " DeviceID : " & DeviceID)
                    End If

                    ' Interfaces and monitors are removed by INET_ATON of the address, while the
                    ' device row below is removed by DeviceID and IPAddress.
                    If Not ServerDBlog.DeleteAllMonitorsByDevice(INET_ATON(IPAddress)) Then
                        ServerDBlog.SendErrorMessage("DeleteDevice - DeleteAllMonitorsByDevice", "Failed to Delete All Monitors for Device " & IPAddress & " from database")
                    Else
                        ServerDBlog.SendErrorMessage("DeleteDevice - Removed All Monitors", "Device " & IPAddress & " DeviceID : " & DeviceID)
                    End If

                    ' Each of these removals is attempted independently. A failure in one does not
                    ' stop the ones after it.
                    If Not ServerDBlog.DeleteDevice(DeviceID, IPAddress) Then
                        ServerDBlog.SendErrorMessage("DeleteDevice - DeleteDevice", "Failed to Delete Device " & IPAddress & " from database")
                    Else
                        ServerDBlog.SendErrorMessage("DeleteDevice - Removed Device", "Device " & IPAddress & " DeviceID : " & DeviceID)
                    End If


                    Dim xResultEntitiy As New ActionResult


                    ' Hardware entity records are removed by DeviceID alone. ActionResult.Status
                    ' reports the outcome.
                    xResultEntitiy = ServerDBlog.Delete_Asset_HW_EntityPhysical(DeviceID)

                    If Not xResultEntitiy.Status Then
                        ServerDBlog.SendErrorMessage("DeleteEntotyPhysical - DeleteDevice", "Failed to Delete Device " & IPAddress & " from database")
                    Else
                        ServerDBlog.SendErrorMessage("DeleteEntotyPhysical - Removed Device", "Device " & IPAddress & " DeviceID : " & DeviceID)
                    End If



                    DeleteDevice = True

                End If
            Else
                ' Reached only when no mHostObject entry matched both identifiers. The
                ' granted-host removal and file save above have already happened.
                ServerDBlog.SendErrorMessage("DeleteDevice - Failed to delete Device from Database", "Device " & IPAddress & " DeviceID : " & DeviceID)
                DeleteDevice = False
            End If

        Catch ex As Exception
            ' Any exception returns False, and the steps already completed are not rolled back.
            ServerDBlog.SendErrorMessage("DeleteDevice - Failed", ex.Message.ToString)
            DeleteDevice = False
        End Try


    End Function


    ''' <summary>
    ''' The event mapping is dropped only after the database accepts the resolution. An exception
    ''' falls through the empty Catch, and the function returns False by default.
    ''' </summary>
    Public Function SetAlertResolution(ByVal AlertID As String, ByVal Resolution As Integer, Optional ByVal user As String = "") As Boolean Implements ISyslogServerManager.SetAlertResolution


        Try
            ' The user argument defaults to an empty string and is passed on unchanged.
            If ServerDBlog.SetAlertResolution(AlertID, Resolution, user) Then
                'update eventmapper
                DelAlertEventMapping(AlertID)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
        End Try

    End Function
    ''' <summary>
    ''' Works like SetAlertResolution but goes through the acknowledge variant in ServerDBlog, with
    ''' the same mapping removal and the same False result on exception.
    ''' </summary>
    Public Function SetAlertResolutionAcknowledge(ByVal AlertID As String, ByVal Resolution As Integer, Optional ByVal user As String = "") As Boolean Implements ISyslogServerManager.SetAlertResolutionAcknowledge

        Try
            If ServerDBlog.SetAlertResolutionAckKnowledge(AlertID, Resolution, user) Then
                'update eventmapper
                DelAlertEventMapping(AlertID)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
        End Try


    End Function

#Region "PIX"

    ''' <summary>
    ''' Retrives PIX running configuration
    ''' </summary>
    ''' <param name="Username"></param>
    ''' <param name="Password"></param>
    ''' <param name="Host"></param>
    ''' <param name="Port"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getPIXConfiguration(ByVal Username As String, ByVal Password As String, ByVal Host As String, Optional ByVal Port As Int32 = 0) As String Implements ISyslogServerManager.getPIXConfiguration
        Try
            Dim pixActions As New NSPIXActions.PIXActions
            ' This is the only PIX method here that attaches the PIXError handler, so errors
            ' raised by other calls are not routed to ServerDBLogErrorHandler.
            AddHandler pixActions.PIXError, AddressOf ServerDBLogErrorHandler.ServerDBLog_ErrorHandler

            If pixActions.InitCredentials(Username, Password) Then

                pixActions.Host = Host
                ' A Port of zero or less leaves the PIXActions default port in place.
                If Port > 0 Then
                    pixActions.Port = Port
                End If
                Return pixActions.PIX_Write_Terminal()

            Else
                ' Nothing signals a credential setup failure. Callers cannot tell it apart from an
                ' exception, which also returns Nothing.
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try



    End Function


    ''' <summary>
    ''' Retrives PIX running configuration
    ''' </summary>
    ''' <param name="Username"></param>
    ''' <param name="Password"></param>
    ''' <param name="Host"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getPIXSaveConfigurationToServer(ByVal Username As String, ByVal Password As String, ByVal Host As String, ByVal TFTP_Server As String, ByVal Filename As String) As String Implements ISyslogServerManager.getPIXSaveConfigurationToServer
        Try
            Dim pixActions As New NSPIXActions.PIXActions

            ' Both inputs are checked before credentials are initialised. Either one being empty
            ' returns a message string instead of Nothing. There is no Port parameter, so the
            ' helper's default port is always used.
            If TFTP_Server = "" Or Filename = "" Then
                Return "No TFTP Server or Filename defined"
            End If

            If pixActions.InitCredentials(Username, Password) Then

                pixActions.Host = Host
                Return pixActions.PIX_Write_Net(TFTP_Server, Filename)

            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try



    End Function

    ''' <summary>
    ''' Gets a collection of devices configuration
    ''' and store on the TFTP server.
    ''' <param name="SelectedDevices">PelbeVel.DeviceSettingsCollection</param>
    ''' Retrives PIX running configuration
    ''' Returns
    ''' a string containing the filenames that reside on TFTP server.
    ''' </summary>

    ''' <remarks></remarks>
    Public Function getPIXSaveSelectedDevicesConfigurationToServer(ByVal SelectedDevices As DeviceSettingsCollection) As ArrayList Implements ISyslogServerManager.getPIXSaveSelectedDevicesConfigurationToServer
        ' Produces one result string per device that passes InitCredentials. A device whose
        ' credentials fail adds nothing, so result positions can differ from device positions when
        ' a failure occurs. An exception at any point returns Nothing and loses the results
        ' gathered so far.
        Try

            Dim arlResults As New ArrayList

            For Each xDevice As DeviceSettings In SelectedDevices

                Dim pixActions As New NSPIXActions.PIXActions

                ' The name is the device address followed by "_.conf". For example, address
                ' a.b.c.d gives a.b.c.d_.conf.
                Dim filename As String = xDevice.IPAddress & "_.conf"

                ' An empty TFTPServerIP is replaced with a fixed default on the device object
                ' itself before use.
                If xDevice.TFTPServerIP = "" Then
                    xDevice.TFTPServerIP = "203.0.113.10"
                End If

                If xDevice.TFTPServerIP = "" Or filename = "" Then
                    arlResults.Add("No TFTP Server or Filename defined")
                    Continue For

                Else
                    ' Credentials come from the device's HttpsUsername and HttpsPassword, and the
                    ' port stays at the helper default.
                    If pixActions.InitCredentials(xDevice.HttpsUsername, xDevice.HttpsPassword) Then

                        pixActions.Host = xDevice.IPAddress
                        arlResults.Add(pixActions.PIX_Write_Net(xDevice.TFTPServerIP, filename))

                    End If

                End If

            Next


            Return arlResults
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Retrives PIX interface status
    ''' </summary>
    ''' <param name="Username"></param>
    ''' <param name="Password"></param>
    ''' <param name="Host"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getPIXShowInterfaces(ByVal Username As String, ByVal Password As String, ByVal Host As String, Optional ByVal Port As Int32 = 0) As String Implements ISyslogServerManager.getPIXShowInterfaces
        Try
            Dim pixActions As New NSPIXActions.PIXActions

            If pixActions.InitCredentials(Username, Password) Then

                pixActions.Host = Host
                If Port > 0 Then
                    pixActions.Port = Port
                End If
                Return pixActions.PIX_Show_Interface()
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Retrives PIX Version
    ''' </summary>
    ''' <param name="Username"></param>
    ''' <param name="Password"></param>
    ''' <param name="Host"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getPIXShowVersion(ByVal Username As String, ByVal Password As String, ByVal Host As String, Optional ByVal filename As String = "", Optional ByVal Port As Int32 = 0) As String Implements ISyslogServerManager.getPIXShowVersion
        Try
            Dim pixActions As New NSPIXActions.PIXActions
            Dim Result As String
            Dim MyDevice As New DeviceSettings


            If pixActions.InitCredentials(Username, Password) Then

                pixActions.Host = Host
                If Port > 0 Then
                    pixActions.Port = Port
                End If
                Result = pixActions.PIX_Show_Version()
                ' A failure in this block only skips the file write and is logged.
                ' The version text read above is still returned.
                Try
                    If filename <> "" Then

                        ' The device settings are read from mHostObject using Host as the key.
                        If Not IsNothing(mHostObject.Item(Host)) Then
                            MyDevice = mHostObject.Item(Host).getdevicesettings
                        End If

                        ' GetFullPath normalises both the folder and the combined path, so "..\"
                        ' segments are resolved before the prefix comparison.
                        Dim tftpFolder As String = System.IO.Path.GetFullPath("C:\Program Files\Cisco TFTP Server\")
                        Dim targetPath As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(tftpFolder, filename))
                        ' The file is written only if the resolved path stays under the folder.
                        ' For example, "ver.txt" is written there, but "..\ver.txt" resolves to
                        ' the parent folder and is skipped without a log entry. A rooted filename
                        ' makes Path.Combine return that filename alone, so it passes only if it
                        ' already lies inside the folder.
                        If targetPath.StartsWith(tftpFolder, StringComparison.OrdinalIgnoreCase) Then
                            WriteTextToFile(Result, targetPath)
                        End If
                    End If
                Catch ex As Exception
                    ServerDBlog.SendErrorMessage("getPIXShowVersion - Failed to write file", ex.Message.ToString)
                End Try

                Return Result
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Retrives PIX ISAKMP information e.g. phase 1 details.
    ''' </summary>
    ''' <param name="Username"></param>
    ''' <param name="Password"></param>
    ''' <param name="Host"></param>
    ''' <param name="port"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getPIXShowCryptoIsakmp(ByVal Username As String, ByVal Password As String, ByVal Host As String, Optional ByVal port As Int32 = 0) As String Implements ISyslogServerManager.getPIXShowCryptoIsakmp
        ' Follows the same pattern as the other single-device PIX methods: Nothing for a
        ' credential failure or exception, otherwise the command output.
        Try
            Dim pixActions As New NSPIXActions.PIXActions

            If pixActions.InitCredentials(Username, Password) Then

                pixActions.Host = Host
                If port > 0 Then
                    pixActions.Port = port
                End If
                Return pixActions.PIX_Show_Crypto_ISAKMP()
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Retrives PIX Security Association (VPN) informaiton
    ''' </summary>
    ''' <param name="Username"></param>
    ''' <param name="Password"></param>
    ''' <param name="Host"></param>
    ''' <param name="Port"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getPIXShowCryptoSa(ByVal Username As String, ByVal Password As String, ByVal Host As String, Optional ByVal Port As Int32 = 0) As String Implements ISyslogServerManager.getPIXShowCryptoSa
        Try
            Dim pixActions As New NSPIXActions.PIXActions

            If pixActions.InitCredentials(Username, Password) Then

                pixActions.Host = Host
                If Port > 0 Then
                    pixActions.Port = Port
                End If
                Return pixActions.PIX_Show_Crypto_SA()
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Retrives PIX User totals
    ''' </summary>
    ''' <param name="Username"></param>
    ''' <param name="Password"></param>
    ''' <param name="Host"></param>
    ''' <param name="port"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getPIXShowUser(ByVal Username As String, ByVal Password As String, ByVal Host As String, Optional ByVal port As Int32 = 0) As String Implements ISyslogServerManager.getPIXShowUser
        Try
            Dim pixActions As New NSPIXActions.PIXActions

            If pixActions.InitCredentials(Username, Password) Then

                pixActions.Host = Host
                If port > 0 Then
                    pixActions.Port = port
                End If
                Return pixActions.PIX_Show_User()
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Runs PIX general command and returns the output
    ''' </summary>
    ''' <param name="Username"></param>
    ''' <param name="Password"></param>
    ''' <param name="Host"></param>
    ''' <param name="Command"></param>
    ''' <param name="port"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getPIX_CLI(ByVal Username As String, ByVal Password As String, ByVal Host As String, ByVal Command As String, Optional ByVal port As Int32 = 0) As String Implements ISyslogServerManager.getPIX_CLI
        Try
            Dim pixActions As New NSPIXActions.PIXActions

            If pixActions.InitCredentials(Username, Password) Then

                pixActions.Host = Host

                If port > 0 Then
                    pixActions.Port = port
                End If

                ' An empty command returns a message instead of Nothing, so a caller can tell it
                ' apart from a credential failure.
                If Command <> "" Then
                    Return pixActions.PIX_CLI(Command)
                Else
                    Return "No command specified, please specify an command"

                End If

            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs PIX general command and returns the output
    ''' </summary>
    ''' <param name="Username"></param>
    ''' <param name="Password"></param>
    ''' <param name="Host"></param>
    ''' <param name="Command"></param>
    ''' <param name="WriteToMemory"></param>
    ''' <param name="port"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getPIX_Push_CLI(ByVal Username As String, ByVal Password As String, ByVal Host As String, ByVal Command As ArrayList, Optional ByVal WriteToMemory As Boolean = False, Optional ByVal port As Int32 = 0) As String Implements ISyslogServerManager.getPIX_Push_CLI
        Try
            Dim pixActions As New NSPIXActions.PIXActions

            If pixActions.InitCredentials(Username, Password) Then

                pixActions.Host = Host

                If port > 0 Then
                    pixActions.Port = port
                End If

                ' A Nothing Command list throws on Count and is caught, returning Nothing. An
                ' empty list returns the message string.
                If Command.Count > 0 Then
                    ' WriteToMemory is passed straight to PIX_Push_CLI, which decides whether the
                    ' pushed configuration is saved.
                    Return pixActions.PIX_Push_CLI(Command, WriteToMemory)
                Else
                    Return "No command specified, please specify an command"

                End If

            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs PIX general commands on a collection of devices and returns the outputs
    ''' </summary>
    ''' <param name="SelectedDevices"></param>
    ''' <param name="Command"></param>
    ''' <param name="WriteToMemory"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getPIX_SelectedDevices_Push_CLI(ByVal SelectedDevices As DeviceSettingsCollection, ByVal Command As ArrayList, Optional ByVal WriteToMemory As Boolean = False) As ArrayList Implements ISyslogServerManager.getPIX_SelectedDevices_Push_CLI
        ' The same command list is pushed to each device in turn. Devices that fail
        ' InitCredentials are skipped and add no entry.
        Try

            Dim arlResults As New ArrayList

            For Each xDevice As DeviceSettings In SelectedDevices

                Dim pixActions As New NSPIXActions.PIXActions

                If pixActions.InitCredentials(xDevice.HttpsUsername, xDevice.HttpsPassword) Then

                    pixActions.Host = xDevice.IPAddress

                    ' Command is checked inside the loop, so an empty list adds one message per
                    ' device that passed credentials.
                    If Command.Count > 0 Then
                        Dim tmpResult As String = pixActions.PIX_Push_CLI(Command, WriteToMemory)
                        arlResults.Add(tmpResult)
                    Else
                        Dim tmpResult As String = "No command specified, please specify an command"
                        arlResults.Add(tmpResult)
                    End If

                End If

            Next


            Return arlResults
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Str
    ''' </summary>
    ''' <param name="Username"></param>
    ''' <param name="Password"></param>
    ''' <param name="Host"></param>
    ''' <param name="Filename"></param>
    ''' <param name="port"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getPIXUploadImage(ByVal Username As String, ByVal Password As String, ByVal Host As String, ByVal Filename As String, ByVal FlashLocation As FlashFileArea, Optional ByVal port As Int32 = 0) As String Implements ISyslogServerManager.getPIXUploadImage
        Try
            Dim pixActions As New NSPIXActions.PIXActions

            If pixActions.InitCredentials(Username, Password) Then

                pixActions.Host = Host

                If port > 0 Then
                    pixActions.Port = port
                End If

                ' Unlike most methods here, this one returns an empty string for a credential
                ' failure or an empty filename. Nothing is returned only on an exception.
                If Filename <> "" Then
                    Return pixActions.PIX_Push_CiscoPIXImage(FlashLocation, Filename)
                Else
                    Return ""

                End If

            Else
                Return ""
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Str
    ''' </summary>
    ''' <param name="Username"></param>
    ''' <param name="Password"></param>
    ''' <param name="Host"></param>
    ''' <param name="Filename"></param>
    ''' <param name="FlashLocation"></param>
    ''' <param name="DataPath"></param>
    ''' <param name="TftpServer"></param>
    ''' <param name="port"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getPIXLoadNewFirmwareFromTFTP(ByVal Username As String, ByVal Password As String, ByVal Host As String, ByVal Filename As String, ByVal FlashLocation As String, ByVal DataPath As String, ByVal TftpServer As String, Optional ByVal port As Int32 = 0) As String Implements ISyslogServerManager.getPIXLoadNewFirmwareFromTFTP
        Try
            Dim pixActions As New NSPIXActions.PIXActions

            If pixActions.InitCredentials(Username, Password) Then

                pixActions.Host = Host

                If port > 0 Then
                    pixActions.Port = port
                End If

                If Filename <> "" Then
                    ' DataPath is not passed to the helper. Only TftpServer, Filename and
                    ' FlashLocation reach PIX_Copy_From_TFTP.
                    Return pixActions.PIX_Copy_From_TFTP(TftpServer, Filename, FlashLocation)
                Else
                    Return ""

                End If

            Else
                ' A credential failure returns Nothing here, while an empty Filename returns an
                ' empty string.
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reloads the PIX server
    ''' </summary>
    ''' <param name="Username"></param>
    ''' <param name="Password"></param>
    ''' <param name="Host"></param>
    ''' <param name="port"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getPIXReload_Noconfirm(ByVal Username As String, ByVal Password As String, ByVal Host As String, Optional ByVal port As Int32 = 0) As String Implements ISyslogServerManager.getPIXReload_Noconfirm
        Try
            Dim pixActions As New NSPIXActions.PIXActions

            If pixActions.InitCredentials(Username, Password) Then

                pixActions.Host = Host

                If port > 0 Then
                    pixActions.Port = port
                End If

                ' The reload is issued in one call. A credential failure returns an empty string,
                ' and an exception returns Nothing.
                Return pixActions.PIX_Reload_Noconfirm()


            Else
                Return ""
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

#Region "CiscoSwitch"

    ''' <summary>
    ''' Retrives CiscoSwitch interface status
    ''' </summary>
    ''' <param name="Username"></param>
    ''' <param name="Password"></param>
    ''' <param name="Host"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getCiscoSwitchShowInterfaces(ByVal Username As String, ByVal Password As String, ByVal Host As String, Optional ByVal port As Int32 = 0) As String Implements ISyslogServerManager.getCiscoSwitchShowInterfaces
        ' The switch commands use the same PIXActions helper and the same credential, host and
        ' port steps as the PIX methods.
        Try
            Dim pixActions As New NSPIXActions.PIXActions

            If pixActions.InitCredentials(Username, Password) Then

                pixActions.Host = Host
                If port > 0 Then
                    pixActions.Port = port
                End If
                Return pixActions.CiscoSwitch_Show_Interfaces()
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Retrives CiscoSwitch running config
    ''' </summary>
    ''' <param name="Username"></param>
    ''' <param name="Password"></param>
    ''' <param name="Host"></param>
    ''' <param name="port"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getCiscoSwitchShowConfiguration(ByVal Username As String, ByVal Password As String, ByVal Host As String, Optional ByVal port As Int32 = 0) As String Implements ISyslogServerManager.getCiscoSwitchShowConfiguration
        ' Returns the text from CiscoSwitch_Show_Configuration, or Nothing on credential failure
        ' or exception.
        Try
            Dim pixActions As New NSPIXActions.PIXActions

            If pixActions.InitCredentials(Username, Password) Then

                pixActions.Host = Host
                If port > 0 Then
                    pixActions.Port = port
                End If
                Return pixActions.CiscoSwitch_Show_Configuration()
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function


#End Region

#Region "ServerDBLog Error handler"
    ''' <summary>
    ''' Entries is passed unchanged to the error handler, which decides how many stored entries to
    ''' return.
    ''' </summary>
    Public Function getDBErrorCollection(ByVal Entries As Integer) As System.Array Implements ISyslogServerManager.getDBErrorCollection
        Try
            Return ServerDBLogErrorHandler.getServerDBLogentries(Entries)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' An exception leaves the result unassigned, so the function returns 0.
    ''' </summary>
    Public Function getDBErrorCounts() As Integer Implements ISyslogServerManager.getDBErrorCounts
        Try
            Return ServerDBLogErrorHandler.getServerDBLogErrorCounts
        Catch ex As Exception

        End Try

    End Function
#End Region

    ''' <summary>
    ''' Reads the flag held in mdDefaults. An exception returns False by default.
    ''' </summary>
    Public Function getLocalDBAvailable() As Boolean Implements ISyslogServerManager.getLocalDBAvailable
        Try
            Return mdDefaults.LocalDBAvailable
        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' The file-queue thread flag, the ServerDBlog flag and the configuration copy are all set
    ''' before saving. If the save throws, the runtime flags stay changed and the error is ignored.
    ''' </summary>
    Public Sub setDebugDBClass(ByVal State As Boolean) Implements ISyslogServerManager.setDebugDBClass
        Try
            mdDefaults.DebuglogFileQueueDataThread = State
            ServerDBlog.DebugDBClass = State

            ServerConfiguration.DebugDB = State
            SaveServerConfigurationToDisk(AppPath & "\serverconfiguration.cfg", ServerConfiguration)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only the ServerConfiguration value is changed and saved. No runtime flag is set by this
    ''' method.
    ''' </summary>
    Public Sub setDebugDBToFile(ByVal State As Boolean) Implements ISyslogServerManager.setDebugDBToFile
        Try
            ServerConfiguration.DebugDBToFile = State
            SaveServerConfigurationToDisk(AppPath & "\serverconfiguration.cfg", ServerConfiguration)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sets the runtime DebugChartCache field used by getDebugChartCacheState, then records the
    ''' same value in the saved configuration.
    ''' </summary>
    Public Sub setDebugChartCache(ByVal State As Boolean) Implements ISyslogServerManager.setDebugChartCache
        Try
            DebugChartCache = State

            ServerConfiguration.DebugChartCache = State
            SaveServerConfigurationToDisk(AppPath & "\serverconfiguration.cfg", ServerConfiguration)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns the runtime field, not the value stored in ServerConfiguration.
    ''' </summary>
    Public Function getDebugChartCacheState() As Boolean Implements ISyslogServerManager.getDebugChartCacheState
        Try
            Return DebugChartCache
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Returns whatever ServerDBlog.GetDb_SpaceUsed produces. An exception returns Nothing.
    ''' </summary>
    Public Function getSpaceUsed() As DataSetData Implements ISyslogServerManager.getSpaceUsed

        Try

            Dim result As DataSetData

            result = ServerDBlog.GetDb_SpaceUsed()


            Return result

        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Reads the flag from ServerDBlog, not from ServerConfiguration.DebugDB, although
    ''' setDebugDBClass sets both.
    ''' </summary>
    Public Function getDebugDBClass() As Boolean Implements ISyslogServerManager.getDebugDBClass
        Try
            Return ServerDBlog.DebugDBClass


        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the DB LogQueue definition 
    ''' </summary>
    ''' <returns>Returns the DBLog queue </returns>
    ''' <remarks></remarks>
    Public Function getDBLogQueue() As Integer Implements ISyslogServerManager.getDBLogQueue
        ' Returns the current ServerDBlog queue count. An exception returns 0.
        Try
            Return ServerDBlog.DBQueueCount
        Catch ex As Exception

        End Try
    End Function


    Public Function getDBFileLogQueue() As Integer Implements ISyslogServerManager.getDBFileLogQueue
        Try
            ' If the file queue count does not fit in an Integer, CInt throws. The empty Catch
            ' then makes the function return 0.
            Return CInt(ServerDBlog.FileQueueCount)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns ServerDBlog.QueueTimerInterval as it is, or 0 if reading it throws.
    ''' </summary>
    Public Function getDBLogTimerInterval() As Integer Implements ISyslogServerManager.getDBLogTimerInterval
        Try
            Return ServerDBlog.QueueTimerInterval

        Catch ex As Exception

        End Try

    End Function

End Class
